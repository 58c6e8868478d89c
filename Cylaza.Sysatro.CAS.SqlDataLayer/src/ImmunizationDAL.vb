' Reads immunization schedules and per-patient vaccine charts, checks that a vaccine is given in
' schedule order and within its due window, and saves given vaccines together with the procedure
' and pharmacy requests they raise. Each method builds its own AppSettings, opens a fresh OleDb
' connection, and assembles Oracle-style SQL (NVL, DECODE, (+) outer joins, DUAL) by string
' concatenation, with text values passed through SqlText. Read methods log failures through
' SaveTextToFile and return Nothing, or "Error" for Validate. Save runs all its writes in one
' transaction and rolls everything back on any failure. Several statements read the hospital or
' user code from the current HTTP session, and every error log reads the request URL, so calls
' need a live HttpContext.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.IO

Public Class ImmunizationDAL
    ''' <summary>
    ''' Overwritten from GetClinicalUser at the start of every method and shared by all methods of
    ''' one instance; Save glues it directly in front of the clinicalparam table name, with nothing
    ''' between them.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Doubles each single quote so the value can sit inside a '...' literal, e.g. O'Neil becomes
    ''' O''Neil. The same doubling is also the quote escape in DataTable.Select filter expressions,
    ''' which is why Validate uses it there too.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As String) As String
        Return Replace(value, "'", "''")
    End Function

    ''' <summary>
    ''' Returns the active schedule rows for one vaccine type, ordered by SORTORDER. The inner join
    ''' on imm_slno = pd_code keeps only vaccines that also have a prodescription entry. AGE and
    ''' DURATION are joined with a space, so AGE 6 with DURATION 'X' comes back as "6 X". Returns
    ''' Nothing on failure, so callers must check before use.
    ''' </summary>
    Public Function LoadImmunizationSchedule(Type As Char) As DataTable

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim dttable As New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection

            sSql = "  SELECT AGE || ' ' || DURATION AGE, "
            sSql = sSql & "         DISEASE, "
            sSql = sSql & "         VACCINATION, "
            sSql = sSql & "         NO_DAYS, "
            sSql = sSql & "         IMM_SLNO, "
            sSql = sSql & "         imm_Group, "
            sSql = sSql & "         VACC_TYPE, "
            sSql = sSql & "         SORTORDER, "
            sSql = sSql & "         END_NODAYS, "
            sSql = sSql & "         prodescription.ou_code "
            sSql = sSql & "    FROM immunization, prodescription "
            sSql = sSql & "   WHERE     immunization.imm_slno = prodescription.pd_code "
            sSql = sSql & "         AND IMMUNIZATION.STATUS = 'Y' "

            ' Type is a Char, widened here to a one-character string before it is quoted into the
            ' filter.
            sSql = sSql & "         AND VACC_TYPE = '" & SqlText(Type) & "' "
            sSql = sSql & "ORDER BY SORTORDER "
            _dbCommand.CommandText = sSql
            ' Load drains the reader completely, so the table is filled before the connection is
            ' closed below.
            Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                dttable.Load(dtreader)
            End Using
            _dbConnection.Close()
            Return dttable
        Catch ex As Exception
            ' Building the log message reads HttpContext.Current.Request, so this path needs a
            ' live web request.
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing also closes a connection that is still open because an exception skipped
            ' the Close in the Try block.
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the chart rows stored for one patient and doctor code, with dates exactly as stored.
    ''' There is no join to the immunization master, so rows for inactive vaccines are included too.
    ''' </summary>
    Public Function LoadImmunizationDetails(ByVal PatientNo As String, DoCode As String) As DataTable

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim dttable As New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection

            sSql = " SELECT given_date, "
            sSql = sSql & "       given_remarks, "
            sSql = sSql & "       status, "
            sSql = sSql & "       Due_DATE, "
            sSql = sSql & "       END_DueDATE "
            sSql = sSql & "  FROM immunization_chart "
            sSql = sSql & " WHERE pt_no = '" & SqlText(PatientNo) & "'  AND do_code = '" & SqlText(DoCode) & "' "


            _dbCommand.CommandText = sSql
            Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                dttable.Load(dtreader)
            End Using
            'IMMUNIZATION_CHART
            _dbConnection.Close()
            Return dttable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Builds the patient's vaccine grid. Every active vaccine is outer-joined to the patient's
    ''' chart row, so it appears even if it was never given, and slno numbers the rows by SORTORDER
    ''' and then VACCINATION. Dates come back as dd/mm/yyyy text. The optional flags narrow the
    ''' rows: callFrom, vaccine type, optional vaccines, given-only and doctor code. Returns Nothing
    ''' on failure.
    ''' </summary>
    Public Function LoadImmunization(ByVal PatientNo As String, Optional ByVal Type As String = "", Optional ByVal OptionalVaccine As Boolean = False, Optional ByVal LoadSelected As Boolean = False, Optional ByVal callFrom As String = "", Optional DoCode As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim dttable As New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection

            sSql = "   SELECT ROW_NUMBER () OVER (ORDER BY SORTORDER, VACCINATION) AS slno, "
            sSql = sSql & "         Trim(AGE || ' ' || DURATION) AGE, "
            sSql = sSql & "         DISEASE, "
            sSql = sSql & "         VACCINATION, "
            sSql = sSql & "         NO_DAYS, "
            sSql = sSql & "         immunization.IMM_SLNO, "
            sSql = sSql & "         IMMUNIZATION.IMM_GROUP ImmGroup, "
            sSql = sSql & "         VACC_TYPE, "
            sSql = sSql & "         SORTORDER, "
            sSql = sSql & "         END_NODAYS, "
            sSql = sSql & "         vw_prodescription.ou_code, "
            sSql = sSql & "         to_char(given_date,'dd/mm/yyyy') given_date, "
            sSql = sSql & "         given_remarks, "
            sSql = sSql & "         immunization_chart.status, "
            sSql = sSql & "         immunization_chart.PR_SLNO, "
            sSql = sSql & "         immunization_chart.DR_SLNO, "
            sSql = sSql & "         immunization_chart.NURSE_REMARKS, "
            ' With no chart row, PT_NO is null, and DECODE treats null as equal to '' (Oracle
            ' stores '' as null). In that case the due date is computed as the patient's date of
            ' birth plus NO_DAYS, or left null when DURATION is null. Otherwise the stored
            ' Due_DATE is used. For example, date of birth 01/01/2020 plus NO_DAYS 42 gives
            ' 12/02/2020.
            sSql = sSql & "         to_char(  Decode(IMMUNIZATION_CHART.PT_NO,'',Nvl(Due_DATE,nvl2(DURATION,(SELECT PTD_DOB FROM PATIENT WHERE pt_no= '" & SqlText(PatientNo) & "' )+no_days,'')),Due_DATE),'dd/mm/yyyy') Due_DATE, "
            ' Same rule as the due date above, but using END_NODAYS and the stored END_DueDATE for
            ' the end of the window.
            sSql = sSql & "         to_char(  Decode(IMMUNIZATION_CHART.PT_NO,'',Nvl(END_DueDATE,nvl2(DURATION,(SELECT PTD_DOB FROM PATIENT WHERE pt_no= '" & SqlText(PatientNo) & "' )+END_NODAYS,'')),END_DueDATE),'dd/mm/yyyy') END_DueDATE,USERS.USC_NAME,NURSE_BATCH "
            sSql = sSql & "    FROM immunization, vw_prodescription, immunization_chart,patient,Users "
            sSql = sSql & "   WHERE     immunization.imm_slno = vw_prodescription.pd_code "
            ' The (+) marks the chart, patient and user tables as the optional side, so master
            ' vaccine rows survive when those tables have no match.
            sSql = sSql & "         AND IMMUNIZATION.IMM_SLNO = IMMUNIZATION_CHART.IMM_SLNO(+) "
            sSql = sSql & "         AND IMMUNIZATION_CHART.PT_NO=PATIENT.PT_NO(+) "
            sSql = sSql & "         AND IMMUNIZATION_CHART.US_CODE=USERS.US_CODE(+) "

            ' Dropping the (+) when callFrom is "PR" turns the chart join into an inner join, so
            ' only vaccines that already have a chart row for this patient are returned. Any other
            ' value returns every active vaccine.
            If callFrom = "PR" Then
                sSql = sSql & "         AND immunization_chart.pt_no  = '" & SqlText(PatientNo) & "'  "
            Else
                sSql = sSql & "         AND immunization_chart.pt_no (+)  = '" & SqlText(PatientNo) & "'  "
            End If

            sSql = sSql & "         AND IMMUNIZATION.STATUS = 'Y' "
            ' Limits the view rows to the hospital code held in the session, so this query fails
            ' or returns no rows without that session value.
            sSql = sSql & " AND vw_prodescription.mh_code='" & HttpContext.Current.Session("hocode") & "'"
            ' With OptionalVaccine set, type 'O' rows are included alongside Type, e.g. Type "X"
            ' gives VACC_TYPE in ('O','X'). An empty Type then matches only 'O', because '' is
            ' null in Oracle. Without the flag, a blank Type applies no type filter at all.
            If OptionalVaccine = True Then

                sSql = sSql & "         AND VACC_TYPE in ('O','" & SqlText(Type) & "')  "
            ElseIf Type.Trim <> "" Then
                sSql = sSql & "         AND VACC_TYPE = '" & SqlText(Type) & "'  "
            End If

            ' given_date belongs to the chart, so this also removes vaccines that have no chart
            ' row.
            If LoadSelected = True Then
                sSql = sSql & " AND given_date  is not  null "
            End If
            ' This condition has no (+), so a non-empty DoCode also removes vaccines that have no
            ' chart row for that doctor.
            If DoCode <> "" Then
                sSql = sSql & "  AND immunization_chart.DO_CODE='" & SqlText(DoCode) & "' "
            End If


            _dbCommand.CommandText = sSql
            Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                dttable.Load(dtreader)
            End Using
            'IMMUNIZATION_CHART
            _dbConnection.Close()
            Return dttable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns "" when the vaccine may be recorded. Otherwise it returns "Give &lt;name&gt;
    ''' Vaccine" for the first earlier vaccine still not given, "Enter correct date ..." when
    ''' GivenDate falls outside the due window, or "Error" on failure. The due dates are computed as
    ''' in LoadImmunization, and the ordering check runs against SORTORDER.
    ''' </summary>
    Public Function Validate(ByVal ImmSlno As String, ByVal PatientNo As String, Optional ByVal GivenDate As DateTime = Nothing) As String

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim dttable As New DataTable
        Dim sSql As String = ""
        Dim sMsg As String = ""
        Dim sImmnGroup As String = ""
        Dim Group As Integer

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection
            sSql = "Select Imm_group From Immunization Where Imm_slno='" & SqlText(ImmSlno) & "'"
            _dbCommand.CommandText = sSql
            ' The scalar is converted to Integer. When no immunization row matches, ExecuteScalar
            ' returns Nothing, which converts to 0, so the group filter below is skipped.
            Group = _dbCommand.ExecuteScalar
            sSql = " Select IMMUNIZATION.IMM_SLNO,IMMUNIZATION.VACCINATION,IMMUNIZATION.SORTORDER , "
            sSql = sSql & "Decode(IMMUNIZATION_CHART.PT_NO,'',Nvl(Due_DATE,nvl2(DURATION,(SELECT PTD_DOB FROM PATIENT WHERE pt_no= '" & SqlText(PatientNo) & "' )+no_days,'')),Due_DATE) DueDate,"
            sSql = sSql & "Decode(IMMUNIZATION_CHART.PT_NO,'',Nvl(END_DueDATE,nvl2(DURATION,(SELECT PTD_DOB FROM PATIENT WHERE pt_no= '" & SqlText(PatientNo) & "' )+END_NODAYS,'')),END_DueDATE) EndDueDate, "
            sSql = sSql & "IMMUNIZATION.IMM_GROUP,IMMUNIZATION_CHART.GIVEN_DATE  "
            sSql = sSql & "From Immunization,Immunization_Chart "
            sSql = sSql & "Where IMMUNIZATION.IMM_SLNO=IMMUNIZATION_CHART.IMM_SLNO(+) "
            sSql = sSql & "AND IMMUNIZATION_CHART.PT_NO(+)='" & SqlText(PatientNo) & "' "
            ' For a grouped vaccine, only vaccines in the same IMM_GROUP are compared. Group 0 or
            ' no group compares the vaccine against every active vaccine.
            If Group > 0 Then
                sSql = sSql & "AND IMMUNIZATION.IMM_GROUP>0 "
                sSql = sSql & "AND IMMUNIZATION.IMM_GROUP=(Select Imm_group From Immunization Where Imm_slno='" & SqlText(ImmSlno) & "') "
            End If
            sSql = sSql & "AND IMMUNIZATION.STATUS='Y'"
            sSql = sSql & "Order By IMMUNIZATION.SORTORDER "
            _dbCommand.CommandText = sSql
            Dim dtr As DataRow

            Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                dttable.Load(dtreader)
            End Using

            sMsg = ""

            ' Finds the row for the vaccine being validated. It is Nothing when that vaccine is
            ' inactive or outside the loaded group, and the method then returns "".
            dtr = dttable.Select("IMM_SLNO='" & SqlText(ImmSlno) & "'").FirstOrDefault

            ' Any earlier-sorted row with no GIVEN_DATE blocks the entry. For example, with a
            ' target SORTORDER of 5 and rows 2 and 4 still ungiven, the sorted Select puts 2
            ' first, and its VACCINATION name goes into the message.
            If dtr IsNot Nothing AndAlso dttable.Select("SORTORDER<" & dtr("SORTORDER") & "And GIVEN_DATE is null", "SORTORDER").Length > 0 Then
                sImmnGroup = dttable.Select("SORTORDER<" & dtr("SORTORDER") & "And GIVEN_DATE is null", "SORTORDER").First()("VACCINATION")
                sMsg = "Give " & sImmnGroup & " Vaccine"
                Return sMsg
            Else
                ' An omitted Date parameter is Nothing, which is Date.MinValue, so this is True
                ' only when the caller passed a real date.
                If dtr IsNot Nothing And GivenDate > Nothing Then
                    If Not IsDBNull(dtr("DueDate")) Then
                        ' Giving before the window start fails this check, e.g. a GivenDate of
                        ' 10/02/2020 against a DueDate of 12/02/2020. A null bound skips its
                        ' check.
                        If GivenDate < dtr("DueDate") Then
                            sMsg = "Enter correct date for " & dtr("VACCINATION") & " Vaccine"
                        End If
                    End If
                    If Not IsDBNull(dtr("EndDueDate")) Then
                        ' Giving after the window end sets the same message text, so a date that
                        ' fails both checks still produces one message.
                        If GivenDate > dtr("EndDueDate") Then
                            sMsg = "Enter correct date for " & dtr("VACCINATION") & " Vaccine"
                        End If
                    End If
                End If
            End If
            Return sMsg
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Error"
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves a batch of immunization entries in one transaction. For each entry, the method handles
    ''' the procedure request, then the pharmacy drug request, then inserts or updates the
    ''' Immunization_Chart row, and finally syncs immunization_medicinereq. It returns "" on
    ''' success. On any failure it rolls back every entry in the batch, logs the error and throws a
    ''' generic exception.
    ''' </summary>
    Public Function Save(_immDtoList As List(Of ImmunizationDto)) As String

        Dim _appSettings As New AppSettings
        Dim _vaccines As InvestigationDto
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim _prescDAL As New PrescriptionDAL
        Dim _transaction As OleDbTransaction = Nothing
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim sTableName As String = ""
        Dim sSeqNo As String = ""
        Dim sOutletCode As String = ""
        Dim sPrSlno As String = ""
        Dim sDrSlno As String = ""
        Dim sPhCode As String = ""
        Dim sLbCode As String = ""

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection
            _transaction = _dbConnection.BeginTransaction
            _dbCommand.Transaction = _transaction

            ' The outlet code comes from the clinical parameters for the session hospital.
            ' Concatenating & "" turns Nothing or DBNull into "".
            sSql = "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            _dbCommand.CommandText = sSql
            sOutletCode = _dbCommand.ExecuteScalar & ""

            ' When no parameter row exists, the method falls back to the outlet whose description
            ' is 'CLINICAL'.
            If sOutletCode = "" Then
                sSql = " select ou_code from outlet where ouc_desc='CLINICAL' "
                _dbCommand.CommandText = sSql
                sOutletCode = _dbCommand.ExecuteScalar & ""
            End If

            ' sPrSlno, sDrSlno and sLbCode keep their values across iterations. Consecutive
            ' entries whose vaccine OutletCode is the same therefore share one patprocdreqmst
            ' master. For example, outlets A, A, B create two masters, and A, B, A create three.
            For Each _immDto As ImmunizationDto In _immDtoList
                _vaccines = _immDto.Vaccines
                ' Only entries given today raise or change requests. Date equality also compares
                ' the time of day, so GivenDate must carry no time part to match.
                If _immDto.GivenDate = Date.Today Then
                    ' Deletes this item's detail row from any request master raised for the same
                    ' patient and doctor on the visit day, which spans 00:00:00 to 23:59:59. The
                    ' table used depends on ApprovalRequired.
                    If _vaccines.Removed = True Then
                        If _vaccines.ApprovalRequired = True Then
                            sSql = " delete from insprocreqdetl where INC_SLNO in (Select INC_SLNO from INSPROCREQMST where INS_DATE between TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and   "
                            sSql = sSql & " TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE='" & SqlText(_immDto.DoCode) & "' "
                            sSql = sSql & " and PT_NO='" & SqlText(_immDto.PatientNo) & "') and PD_CODE='" & SqlText(_vaccines.ProcedureCode) & "' and PRN_ITEMSLNO=" & _vaccines.ItemSlno
                        Else
                            sSql = " delete from patprocdreqdet where PR_SLNO in (Select PR_SLNO from patprocdreqmst where PRD_DATE between TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and   "
                            sSql = sSql & " TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE='" & SqlText(_immDto.DoCode) & "' "
                            sSql = sSql & " and PT_NO='" & SqlText(_immDto.PatientNo) & "') and PD_CODE='" & SqlText(_vaccines.ProcedureCode) & "' and PRN_ITEMSLNO=" & _vaccines.ItemSlno
                        End If

                        _dbCommand.CommandText = sSql
                        ' ExecuteScalar is only used to run the delete; its result is ignored.
                        _dbCommand.ExecuteScalar()
                    End If

                    ' When ItemEditted is False, new request rows are inserted. When it is True,
                    ' the existing detail row is updated in place.
                    If _vaccines.ItemEditted = False Then


                        ' A new request master is created only when this vaccine's outlet differs
                        ' from the outlet of the previous inserted item. sLbCode starts empty.
                        If _vaccines.OutletCode <> sLbCode Then
                            ' The next request number comes from the database function
                            ' gen_procd_req_slno for the current year and hospital. An empty
                            ' result falls back to the year followed by "000001", e.g. 2024 gives
                            ' "2024000001".
                            sSql = " Select  gen_procd_req_slno(" & Date.Today.Year & ",'" & SqlText(_vaccines.MultiHospitalCode) & "') from dual "
                            _dbCommand.CommandText = sSql
                            sPrSlno = _dbCommand.ExecuteScalar
                            If sPrSlno = "" Then
                                sPrSlno = Date.Today.Year & "000001"
                            End If


                            sSql = " Insert into patprocdreqmst(PR_SLNO, PRD_DATE, OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE,PRC_PRIORITY,PRC_MHCODE) "
                            sSql = sSql & "values("
                            sSql = sSql & "'" & sPrSlno & "',"
                            ' The request date combines the visit's date with the current clock
                            ' time.
                            sSql = sSql & "to_date('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
                            sSql = sSql & "'" & sOutletCode & "',"
                            sSql = sSql & "'" & SqlText(_immDto.DoCode) & "',"
                            sSql = sSql & "'" & SqlText(_immDto.PatientNo) & "',"
                            sSql = sSql & "'" & SqlText(_vaccines.OutletCode) & "',"
                            sSql = sSql & "'" & SqlText(_immDto.UserCode) & "',"
                            sSql = sSql & "'L','" & SqlText(_immDto.MultiHospitalCode) & "')"
                            _dbCommand.CommandText = sSql
                            _dbCommand.ExecuteNonQuery()

                        End If

                        ' The detail row is attached to whichever sPrSlno is current, which may be
                        ' a master created for an earlier entry.
                        sSql = " Insert into patprocdreqdet(PR_SLNO, PD_CODE,REMARKS, PRN_QTY,PRN_ITEMSLNO,PDC_MHCODE) "
                        sSql = sSql & "values( "
                        sSql = sSql & "'" & sPrSlno & "',"
                        sSql = sSql & "'" & SqlText(_vaccines.ProcedureCode) & "',"
                        sSql = sSql & "'" & SqlText(_vaccines.Remarks) & "',"
                        ' Quantity and ItemSlno are written as unquoted numbers.
                        sSql = sSql & "" & "" & "" & "" & _vaccines.Quantity & "," & _vaccines.ItemSlno & ",'" & SqlText(_immDto.MultiHospitalCode) & "')"
                        _dbCommand.CommandText = sSql
                        _dbCommand.ExecuteNonQuery()
                        ' Records this item's outlet so the next entry can reuse the same master.
                        sLbCode = _vaccines.OutletCode


                    Else

                        ' Updates the detail row found by procedure code and item number within
                        ' the patient and doctor's request masters for the visit day.
                        sSql = " update patprocdreqdet set REMARKS='" & SqlText(_vaccines.Remarks) & "',"
                        sSql = sSql & "PRN_QTY=" & _vaccines.Quantity & " "
                        sSql = sSql & " where PD_CODE='" & SqlText(_vaccines.ProcedureCode) & "' and "
                        sSql = sSql & " PRN_ITEMSLNO=" & _vaccines.ItemSlno & " and "
                        sSql = sSql & " PR_SLNO in (Select PR_SLNO from patprocdreqmst where PRD_DATE between TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and   "
                        sSql = sSql & " TO_DATE('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE='" & SqlText(_immDto.DoCode) & "' "
                        sSql = sSql & " and PT_NO='" & SqlText(_immDto.PatientNo) & "')"

                        _dbCommand.CommandText = sSql
                        _dbCommand.ExecuteNonQuery()

                    End If

                ElseIf _immDto.GivenDate = Nothing And _immDto.PrSlno <> "" Then

                    ' When a given date is cleared but a request number is still known, the detail
                    ' row is removed from that master. ImmnSlno serves as PD_CODE here, matching
                    ' the imm_slno = pd_code join used in the reads.
                    sSql = " delete from patprocdreqdet where PR_SLNO ='" & SqlText(_immDto.PrSlno) & "' "
                    sSql = sSql & " and PD_CODE='" & SqlText(_immDto.ImmnSlno) & "' "
                    _dbCommand.CommandText = sSql
                    _dbCommand.ExecuteNonQuery()

                End If
                '***** patPhysicianRequest saving End********



                If Not IsNothing(_immDto.Medicines) And _immDto.RequestToPharmacy = True Then

                    ' New medicines are those not edited, not removed and not external
                    ' (ExternalMedicineCode 0). Each one becomes a PATDRGREQDET row.
                    Dim _Medicines = New List(Of PrescMedDto)

                    _Medicines = _immDto.Medicines.Where(Function(_prescMedTemp) _prescMedTemp.Edited = False And _prescMedTemp.Removed = False And _prescMedTemp.ExternalMedicineCode = 0).Select(Function(_prescMedTemp) _prescMedTemp).ToList
                    If _Medicines.Count > 0 Then


                        ' An existing drug request number on the entry is reused. Otherwise
                        ' sDrSlno from an earlier entry in this batch is reused, so a new master
                        ' is created only when both are empty.
                        If _immDto.DrSlno <> "" Then sDrSlno = _immDto.DrSlno

                        If sDrSlno = "" Then

                            ' Same fallback rule as the procedure number: an empty result becomes
                            ' the year followed by "000001".
                            sSql = " Select  gen_med_req_slno(" & Date.Today.Year & ",'" & SqlText(_immDto.MultiHospitalCode) & "') from dual "
                            _dbCommand.CommandText = sSql
                            sDrSlno = _dbCommand.ExecuteScalar & ""
                            If sDrSlno = "" Then
                                sDrSlno = Date.Today.Year & "000001"
                            End If

                            sSql = " insert into PATDRGREQMST( DR_SLNO,PT_NO,VSC_SLNO, DRD_DATE, PH_CODE, DO_CODE,  OU_CODE, "
                            sSql = sSql & "  US_CODE, DRC_PRIORITY,DRC_MHCODE ) "
                            sSql = sSql & "  values( "
                            sSql = sSql & "  '" & SqlText(sDrSlno) & "',"
                            sSql = sSql & "  '" & SqlText(_immDto.PatientNo) & "',"
                            sSql = sSql & " '" & SqlText(_immDto.VisitSlNo) & "',"
                            sSql = sSql & "to_date('" & _immDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & Date.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'),"
                            sSql = sSql & "  '" & SqlText(_immDto.PharmacyCode) & "',"
                            sSql = sSql & "  '" & SqlText(_immDto.DoCode) & "',"
                            ' The outlet for the drug request comes from the pharmacy's own
                            ' OU_CODE.
                            sSql = sSql & "  (select OU_CODE from pharmacy where PH_CODE='" & SqlText(_immDto.PharmacyCode) & "'),"
                            sSql = sSql & "  '" & SqlText(_immDto.UserCode) & "',"
                            sSql = sSql & "  'L','" & SqlText(_immDto.MultiHospitalCode) & "')"
                            _dbCommand.CommandText = sSql
                            _dbCommand.ExecuteNonQuery()

                        End If

                        ' DRN_ORDER holds the medicine's ItemSlno, which is the key that the
                        ' edited-medicine check and the delete below match on. FrequencyDesc goes
                        ' into DOSAGE, and Dosage goes into VSN_QTY.
                        For Each _medTemp As PrescMedDto In _Medicines

                            sSql = " insert into  PATDRGREQDET(DR_SLNO,DRN_ORDER, IT_CODE,CM_CODE, DRN_QTY, ITN_RATE, DOSAGE, REMARKS, DAYS, VSN_QTY,DDC_MHCODE) "
                            sSql = sSql & " values( "
                            sSql = sSql & " '" & SqlText(sDrSlno) & "',"
                            sSql = sSql & " " & _medTemp.ItemSlno & ","
                            sSql = sSql & " '" & SqlText(_medTemp.MedicineCode) & "',"
                            sSql = sSql & " '" & SqlText(_medTemp.GenericCode) & "',"
                            sSql = sSql & " " & _medTemp.TotalQty & ","
                            sSql = sSql & " " & _medTemp.Mrp & ","
                            sSql = sSql & " '" & SqlText(_medTemp.FrequencyDesc) & "',"
                            sSql = sSql & " '" & SqlText(_medTemp.Remarks) & "',"
                            sSql = sSql & " " & _medTemp.Period & ","
                            sSql = sSql & " " & _medTemp.Dosage & ","
                            sSql = sSql & " '" & SqlText(_immDto.MultiHospitalCode) & "')"
                            _dbCommand.CommandText = sSql
                            _dbCommand.ExecuteNonQuery()
                        Next
                    End If

                    ' Edited medicines are checked against the pharmacy before anything is
                    ' removed. A sold or cancelled quantity above zero blocks removal, and the
                    ' exception rolls back the whole batch.
                    _Medicines = _immDto.Medicines.Where(Function(_prescMedTemp) _prescMedTemp.Edited = True And _prescMedTemp.ExternalMedicineCode = 0).Select(Function(_prescMedTemp) _prescMedTemp).ToList
                    For Each _medTemp As PrescMedDto In _Medicines

                        Dim billedstatus As Boolean = False
                        sSql = " SELECT nvl(B.DRC_MARK,'N') DRC_MARK,nvl(B.DRN_SALEQTY,0) DRN_SALEQTY,nvl(B.DRN_CANCELQTY,0) DRN_CANCELQTY,Nvl(DRC_PRIORITY,'L') DRC_PRIORITY FROM PATDRGREQMST A, PATDRGREQDET B "
                        sSql = sSql & " where A.DR_SLNO=B.DR_SLNO and A.VSC_SLNO ='" & SqlText(_immDto.VisitSlNo) & "' and B.DRN_ORDER=" & _medTemp.ItemSlno & ""
                        _dbCommand.CommandText = sSql
                        Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                            If dtreader.HasRows Then
                                dtreader.Read()
                                ' Column 1 is DRN_SALEQTY and column 2 is DRN_CANCELQTY. NVL turns
                                ' null into 0, so the comparisons never see DBNull.
                                If dtreader.GetValue(1) > 0 Then
                                    If _medTemp.Removed = True Then
                                        Throw New Exception(_medTemp.GenericName & " (" & _medTemp.MedicineName & ") is already billed.")
                                    Else
                                        billedstatus = True
                                    End If

                                End If
                                If dtreader.GetValue(2) > 0 Then
                                    If _medTemp.Removed = True Then
                                        Throw New Exception(_medTemp.GenericName & " (" & _medTemp.MedicineName & ") is already Cancelled from Pharmacy.")
                                    Else
                                        billedstatus = True
                                    End If
                                End If
                            End If
                        End Using

                        ' Removal deletes the detail row with this order number from every drug
                        ' request of the visit for this patient.
                        If _medTemp.Removed = True Then
                            sSql = " delete from PATDRGREQDET where  DR_SLNO in (Select DR_SLNO from PATDRGREQMST where VSC_SLNO ='" & SqlText(_immDto.VisitSlNo) & "' and   "
                            sSql = sSql & " PT_NO='" & SqlText(_immDto.PatientNo) & "') and DRN_ORDER=" & _medTemp.ItemSlno
                            _dbCommand.CommandText = sSql
                            _dbCommand.ExecuteNonQuery()
                        End If

                    Next
                End If
                '***** patdrgReq saving End********


                'Save For VaccineDate

                sSql = "Select Imm_slno From Immunization_Chart Where Imm_slno='" & SqlText(_immDto.ImmnSlno) & "' AND PT_NO='" & SqlText(_immDto.PatientNo) & "'"
                ' sSql is reused to hold the looked-up IMM_SLNO. When no chart row exists, the
                ' scalar is Nothing, and Nothing = "" is True in Visual Basic, so the insert
                ' branch runs.
                _dbCommand.CommandText = sSql
                sSql = _dbCommand.ExecuteScalar

                ' Missing dates are written as '', which Oracle stores as NULL.
                If sSql = "" Then
                    sSql = " Insert Into Immunization_Chart(PT_NO, DO_CODE, US_CODE, GIVEN_DATE, GIVEN_REMARKS, IMM_SLNO, DUE_DATE, END_DUEDATE, ENT_DATE ,PR_SLNO,DR_SLNO,IMC_MHCODE) "
                    sSql = sSql & "Values('" & SqlText(_immDto.PatientNo) & "','" & SqlText(_immDto.DoCode) & "','" & SqlText(_immDto.UserCode) & "',"
                    If _immDto.GivenDate <> Nothing Then
                        sSql = sSql & " to_date('" & _immDto.GivenDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " '',"
                    End If
                    sSql = sSql & "'" & SqlText(_immDto.GivenRemarks) & "', '" & SqlText(_immDto.ImmnSlno) & "', "

                    If _immDto.DueDate <> Nothing Then
                        sSql = sSql & "to_date('" & _immDto.DueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    Else
                        sSql = sSql & " '',"
                    End If
                    If _immDto.EndDueDate <> Nothing Then
                        sSql = sSql & "to_date('" & _immDto.EndDueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    Else
                        sSql = sSql & " '',"
                    End If
                    sSql = sSql & " sysdate,"
                    ' Request numbers are linked only for entries given today. They hold whatever
                    ' the request sections left, which may come from an earlier entry in the
                    ' batch.
                    If _immDto.GivenDate = Date.Today Then
                        sSql = sSql & "'" & sPrSlno & "','" & SqlText(sDrSlno) & "'"
                    Else
                        sSql = sSql & "'',''"
                    End If
                    sSql = sSql & ",'" & HttpContext.Current.Session("hocode") & "' )"
                Else
                    ' The update takes US_CODE from the session's UserCode, while the insert above
                    ' takes it from the entry's UserCode.
                    sSql = " Update Immunization_Chart Set  "
                    sSql = sSql & " DO_CODE='" & SqlText(_immDto.DoCode) & "', "
                    sSql = sSql & " US_CODE='" & HttpContext.Current.Session("UserCode") & "', "
                    sSql = sSql & " EDT_DATE=sysdate, "
                    If _immDto.GivenDate <> Nothing Then
                        sSql = sSql & " GIVEN_DATE=to_date('" & _immDto.GivenDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    Else
                        sSql = sSql & " GIVEN_DATE='', "
                    End If
                    sSql = sSql & " GIVEN_REMARKS='" & SqlText(_immDto.GivenRemarks) & "', "
                    If _immDto.DueDate <> Nothing Then
                        sSql = sSql & " DUE_DATE=to_date('" & _immDto.DueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                    Else
                        sSql = sSql & " DUE_DATE='', "
                    End If
                    If _immDto.EndDueDate <> Nothing Then
                        sSql = sSql & " END_DUEDATE=to_date('" & _immDto.EndDueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')  "
                    Else
                        sSql = sSql & " END_DUEDATE='' "
                    End If


                    ' With vaccine data present, request numbers are linked only for today's
                    ' unedited items. Without it, clearing the given date on an entry that had a
                    ' request clears both links.
                    If Not IsNothing(_vaccines) Then
                        If _immDto.GivenDate = Date.Today And _vaccines.ItemEditted = False Then
                            sSql = sSql & " ,PR_SLNO='" & sPrSlno & "',DR_SLNO='" & SqlText(sDrSlno) & "' "
                        End If
                    ElseIf _immDto.GivenDate = Nothing And _immDto.PrSlno <> "" Then
                        sSql = sSql & " ,PR_SLNO='',DR_SLNO='' "
                    End If

                    sSql = sSql & " Where PT_NO='" & SqlText(_immDto.PatientNo) & "' AND IMM_SLNO='" & SqlText(_immDto.ImmnSlno) & "' "

                End If

                _dbCommand.CommandText = sSql
                _dbCommand.ExecuteNonQuery()

                ' A cleared given date removes every medicine link recorded for this patient and
                ' vaccine.
                If _immDto.GivenDate = Nothing Then
                    sSql = " Delete From immunization_medicinereq Where PT_NO='" & SqlText(_immDto.PatientNo) & "' AND "
                    sSql = sSql & " PD_CODE='" & SqlText(_immDto.ImmnSlno) & "' "
                    _dbCommand.CommandText = sSql
                    _dbCommand.ExecuteNonQuery()
                End If


                'Save For Medicine

                If Not IsNothing(_immDto.Medicines) Then
                    ' Keeps immunization_medicinereq in step with the medicine list: new items are
                    ' inserted, removed items are deleted, and edited items are left alone. This
                    ' runs whether or not RequestToPharmacy is set.
                    For Each _medTemp As PrescMedDto In _immDto.Medicines
                        With _medTemp
                            If .Edited = False And .Removed = False Then

                                sSql = " Insert Into immunization_medicinereq(US_CODE, PT_NO, PD_CODE, IT_CODE, EDT_DATE, DO_CODE,IMC_MHCODE) "
                                sSql = sSql & "Values('" & SqlText(.UserCode) & "','" & SqlText(_immDto.PatientNo) & "','" & SqlText(_immDto.ImmnSlno) & "','" & SqlText(.MedicineCode) & "',sysdate,'" & SqlText(_immDto.DoCode) & "','" & SqlText(_immDto.MultiHospitalCode) & "') "
                                _dbCommand.CommandText = sSql
                                _dbCommand.ExecuteNonQuery()
                            ElseIf .Removed = True Then
                                sSql = " Delete From immunization_medicinereq Where PT_NO='" & SqlText(_immDto.PatientNo) & "' AND "
                                sSql = sSql & " PD_CODE='" & SqlText(_immDto.ImmnSlno) & "' AND IT_CODE='" & SqlText(.MedicineCode) & "'"
                                _dbCommand.CommandText = sSql
                                _dbCommand.ExecuteNonQuery()
                            End If
                        End With
                    Next
                End If
            Next

            ' The commit happens only after every entry has been written, so a partial batch is
            ' never kept.
            _transaction.Commit()
            _dbConnection.Close()
            ' Cleared so the method returns "" on success.
            sSql = ""

        Catch ex As Exception
            ' The rollback undoes every entry in the batch. Callers receive only the generic
            ' message, and the original message goes to the log.
            If _transaction IsNot Nothing Then _transaction.Rollback()
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Error while saving Immunization.")

        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try
        ' Reached only on success, because the Catch block always throws.
        Return sSql

    End Function

    ''' <summary>
    ''' Returns the stored remarks for one vaccine whose text contains sFilter, ignoring case. An
    ''' empty filter gives LIKE '%%', which matches every non-null remark. Returns Nothing on
    ''' failure.
    ''' </summary>
    Function GetImmnRemarks(ImmnSlno As String, Optional sFilter As String = "") As DataTable
        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try

            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()

            sClinicalUser = _appSettings.GetClinicalUser()

            oCmd.Connection = _dbConnection

            sSql = "   select imm_remarks from immunization_remarks where pd_code='" & SqlText(ImmnSlno) & "' AND upper(imm_remarks) like '%" & SqlText(sFilter.ToUpper) & "%'"

            oCmd.CommandText = sSql
            Using dReader As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dReader)
            End Using

            _dbConnection.Close()
            Return dt

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the medicines configured for a vaccine in immunization_Child, with their item, generic
    ''' and display names. Each row is also outer-joined to the patient's immunization_medicinereq
    ''' rows, so already-recorded items can be marked. Returns Nothing on failure.
    ''' </summary>
    Function GetImmnMedicines(ImmnSlno As String, patientNo As String) As DataTable

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try

            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            oCmd.Connection = _dbConnection

            sSql = " SELECT IMMUNIZATION_CHILD.IT_CODE ItemCode,MedDesc.CM_CODE GenericCode,MEDGENCOMB.CMC_DESC GenericName,"
            sSql = sSql & " MEDDESC.ITC_DESC MedicineName,IMMUNIZATION_CHILD.PD_CODE,MEDDESC.ITC_DESC || '[' || MEDGENCOMB.CMC_DESC || ']' Medicine,"
            ' DECODE maps a null IT_CODE, meaning no saved request for this item, to '0', and any
            ' match to '1'. checkValue repeats the same flag, and DisabledStatus is always 0.
            sSql = sSql & " DECODE(IMMUNIZATION_MEDICINEREQ.IT_CODE,'','0','1') SAVED , "
            sSql = sSql & " DECODE(IMMUNIZATION_MEDICINEREQ.IT_CODE,'','0','1') checkValue,0 DisabledStatus  "
            sSql = sSql & " FROM immunization_Child,Meddesc,MEDGENCOMB,IMMUNIZATION_MEDICINEREQ  "
            sSql = sSql & " WHERE IMMUNIZATION_CHILD.IT_CODE=MEDDESC.IT_CODE "
            sSql = sSql & " AND IMMUNIZATION_CHILD.CM_CODE=MEDGENCOMB.CM_CODE "
            sSql = sSql & " AND MEDDESC.CM_CODE=MEDGENCOMB.CM_CODE "
            sSql = sSql & " AND IMMUNIZATION_CHILD.IT_CODE = IMMUNIZATION_MEDICINEREQ.IT_CODE(+) "
            sSql = sSql & " AND IMMUNIZATION_MEDICINEREQ.PT_NO  (+) ='" & SqlText(patientNo) & "' "
            sSql = sSql & " And IMMUNIZATION_CHILD.pd_code='" & SqlText(ImmnSlno) & "' "

            oCmd.CommandText = sSql
            Using dReader As OleDbDataReader = oCmd.ExecuteReader
                dt.Load(dReader)
            End Using

            _dbConnection.Close()
            Return dt

        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Has no As clause, so it returns Object. The result is True when the procedure detail under
    ''' this request number has a non-empty BMC_SLNO, and False otherwise. With no matching row,
    ''' ExecuteScalar returns Nothing, and Nothing &lt;&gt; "" is False. On failure it returns
    ''' Nothing, which converts to False.
    ''' </summary>
    Function BilledStatus(PrSlno As String, PdCode As String)
        Dim _appSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim _dbConnection As New OleDbConnection
        Dim sSql As String = ""
        Dim isBilled As Boolean = False

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            oCmd.Connection = _dbConnection

            sSql = "  Select nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO From "
            sSql = sSql & "  PATPROCDREQMST,PATPROCDREQDET  Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
            sSql = sSql & "  and PATPROCDREQMST.PR_SLNO='" & SqlText(PrSlno) & "' AND PATPROCDREQDET.PD_CODE='" & SqlText(PdCode) & "' "
            oCmd.CommandText = sSql
            If oCmd.ExecuteScalar() <> "" Then
                isBilled = True
            End If
            _dbConnection.Close()
            Return isBilled
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            _dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns each distinct active vaccine name and number that has a procedure entry. A non-blank
    ''' search keeps names that contain the text, ignoring case. Returns Nothing on failure.
    ''' </summary>
    Public Function GetImmunization(Optional ByVal searchval As String = "") As DataTable

        Dim _appSettings As New AppSettings
        Dim _dbConnection As New OleDbConnection
        Dim _dbCommand As New OleDbCommand
        Dim dttable As New DataTable
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            _dbConnection.ConnectionString = _appSettings.GetConnectionString
            _dbConnection.Open()
            sClinicalUser = _appSettings.GetClinicalUser()
            _dbCommand.Connection = _dbConnection

            sSql = "   SELECT  distinct VACCINATION, "


            sSql = sSql & "         immunization.IMM_SLNO "
            sSql = sSql & "    FROM immunization, vw_prodescription "
            sSql = sSql & "   WHERE     immunization.imm_slno = vw_prodescription.pd_code "

            sSql = sSql & "         AND IMMUNIZATION.STATUS = 'Y' "

            If (searchval.Trim.Length > 0) Then
                sSql = sSql & " and upper(VACCINATION) like '%" & searchval.Trim.ToUpper.Replace("'", "''") & "%'  "
            End If

            ' Sorts by the position of the uppercased search text within VACCINATION, then by
            ' name. For example, a search for "POL" puts POLIO (position 1) before IPOL (position
            ' 2). instr returns 0 when there is no match, which sorts ahead of any match. A blank
            ' search gives instr a null, so only the name ordering applies.
            sSql = sSql & " Order by instr(VACCINATION,'" & searchval.ToUpper.Replace("'", "''") & "'),VACCINATION Asc "

            _dbCommand.CommandText = sSql
            Using dtreader As OleDbDataReader = _dbCommand.ExecuteReader()
                dttable.Load(dtreader)
            End Using

            _dbConnection.Close()
            Return dttable
        Catch ex As Exception
            _appSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbConnection.Dispose()
        End Try

    End Function

End Class
