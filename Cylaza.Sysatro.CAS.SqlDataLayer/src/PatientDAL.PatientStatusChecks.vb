' Patient status checks and lookups against an Oracle database reached over OLE DB, covering
' visits, admissions, block entries, blood groups and the patient master. Each method builds its
' own connection from AppSettings, runs one or two queries whose patient, visit and admission
' values are bound to ? placeholders, and disposes the command and connection in Finally, so no
' connection or state is shared between calls. Outputs of some methods line up with inputs of
' others: the VSC_SLNO column returned by GetVisitNumber is the value GetDocodeOP filters on, and
' an IP number is what GetDocodeIP and SetDonor filter on. Errors are logged through
' AppSettings.SaveTextToFile and end as False or Nothing instead of propagating.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Globalization
Imports System.IO
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PatientDAL

    ''' <summary>
    ''' Returns True only when today's visit by the patient to CasualtyDoCode has a VISIT_DOCTORS
    ''' row for dfltDoCode whose bill status is 'Y'. A missing visit, a null VSC_SLNOUNIQ, a missing
    ''' VISIT_DOCTORS row, any other status, or an exception all yield False.
    ''' </summary>
    Public Function CheckIfPatientConsolidatedBilled(ByVal PtNo As String, ByVal CasualtyDoCode As String, ByVal dfltDoCode As String) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dtchk As New DataTable()
        Dim dt2 As New DataTable()
        Dim sQuery As String = ""

        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con


            sQuery = "SELECT vm.VSC_SLNOUNIQ from visitmast vm,visitdetl vd "
            sQuery += " where vm.vsc_slno=vd.vsc_slno"
            sQuery &= " and vm.pt_no=? "
            sQuery &= " and vd.do_code=?"
            ' The day is taken from the web server clock, formatted as dd/MM/yyyy with the
            ' invariant culture, and compared against trunc(vsd_date), so only visits on the
            ' server's current calendar day match, whatever their time of day.
            sQuery &= " and trunc(vm.vsd_date)=to_date('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture()) & "','dd/MM/yyyy')"

            command.CommandText = sQuery
            ' OLE DB binds ? markers by position, not by name, so these two AddWithValue calls
            ' must stay in the same order as pt_no and do_code in the WHERE clause; a Nothing
            ' argument is sent as an empty string.
            command.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            command.Parameters.AddWithValue("@CasualtyDoCode", If(CasualtyDoCode, ""))
            Using dr As OleDbDataReader = command.ExecuteReader
                dt2.Load(dr)
            End Using


            If Not dt2.Rows.Count > 0 Then
                Return False
            End If


            ' Only the first returned row is used; if the patient saw the casualty doctor more
            ' than once today, any later rows are ignored.
            If Not (IsDBNull(dt2.Rows(0)("vsc_slnouniq"))) Then


                ' NVL turns a null bill status into 'N', so a row that exists but was never marked
                ' counts as not billed.
                sQuery = " SELECT NVL (VSC_BILLSTATUS, 'N') vsc_billstatus "
                sQuery &= "  FROM VISIT_DOCTORS "
                sQuery &= " WHERE vsc_slnouniq = ? AND do_code = ? "

                command.CommandText = sQuery
                ' The same command object is reused, so the two parameters of the first query must
                ' be cleared; otherwise four values would be bound to a statement with two
                ' placeholders.
                command.Parameters.Clear()
                command.Parameters.AddWithValue("@VscSlnoUniq", dt2.Rows(0)("vsc_slnouniq").ToString().Trim())
                command.Parameters.AddWithValue("@DfltDoCode", If(dfltDoCode, ""))

                Using dr1 As OleDbDataReader = command.ExecuteReader
                    dtchk.Load(dr1)
                End Using

                ' When no VISIT_DOCTORS row matches, neither branch returns; control reaches the
                ' end of the function, and a Boolean function with no Return gives False.
                If dtchk.Rows.Count > 0 Then
                    If (dtchk.Rows(0)("vsc_billstatus").ToString().Trim() = "Y") Then
                        Return True
                    Else
                        Return False
                    End If
                End If

            Else
                Return False
            End If

            con.Close()

        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this and every other method here
            ' assume they run inside a web request; outside one, building the message itself
            ' throws from within the Catch block.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            command.Dispose()
            con.Dispose()

        End Try
    End Function


#Region "Cheque the patient is alive(N) or dead(y)"
    ''' <summary>
    ''' Passes the patient number to the database function CHK_duplicate_deathentry and returns
    ''' False only when it answers "N"; any other non-null answer gives True.
    ''' </summary>
    Public Function CheckIfPatientDead(ByVal PtNo As String) As Boolean
        Dim _AppSettings As New AppSettings()
        Dim CheckPatient As String = "N"
        Dim sQuery As String = "select CHK_duplicate_deathentry(?)  from dual"
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con

            command.CommandText = sQuery
            command.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            ' ExecuteScalar returns Object, and assigning it to a String converts it implicitly; a
            ' null database result cannot become a String, so it throws, and the Catch then
            ' returns False.
            CheckPatient = command.ExecuteScalar()
            If CheckPatient = "N" Then
                Return False
            Else
                Return True
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            command.Dispose()
            con.Dispose()
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Returns the PTC_DESC of an active BLOCKPATIENT entry for the patient, a single space when
    ''' that description is null, or Nothing when no active entry exists or the query fails. Callers
    ''' can therefore treat Nothing as "not blocked".
    ''' </summary>
    Public Function CheckBlockedPatient(ByVal _MrdPatientBlock As MRDBlockPatientDto) As String
        Dim _AppSettings As New AppSettings
        Dim strPatientBlock As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dtPatientBlock As New DataTable()
        Dim trn As OleDbTransaction
        Dim strQuery As String = ""
        Dim Result As String
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn


            strQuery = "SELECT NVL(PTC_DESC, ' ') FROM BLOCKPATIENT "
            strQuery = strQuery & " WHERE  PT_NO =  ? "
            ' A null PTC_STOP is treated as 'Y', so entries whose stop flag was never set still
            ' count as active blocks.
            strQuery &= " AND NVL (PTC_STOP, 'Y') = 'Y' "
            command.CommandText = strQuery
            ' The patient number comes from BPC_Ending on the DTO; if that property is Nothing,
            ' Trim throws and the method returns Nothing through the Catch.
            command.Parameters.AddWithValue("@PtNo", _MrdPatientBlock.BPC_Ending.Trim())
            ' ExecuteScalar reads only the first column of the first row, so if several active
            ' entries exist, the one returned depends on the database's row order.
            strPatientBlock = command.ExecuteScalar
            Result = strPatientBlock

            Return Result
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same lookup as CheckBlockedPatient with an added merge filter. The result is "Y" when an
    ''' active entry has ptc_ptmerge equal to 'Y' or null, and Nothing otherwise, including on
    ''' error.
    ''' </summary>
    Public Function CheckBlockedAndMergedPatient(ByVal _MrdPatientBlock As MRDBlockPatientDto) As String
        Dim _AppSettings As New AppSettings
        Dim strPatientBlock As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dtPatientBlock As New DataTable()
        Dim trn As OleDbTransaction
        Dim strQuery As String = ""
        Dim Result As String
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn


            strQuery = "SELECT NVL(ptc_ptmerge, 'Y') FROM BLOCKPATIENT "
            strQuery = strQuery & " WHERE  PT_NO =  ? "
            strQuery &= " AND NVL (PTC_STOP, 'Y') = 'Y' "
            ' Because this filter and the selected expression use the same NVL, the only
            ' non-Nothing value this query can return is 'Y'.
            strQuery &= " AND NVL (ptc_ptmerge, 'Y') = 'Y' "
            command.CommandText = strQuery
            command.Parameters.AddWithValue("@PtNo", _MrdPatientBlock.BPC_Ending.Trim())
            strPatientBlock = command.ExecuteScalar
            Result = strPatientBlock

            Return Result
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            con.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the name, Rh type and status of every blood group whose BGC_STATUS is 'Y'. On an
    ''' exception the Catch does not return, so the function ends and gives Nothing.
    ''' </summary>
    Public Function LoadBloodPriority() As DataTable
        Dim _AppSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sQuery As String = ""
        Try

            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            sQuery &= "SELECT BGC_NAME,BGC_RHTYPE,BGC_STATUS FROM BLOODGROUP WHERE BGC_STATUS='Y'"
            command.CommandText = sQuery

            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function find_admit_ipno for the patient's admission number within the
    ''' hospital code held in session. The result is a one-row table from dual with a single column
    ''' aliased "Ipno"; on error the result is Nothing.
    ''' </summary>
    Public Function GetIPNumber(ByVal PtNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            sQuery = sQuery & "SELECT find_admit_ipno(?,?) ""Ipno"" FROM dual"
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            ' Convert.ToString on a missing session entry gives an empty string rather than
            ' Nothing, so the function is still called with a defined second argument.
            command.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))

            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns at most one row: the patient's most recent VISITMAST entry with slno, VSC_SLNO and
    ''' vsd_date. Example: for three visits, row_number over vsd_date DESC numbers the newest 1, and
    ''' the outer filter slno=1 keeps only that one. If two visits share the latest vsd_date, which
    ''' one gets 1 is up to the database.
    ''' </summary>
    Public Function GetVisitNumber(ByVal PtNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            sQuery &= "SELECT slno, "
            sQuery &= "  VSC_SLNO, "
            sQuery &= "  vsd_date "
            sQuery &= "FROM "
            sQuery &= "  (SELECT row_number() over (order by vsd_date DESC) slno, "
            sQuery &= "    VSC_SLNO, "
            sQuery &= "    vsd_date "
            sQuery &= "  FROM VISITMAST "
            sQuery &= "  WHERE pt_no=? "
            sQuery &= "  ORDER BY vsd_date DESC "
            sQuery &= "  ) "
            sQuery &= "WHERE slno=1 "
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@PtNo", If(PtNo, ""))

            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admitting doctor's code for the given IP number together with the doctor's name.
    ''' The name comes from a scalar subquery, so it is null when no DOCTOR row matches, and the
    ''' query errors if DO_CODE matched more than one DOCTOR row.
    ''' </summary>
    Public Function GetDocodeIP(ByVal Ipno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            sQuery &= "SELECT IPADMISS.DO_CODE, "
            sQuery &= "  (SELECT DOCTOR.DOC_NAME FROM DOCTOR WHERE DO_CODE=IPADMISS.DO_CODE "
            sQuery &= "  ) DOC_NAME "
            sQuery &= "FROM IPADMISS "
            sQuery &= "WHERE IPADMISS.IP_NO =?"

            command.CommandText = sQuery
            command.Parameters.AddWithValue("@Ipno", If(Ipno, ""))

            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one row per VISITDETL line of the given visit, each with its doctor code and name.
    ''' The join to VISITMAST only requires the master row to exist; a visit with several detail
    ''' lines yields several rows.
    ''' </summary>
    Public Function GetDocodeOP(ByVal Visitno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            sQuery &= "SELECT VISITDETL.DO_CODE, "
            sQuery &= "  (SELECT DOCTOR.DOC_NAME FROM DOCTOR WHERE DO_CODE=VISITDETL.DO_CODE "
            sQuery &= "  ) DOC_NAME "
            sQuery &= "FROM VISITDETL, "
            sQuery &= "  VISITMAST "
            sQuery &= "WHERE VISITDETL.VSC_SLNO=VISITMAST.VSC_SLNO "
            sQuery &= "AND VISITMAST.VSC_SLNO  =?"

            command.CommandText = sQuery
            command.Parameters.AddWithValue("@Visitno", If(Visitno, ""))

            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
  
    ''' <summary>
    ''' Set donor...
    ''' </summary>
    ''' <param name="IPNo">IPNo</param>
    ''' <returns>True/False</returns>
    ''' <remarks></remarks>
    Public Function SetDonor(ByVal IPNo As String, Optional sDonor As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            sQuery = sQuery & " UPDATE IPADMISS SET IPC_DONOR=? "
            sQuery = sQuery & " WHERE IP_NO=?"
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@Donor", If(sDonor, ""))
            command.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            Dim i As Integer
            i = command.ExecuteNonQuery()
            trn.Commit()
            If Not (i = 0) Then
                Return True
            End If
            Return False
        Catch ex As Exception
            ' trn is still Nothing if the failure happened before BeginTransaction, hence the
            ' check. After the rollback and log, the Catch does not return, so the Boolean result
            ' is False.
            If trn IsNot Nothing Then trn.Rollback()
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the discharge date and nursing station description for an admission that matches the
    ''' IP number, patient number and session hospital code.
    ''' </summary>
    Public Function GetDiscDetails(ByVal IPNO As String, ByVal PTNO As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim strSql As String
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim trn As OleDbTransaction
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            trn = con.BeginTransaction()
            command.Transaction = trn
            ' The mask 'hh:mi AM' gives a 12-hour clock, so a discharge at 14:30 is shown as 02:30
            ' PM after the dd/mm/yyyy date.
            sQuery = "      select to_char(ipadmiss.Ipd_disc,'dd/mm/yyyy hh:mi AM') DISCDATE ,NURSTATION.NSC_DESC "
            sQuery = sQuery & "      from ipadmiss, bed, NURSTATION "
            ' The (+) outer joins keep the admission row when it has no bed or the bed has no
            ' nursing station; NSC_DESC is then null.
            sQuery = sQuery & "        where ipadmiss.BD_CODE = bed.BD_CODE(+) And bed.NS_CODE = NURSTATION.NS_CODE(+) "
            sQuery = sQuery & "  and ip_no=? and pt_no=? and ipadmiss.IPC_MHCODE=?"
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@IPNO", If(IPNO, ""))
            command.Parameters.AddWithValue("@PTNO", If(PTNO, ""))
            command.Parameters.AddWithValue("@HoCode", Convert.ToString(HttpContext.Current.Session("hoCode")))
            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's number, name, three local address lines and mobile from the patient
    ''' master. A Nothing PTNO makes Trim throw, and the function then returns Nothing through the
    ''' Catch.
    ''' </summary>
    Public Function GetPatientDetl(ByVal PTNO As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            sQuery = " select PT_NO,Ptc_Ptname,Ptc_Loadd1,Ptc_Loadd2,Ptc_Loadd3,PTC_MOBILE"
            sQuery = sQuery & " from patient where PT_NO=? "
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@PTNO", PTNO.Trim)
            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            command.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one row with the date, doctor name and department of the patient's latest
    ''' VISITDETL entry. Doctor is an inner join, so visits whose doctor code has no DOCTOR row are
    ''' skipped. Speciality and Department are outer joins, so a missing link only leaves Dpc_Desc
    ''' null.
    ''' </summary>
    Public Function GetPatientLastVisit(ByVal PTNO As String) As DataTable
        Dim _AppSettings As New AppSettings()
        Dim con As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sQuery As String = ""
        Try
            con.ConnectionString = _AppSettings.GetConnectionString()
            con.Open()
            command.Connection = con
            sQuery &= " SELECT * "
            sQuery &= " FROM "
            sQuery &= "  (SELECT Visitdetl.Vsd_Date, "
            sQuery &= "    doctor.DOC_NAME, "
            sQuery &= "    Department.Dpc_Desc "
            sQuery &= "  FROM visitdetl, "
            sQuery &= "    doctor, "
            sQuery &= "    speciality, "
            sQuery &= "    Department "
            sQuery &= "  WHERE pt_no           =? "
            sQuery &= "  AND Visitdetl.Do_Code = Doctor.Do_Code "
            sQuery &= "  AND Doctor.Sp_Code    = Speciality.Sp_Code(+) "
            sQuery &= "  AND Speciality.Dp_Code= Department.Dp_Code(+) "
            sQuery &= "  ORDER BY vsd_date DESC "
            sQuery &= "  ) "
            ' Oracle assigns ROWNUM as rows leave the subquery, which is already sorted by
            ' vsd_date descending, so Rownum=1 picks the newest visit. Moving the ORDER BY out to
            ' this level would filter before sorting.
            sQuery &= " WHERE Rownum=1 "
            command.CommandText = sQuery
            command.Parameters.AddWithValue("@PTNO", PTNO.Trim)
            Using dr As OleDbDataReader = command.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            command.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
