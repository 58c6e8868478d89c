' Reads and writes the movement of patient charts between the session's MRD outlet, doctors and
' other outlets, against an Oracle database reached through OleDb. Each public method creates its
' own AppSettings, connection and command, builds SQL whose positional ? markers are bound through
' AddParameter in the order they appear, and disposes both objects in Finally. Hospital and outlet
' codes are read from the ASP.NET session and errors are logged with the request URL, so every
' method depends on a live HttpContext with session state. The two save methods draw a fresh
' movement serial from GetSLNO for each row and commit row by row, while SavePatientAnalysis
' updates chart-out rows in one transaction. Read methods return a DataTable, or Nothing after a
' logged failure.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
''' <summary>
''' Holds no fields, so one instance can serve any number of calls; nothing is shared between
''' methods except what they read from the session and the database.
''' </summary>
Public Class ChartmovementDAL

    ''' <summary>
    ''' OleDb ignores parameter names and binds strictly by position, so the order of AddParameter
    ''' calls must match the left-to-right order of ? in the final SQL text. The methods below
    ''' append a fragment and bind its value right after it, which keeps the two in step. Every
    ''' value is sent as VarChar text and Oracle converts it to the column's type.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim prm As OleDbParameter = cmd.Parameters.Add("?", OleDbType.VarChar)
        ' Nothing becomes DBNull, so the column receives NULL instead of raising an error on
        ' ToString.
        If value Is Nothing Then
            prm.Value = DBNull.Value
        Else
            ' Non-null values are sent as their ToString text; a Date passed here would be
            ' formatted by the current culture, whereas dates elsewhere in this class are written
            ' into the SQL as to_date literals with an invariant format and a fixed mask.
            prm.Value = value.ToString()
        End If
    End Sub

    ''' <summary>
    ''' Writes one CHARTMOVEMENT row per DTO, each under its own serial from GetSLNO and in its own
    ''' committed transaction, so a failure on the third item leaves the first two saved and only
    ''' the third rolled back. An item whose checkinslno is "0" starts a new check-in: its movement
    ''' serial doubles as the check-in serial and is stamped back on the open CHARTOUT row. Returns
    ''' False only when the first serial cannot be had; any later failure is rethrown wrapped.
    ''' </summary>
    Public Function SaveCheckIn(ByVal _chartmovementlist As List(Of ChartmovementDto), ByVal _userode As String, Optional ByVal _mhCode As String = "") As Boolean
        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim tmpTran As OleDbTransaction
        Dim strsql As String = ""
        Dim chartmovementdetailAddql As String = ""
        Dim dttime As Date
        Dim IpNo As String = ""
        Dim memno As String = ""
        Dim chartckinno As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString
            conn.Open()

            cmd.Connection = conn

            ' GetSLNO opens its own connection, so this serial is obtained outside the transaction
            ' begun below. If GetSLNO fails it logs and returns Nothing, which VB string
            ' comparison treats as equal to "", so the method returns False without writing
            ' anything.
            memno = GetSLNO()
            chartckinno = memno


            If memno <> "" Then

                tmpTran = conn.BeginTransaction
                cmd.Transaction = tmpTran
                For Each _chartmovement As ChartmovementDto In _chartmovementlist
                    With _chartmovement

                        dttime = Date.Now
                        ' A checkinslno other than "0" means the chart already belongs to a
                        ' check-in and the movement is filed under that serial; "0" means a new
                        ' check-in whose number is the movement serial itself. Example: memno 120
                        ' with checkinslno "0" writes CMC_SLNO 120 and CMC_CHECKINSLNO 120; with
                        ' checkinslno "87" it writes 120 and 87.
                        If .checkinslno <> "0" Then
                            chartckinno = .checkinslno
                        Else
                            chartckinno = memno

                        End If

                        ' Only the IN/OUT timestamp column differs between the two branches; its
                        ' value is sysdate either way, as are CMD_DATE and CMD_EDTDATE, so every
                        ' stored time comes from the database clock, not the web server's.
                        strsql = "INSERT INTO CHARTMOVEMENT(CMC_SLNO,PT_NO,VSC_SLNO,IP_NO,CMD_DATE,"
                        ' Any value other than exactly "IN" is filed as an OUT movement.
                        If .inorout <> "IN" Then
                            strsql += "  CMD_OUT,"

                        Else
                            strsql += "  CMD_IN,"

                        End If
                        strsql += "  CMC_TYPE,US_CODE,CMD_EDTDATE,MH_CODE,CMC_CHECKINSLNO,CMC_REQOUCODE,CMC_REMARKS,DO_CODE,cmc_Destoucode) VALUES ("
                        ' The twelve markers bind, in order: CMC_SLNO, PT_NO, VSC_SLNO, IP_NO,
                        ' CMC_TYPE, US_CODE, MH_CODE, CMC_CHECKINSLNO, CMC_REQOUCODE, CMC_REMARKS,
                        ' DO_CODE and cmc_Destoucode; the three sysdate slots are the date, IN/OUT
                        ' and edit-date columns. Adding a column means inserting its ? and its
                        ' AddParameter call at the same position.
                        strsql += " ?,?,?,"
                        strsql += " ?,sysdate,sysdate,?,"
                        strsql += " ?,sysdate,?,?,?,?,?,?)"
                        cmd.CommandText = strsql
                        ' The command is reused for every item and for the CHARTOUT update, so the
                        ' previous statement's parameters must be cleared first or the new markers
                        ' would bind stale values.
                        cmd.Parameters.Clear()
                        AddParameter(cmd, memno)
                        AddParameter(cmd, .Ptno)
                        AddParameter(cmd, .vscslno)
                        AddParameter(cmd, .ipno)
                        AddParameter(cmd, .cmctype)
                        AddParameter(cmd, _userode)
                        ' MH_CODE comes from the caller's _mhCode argument rather than from the
                        ' session HoCode used by the read methods.
                        AddParameter(cmd, _mhCode)
                        AddParameter(cmd, chartckinno)
                        AddParameter(cmd, .reqoucode)
                        AddParameter(cmd, .cmcremark)
                        AddParameter(cmd, .docode)
                        AddParameter(cmd, .Movetooucode)
                        cmd.ExecuteNonQuery()

                        If .checkinslno.Trim() = "0" Then
                            ' Links the new check-in back to the chart-out row it belongs to: the
                            ' row is found by its exact CHD_OUT timestamp plus type, patient and
                            ' hospital code, and only while it has no CHD_IN and no CHC_SLNO. The
                            ' time is formatted with HH and read with hh24, so 14:07:09 is stored
                            ' back as 14:07:09, not as 2 o'clock. If no row matches,
                            ' ExecuteNonQuery affects zero rows and the save still succeeds.
                            strsql = "UPDATE CHARTOUT SET CMC_CHECKINSLNO=?  WHERE CHD_OUT =  to_date('" & .chdoutdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                            strsql += " AND CHC_TYPE = ? AND PT_NO = ? AND  CHC_MHCODE = ? And CHD_IN IS NULL AND CHC_SLNO IS NULL  "
                            cmd.CommandText = strsql
                            cmd.Parameters.Clear()
                            ' Values follow the markers: CMC_CHECKINSLNO first, then CHC_TYPE
                            ' taken from chartouttype (not cmctype), PT_NO, and CHC_MHCODE from
                            ' the DTO's own mhcode, which may differ from the _mhCode written into
                            ' the movement.
                            AddParameter(cmd, chartckinno)
                            AddParameter(cmd, .chartouttype)
                            AddParameter(cmd, .Ptno)
                            AddParameter(cmd, .mhcode)
                            cmd.ExecuteNonQuery()
                        End If

                        ' Each item is committed on its own. GetSLNO runs on a separate connection
                        ' and cannot see rows still uncommitted here, so the commit comes before
                        ' the next serial is requested. A new transaction is opened straight away
                        ' so the next item, or the final Commit after the loop, always has one to
                        ' use.
                        tmpTran.Commit()
                        tmpTran = conn.BeginTransaction
                        cmd.Transaction = tmpTran
                        ' chartckinno is reset to the new serial, and the checkinslno test at the
                        ' top of the next item sets it again before it is bound.
                        memno = GetSLNO()
                        chartckinno = memno


                    End With
                Next
                ' Commits the transaction opened after the last item, which holds no statements;
                ' the rows themselves were committed inside the loop.
                tmpTran.Commit()
                conn.Close()

            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Rolls back only the item in progress; items committed in earlier iterations stay in
            ' the database.
            If tmpTran IsNot Nothing Then tmpTran.Rollback()
            ' The log line reads HttpContext.Current.Request, so logging itself needs a live
            ' request; every method in this class closes with the same pattern.
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The database error text is searched for the constraint name PR_CHARTMOVEMENT to
            ' report a primary key violation; either way the original exception travels as
            ' InnerException.
            If ex.Message.Contains("PR_CHARTMOVEMENT") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save CheckIN.", ex)
            End If


        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function



    ''' <summary>
    ''' Returns ou_code and ouc_desc of active outlets (ouc_status 'Y', a missing status counting as
    ''' 'N') in the session hospital. _FIlter is appended verbatim after AND, so it must be a
    ''' complete SQL condition and must not contain ? markers, since no parameter is bound for it.
    ''' </summary>
    Public Function GetGeneralOutLets(Optional ByVal _FIlter As String = "") As DataTable
        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strsql As String = ""
        Dim od As New DataTable
        Dim strChFilter As String = ""

        Try
            conn.ConnectionString = st.GetConnectionString
            conn.Open()

            cmd.Connection = conn
            strsql = " select ou_code, ouc_desc from outlet where "
            strsql += "  nvl(ouc_status,'N')='Y' "

            strsql += " and OUC_MHCODE=?"
            ' The hospital code is bound before the filter text is appended, which keeps it
            ' matched to the only ? in the statement.
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            If _FIlter.Trim.Length > 0 Then strsql += " and " & _FIlter.Trim()
            cmd.CommandText = strsql
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                ' DataTable.Load reads the reader to the end, so every row is in memory before the
                ' connection is disposed.
                od.Load(rd)
            End Using
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing is returned on any failure, so callers must test for it before using the
            ' table.
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Asks the database function fn_ChartMovement_slno for the next movement serial, passing the
    ''' current year from the web server's clock as a quoted literal and the session hospital code
    ''' as the bound parameter. Returns the first column of the first row as text, or Nothing after
    ''' a logged failure.
    ''' </summary>
    Public Function GetSLNO() As String
        Dim st As New AppSettings
        Dim strsql As String = ""
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sl As String = ""
        Dim BillNO As String
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "SELECT fn_ChartMovement_slno('" & DateTime.Now.Year & "',?) FROM DUAL"
            ' ASP.NET session keys are compared without regard to case, so "hoCode" here reads the
            ' same entry as "HoCode" elsewhere in this class.
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            cmd.CommandText = strsql
            sl = cmd.ExecuteScalar()
            BillNO = sl
            Return BillNO
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Proposes a check-in serial as one more than today's highest CMC_CHECKINSLNO across all of
    ''' CHARTMOVEMENT, with no hospital filter, "today" being taken from the database clock by
    ''' trunc(sysdate). NVL turns a day with no rows into 1, so the first call of a day returns "2";
    ''' if today's maximum is 41 it returns "42".
    ''' </summary>
    Public Function GetCHKINSLNO() As String
        Dim st As New AppSettings
        Dim strsql As String = ""
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim BillNOString As String
        Dim mindiff As Integer = 1
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "select NVL(max(cmc_checkinslno),1) cmcchkslno from chartmovement where cmd_date >=trunc(sysdate)"
            cmd.CommandText = strsql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ' An aggregate without GROUP BY always yields exactly one row, so this loop
                    ' runs once; the + 1 is applied to the column value under late binding.
                    mindiff = reader.Item(0) + 1
                End While
            End Using
            ' The Integer becomes its decimal text on assignment to the String, and the Catch
            ' returns the same mindiff, so a failure yields "1".
            BillNOString = mindiff
            Return BillNOString
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return mindiff
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts droutlet rows linking the doctor to the outlet within the session hospital; a result
    ''' above zero means the mapping exists. Failures also return 0, so a caller cannot tell an
    ''' error from an absent mapping.
    ''' </summary>
    Public Function CheckOutletmap(ByVal docode As String, ByVal oucode As String) As Integer
        Dim st As New AppSettings
        Dim strsql As String = ""
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim count As Integer = 0
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "select count(*) from droutlet where do_code=? and ou_code=? and doc_mhcode=?"
            AddParameter(cmd, docode)
            AddParameter(cmd, oucode)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))

            cmd.CommandText = strsql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    count = reader.Item(0)
                End While
            End Using

            Return count
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return count
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists charts that have gone out and not come back (CHD_IN null) for visits of doctors mapped
    ''' to the session's MRD outlet, newest first and then by name, limited to chart types N, V and
    ''' A in the session hospital. Each optional argument left at its default drops its filter;
    ''' SheduleDate is tested against Nothing, which for a DateTime is DateTime.MinValue.
    ''' </summary>
    Public Function LodChartOutList(Optional ByVal SheduleDate As DateTime = Nothing, Optional ByVal SheduleToDate As DateTime = Nothing, Optional ByVal ptno As String = "", Optional ByVal docode As String = "") As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason += "        SELECT"
            streason += "    nvl("
            ' A chart-out row with no check-in serial reports '0' here, the same value SaveCheckIn
            ' treats as the start of a new check-in.
            streason += "       chartout.CMC_CHECKINSLNO,"
            streason += "          '0'"
            streason += "   ) CMC_CHECKINSLNO,'' SLNO,CHARTOUT.CHC_TYPE,VISITDETL.BK_SLNO,"
            streason += "   CHD_OUT REQDATE,"
            streason += "   CHC_TYPE,"
            streason += "    pattype.ptc_desc,"
            streason += "    VISITDETL.VSC_SLNO,"
            streason += "   VISITDETL.VSD_DATE,VISITDETL.DO_CODE docode,"
            streason += "   nvl("
            streason += "       visitmast.EMERGENCY_VISIT,"
            streason += "            'N'"
            streason += "    ) emergency,"
            streason += "    nvl("
            streason += "        patient.ptc_pttype,"
            streason += "           'NO'"
            streason += "     ) pttype,"
            streason += "         CHARTOUT.PT_NO PTNO,"
            streason += "       CSESSION.CSC_DESC SESION,"
            ' The salutation gets a trailing dot only when it has none, then the name follows with
            ' no space and INITCAP capitalises after the dot: alias 'mr' with name 'abc' gives
            ' 'Mr.Abc', and alias 'Dr.' gives 'Dr.Abc'.
            streason += "    INITCAP("
            streason += "      DECODE("
            streason += "         INSTR("
            streason += "            SAC_ALIAS,"
            streason += "         '.'"
            streason += "         ),"
            streason += "        0,"
            streason += "           sac_alias || '.',"
            streason += "         sac_alias "
            streason += "      ) || Ptc_ptname"
            streason += "    ) PTNAME,"
            streason += "nvl(patient.PTC_SCANNED,'N') PTC_SCANNED "
            streason += "          FROM  "
            streason += "          CHARTOUT,"
            streason += "         PATIENT,"
            streason += "            DOCTOR,"
            streason += "         OPRACK,"
            streason += "        visitmast,"
            streason += "        salutation,"
            streason += "        VISITDETL,"
            streason += "         CSESSION,"
            streason += "         pattype,"
            streason += "      droutlet  "
            streason += "        WHERE  "
            streason += "       CHARTOUT.PT_NO = PATIENT.PT_NO"
            streason += "   and visitdetl.PT_NO=chartout.PT_NO"
            streason += "  AND visitdetl.vsc_slno    =visitmast.vsc_slno"
            ' Every visit on or after the chart-out day is joined, so a patient with several later
            ' visits to mapped doctors appears once per visit.
            streason += "    and visitdetl.VSD_DATE>=trunc(chartout.CHD_OUT)"
            ' The (+) markers make rack and patient type optional; salutation, doctor and session
            ' are inner joins, so a patient or visit lacking one of those codes is left out of the
            ' list.
            streason += "    AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE"
            streason += "    AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE"
            streason += "   AND patient.sa_code = salutation.sa_code"
            streason += "     AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE"
            streason += "     AND VISITDETL.CS_CODE = CSESSION.CS_CODE"
            streason += "    and visitdetl.DO_CODE=droutlet.DO_CODE"
            streason += "     and visitdetl.MH_CODE=droutlet.DOC_MHCODE"
            streason += "    and droutlet.OU_CODE=?"
            ' This is the first ? in the text, so its value is bound first; the optional filters
            ' below add their values in the same order they append their markers, and the hospital
            ' code comes last.
            AddParameter(cmd, HttpContext.Current.Session("MRDOutletCode"))
            streason += "    AND CHARTOUT.CHD_IN IS NULL"
            If ptno <> "" Then
                streason += "          AND CHARTOUT.PT_NO=?"
                AddParameter(cmd, ptno)
            End If
            If docode <> "" Then
                streason += "  AND visitdetl.DO_CODE = ? "
                AddParameter(cmd, docode)
            End If


            ' Both bounds are inclusive and carry the time of day. SheduleToDate is used only
            ' inside this branch; if it is left at its default the upper bound becomes 01/01/0001
            ' and BETWEEN matches nothing.
            If SheduleDate <> Nothing Then
                streason += "         AND CHARTOUT.CHD_OUT BETWEEN to_date('" & SheduleDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                streason += "                                          AND to_date('" & SheduleToDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')  "
            End If
            streason += "    AND CHARTOUT.CHC_MHCODE = ?"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "    AND CHARTOUT.CHC_TYPE IN("
            streason += "          'N',"
            streason += "          'V','A'"
            streason += "    )"
            ' Correlated on the patient number, this subquery drops any patient with an admission
            ' still lacking IPD_DISC; ipadmiss is not filtered by hospital code here.
            streason += "      AND chartout.pt_no NOT IN("
            streason += "       SELECT"
            streason += "           pt_no "
            streason += "          FROM  "
            streason += "       ipadmiss  "
            streason += "        WHERE   "
            streason += "       chartout.pt_no=ipadmiss.PT_NO and "
            streason += "       ipd_disc IS NULL"
            streason += "   )"
            streason += "        ORDER BY"
            streason += "          CHD_OUT DESC,"
            streason += "        PTNAME"

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns each patient's latest movement (highest CMC_SLNO in the session hospital) joined to
    ''' its chart-out row through the check-in serial. With listtype "IN" it lists untyped movements
    ''' whose chart-out has no CHD_IN, dated by CMD_IN; any other listtype lists typed movements on
    ''' charts with a CHD_OUT, dated by CMD_OUT and labelled with destination and checkout type.
    ''' Both branches alias the date as INOUTDATE so the final ORDER BY works for either.
    ''' </summary>
    Public Function LodCheckinList(ByVal listtype As String, Optional ByVal SheduleDate As DateTime = Nothing, Optional ByVal SheduleToDate As DateTime = Nothing, Optional ByVal ptno As String = "") As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            streason += "     SELECT"
            streason += " chartmovement.CMC_SLNO,nvl(patient.ptc_pttype,'NO') pttype,"
            streason += "  chartmovement.pt_no ptno,"
            streason += "   chartmovement.CMC_CHECKINSLNO,"
            streason += "    chartmovement.CMC_TYPE, "
            streason += "    ("
            streason += "     CASE"
            streason += "       WHEN chartmovement.VSC_SLNO = '0000000000'"
            streason += "     THEN 'N'"
            streason += "        ELSE (select  nvl(visitkey.EMERGENCY_REG,'N') from visitkey where visitkey.vsc_slno=chartmovement.VSC_SLNO)"
            streason += "           End"
            streason += "    ) AS emergency,"

            If listtype = "IN" Then
                streason += "  chartmovement.CMD_IN INOUTDATE,"
                ' Empty docoutlet and CHECKOUTTYPE columns keep the column set the same as in the
                ' OUT branch, so callers can read either result by the same names.
                streason += " '' docoutlet,'' CHECKOUTTYPE, "
            Else
                streason += "  chartmovement.CMD_OUT INOUTDATE,"
                streason += "     ("
                streason += "   CASE"
                ' Type D shows 'Dr.' and the doctor's initcapped name; every other type shows the
                ' description of the requesting outlet in CMC_REQOUCODE.
                streason += "   WHEN CMC_TYPE = 'D'"
                streason += "      THEN (select 'Dr.'|| initcap(doc_name) from doctor where do_code=chartmovement.DO_CODE)"
                streason += "       ELSE (select initcap(ouc_desc) from outlet where ou_code=chartmovement.CMC_REQOUCODE)"
                streason += "           End"
                streason += "  ) AS docoutlet,"
                ' Maps G, P, D and B to words; this DECODE has no default, so any other type,
                ' including a null that NVL turns into 'N', yields NULL.
                streason += "   decode("
                streason += "      nvl("
                streason += "       chartmovement.CMC_TYPE,"
                streason += "             'N'"
                streason += "      ),"
                streason += "          'G',"
                streason += "      'General',"
                streason += "      'P',"
                streason += "    'Pharmacy',"
                streason += "      'D',"
                streason += "        'Doctor',"
                streason += "     'B',"
                streason += "     'Billing'"
                streason += "  ) AS CHECKOUTTYPE,"
            End If

            streason += "  chartmovement.VSC_SLNO,"
            ' Dots are stripped from the salutation and '. ' added back: alias 'Mr.' with name
            ' 'abc' gives 'Mr. Abc'. The salutation join is outer, so a patient without one gets
            ' only '. ' before the name.
            streason += "     initcap(replace(salutation.SAC_ALIAS,'.','') || '. ' ||patient.PTC_PTNAME) PatientName,    "
            streason += "    chartout.DO_CODE,"
            ' Salutation is joined a second time under alias s to build the doctor's titled name
            ' the same way.
            streason += "   initcap(replace(s.sac_alias,'.','') || '. ' ||doctor.DOC_NAME) DocName   "
            streason += "           FROM  "
            streason += "   chartmovement, "
            streason += "  chartout, "
            streason += "   patient, "
            streason += "   salutation,doctor,salutation s "
            streason += "  WHERE "
            streason += "       chartout.cmc_checkinslno = chartmovement.CMC_CHECKINSLNO "
            streason += "   and patient.pt_no=chartmovement.pt_no"
            streason += "   and chartout.PT_NO=chartmovement.PT_NO"

            streason += "    AND patient.sa_code = salutation.sa_code(+)"
            streason += "    and chartout.DO_CODE=doctor.DO_CODE(+)"
            If listtype = "IN" Then
                streason += "   and chartout.CHD_IN is null"
                streason += "   and chartmovement.CMC_TYPE is null"
            Else
                streason += "   and chartout.CHD_OUT is not null"
                streason += "   and chartmovement.CMC_TYPE is not null"
            End If

            streason += "   and doctor.Sa_CODE=s.sa_code(+)"
            ' Keeps only the highest CMC_SLNO per patient, counted within the hospital bound to
            ' this marker, so older movements of the same patient never appear.
            streason += "    AND chartmovement.CMC_SLNO =("
            streason += "       SELECT"
            streason += "         MAX(cmc_slno)"
            streason += "           FROM "
            streason += "            chartmovement "
            streason += "         WHERE "
            streason += "          pt_no = chartout.PT_NO and MH_CODE=?) "
            ' Binding order: this hospital code, then ptno when given, then the hospital code for
            ' the outer MH_CODE test.
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            If ptno <> "" Then
                streason += "          AND chartmovement.PT_NO=?"
                AddParameter(cmd, ptno)
            End If
            ' The window applies to CMD_IN for the IN list and to CMD_OUT otherwise, both bounds
            ' inclusive; as in LodChartOutList, leaving SheduleToDate at its default empties the
            ' result.
            If SheduleDate <> Nothing Then
                If listtype = "IN" Then
                    streason += "         AND CHARTMOVEMENT.CMD_IN BETWEEN  to_date('" & SheduleDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                    streason += "                                          AND to_date('" & SheduleToDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')  "
                Else
                    streason += "         AND CHARTMOVEMENT.CMD_OUT BETWEEN to_date('" & SheduleDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                    streason += "                                          AND to_date('" & SheduleToDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                End If

            End If
            streason += "         AND CHARTMOVEMENT.MH_CODE = ? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "    order by INOUTDATE desc"
            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Inserts one movement per DTO under the check-in serial the DTO already carries, each with
    ''' its own serial from GetSLNO, and leaves CHARTOUT untouched. Like SaveCheckIn it returns
    ''' False only when the first serial is missing and rethrows wrapped errors, with the
    ''' PR_CHARTMOVEMENT constraint name reported as a primary key violation. type chooses the
    ''' timestamp column: exactly "IN" writes CMD_IN, anything else CMD_OUT.
    ''' </summary>
    Public Function SaveCheckOut(ByVal _chartmovementlist As List(Of ChartmovementDto), ByVal _userode As String, ByVal type As String, Optional ByVal _mhCode As String = "") As Boolean
        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim tmpTran As OleDbTransaction
        Dim strsql As String = ""
        Dim chartmovementdetailAddql As String = ""
        Dim dttime As Date
        Dim IpNo As String = ""
        Dim memno As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString
            conn.Open()

            cmd.Connection = conn
            memno = GetSLNO()


            If memno <> "" Then

                tmpTran = conn.BeginTransaction
                cmd.Transaction = tmpTran

                For Each _chartmovement As ChartmovementDto In _chartmovementlist
                    With _chartmovement

                        dttime = Date.Now
                        strsql = "INSERT INTO CHARTMOVEMENT(CMC_SLNO,PT_NO,VSC_SLNO,DO_CODE,"
                        strsql += "  IP_NO,CMD_DATE,"
                        If type <> "IN" Then
                            strsql += " CMD_OUT, "

                        Else
                            strsql += "  CMD_IN, "

                        End If
                        strsql += "   CMC_TYPE, CMC_REQOUCODE,"
                        strsql += "  US_CODE,CMD_EDTDATE,MH_CODE,CMC_CHECKINSLNO,CMC_REMARKS) VALUES ("
                        ' Eleven markers bind, in order: CMC_SLNO, PT_NO, VSC_SLNO, DO_CODE,
                        ' IP_NO, CMC_TYPE, CMC_REQOUCODE, US_CODE, MH_CODE, CMC_CHECKINSLNO and
                        ' CMC_REMARKS; the sysdate slots fill CMD_DATE, the IN/OUT column and
                        ' CMD_EDTDATE. The column order differs from SaveCheckIn's, so the
                        ' AddParameter order differs too.
                        strsql += " ?,?,?,?,"
                        strsql += " ?,sysdate,sysdate,?,?,"
                        strsql += " ?,sysdate,?,?,?)"
                        cmd.CommandText = strsql
                        cmd.Parameters.Clear()
                        AddParameter(cmd, memno)
                        AddParameter(cmd, .Ptno)
                        AddParameter(cmd, .vscslno)
                        AddParameter(cmd, .docode)
                        AddParameter(cmd, .ipno)
                        AddParameter(cmd, .cmctype)
                        AddParameter(cmd, .reqoucode)
                        AddParameter(cmd, _userode)
                        AddParameter(cmd, _mhCode)
                        ' The DTO's checkinslno is written as given, with no special handling of
                        ' "0", so the movement joins whatever check-in the caller supplies.
                        AddParameter(cmd, .checkinslno)
                        AddParameter(cmd, .cmcremark)
                        cmd.ExecuteNonQuery()
                        ' Committed per item, as in SaveCheckIn, before GetSLNO fetches the next
                        ' serial on its own connection.
                        tmpTran.Commit()
                        tmpTran = conn.BeginTransaction
                        cmd.Transaction = tmpTran
                        memno = GetSLNO()

                    End With
                Next
                conn.Close()

            Else
                Return False
            End If

            Return True
        Catch ex As Exception
            ' Only the item in progress is rolled back; earlier items stay committed.
            If tmpTran IsNot Nothing Then tmpTran.Rollback()
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If ex.Message.Contains("PR_CHARTMOVEMENT") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save CheckIN.", ex)
            End If


        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function




    ''' <summary>
    ''' Returns the movement history of one check-in for a patient in the session hospital, oldest
    ''' first by CMC_SLNO, with in and out times as 12-hour text, the remark, the place, the
    ''' checkout type and the user who entered each step. refno and ptno are trimmed before binding,
    ''' so a Nothing in either throws, is logged, and the method returns Nothing.
    ''' </summary>
    Public Function TrackChartDiagram(ByVal ptno As String, ByVal refno As String) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            streason += "     SELECT DISTINCT "
            streason += " chartmovement.CMC_SLNO,"
            streason += "  chartmovement.pt_no ptno,"
            streason += "   chartmovement.CMC_CHECKINSLNO,"
            streason += "    chartmovement.CMC_TYPE, "
            streason += " to_char(chartmovement.CMD_IN,'dd/mm/yyyy hh:mi AM') CMD_IN, "
            streason += "  to_char(chartmovement.CMD_OUT,'dd/mm/yyyy hh:mi AM') CMD_OUT,chartmovement.CMC_REMARKS, "
            streason += "     ("
            streason += "   CASE"
            streason += "   WHEN CMC_TYPE = 'D'"
            ' Place text by type: D gives 'Dr.' and the doctor's name followed by an outlet
            ' description in brackets, H gives the destination outlet from CMC_destOUCODE followed
            ' by the doctor in brackets, and any other type gives the requesting outlet from
            ' CMC_REQOUCODE.
            streason += "      THEN (select 'Dr.'|| initcap(doc_name) ||' ('|| initcap(ouc_desc) ||')' from doctor where do_code=chartmovement.DO_CODE)"
            streason += "   WHEN CMC_TYPE = 'H'"
            streason += "      THEN (select initcap(ouc_desc) from outlet where ou_code=chartmovement.CMC_destOUCODE) ||'(' || (select 'Dr.'|| initcap(doc_name) from doctor where do_code=chartmovement.DO_CODE) ||')' "
            streason += "       ELSE (select initcap(ouc_desc) from outlet where ou_code=chartmovement.CMC_REQOUCODE)"
            streason += "           End"
            streason += "  ) AS docoutlet,"
            streason += "   decode("
            streason += "      nvl("
            streason += "       chartmovement.CMC_TYPE,"
            streason += "             'N'"
            streason += "      ),"
            streason += "          'G',"
            streason += "      'General',"
            streason += "      'P',"
            streason += "    'Pharmacy',"
            streason += "      'D',"
            streason += "        'Doctor',"
            streason += "     'B',"
            streason += "     'Billing'"
            streason += "  ) AS CHECKOUTTYPE,"
            streason += "  chartmovement.VSC_SLNO,"

            streason += "     initcap(replace(salutation.SAC_ALIAS,'.','') || '. ' ||patient.PTC_PTNAME) PatientName ,nvl(users.usc_realname,users.usc_name) username  "

            streason += "           FROM  "
            streason += "   chartmovement, "
            streason += "  chartout, "
            streason += "   patient, "
            streason += "   salutation,doctor,salutation s,outlet,users "
            streason += "  WHERE "
            ' Chart-out rows are reached through the check-in serial, and the join to outlet on
            ' cmc_reqoucode has no (+), so a movement without a requesting outlet code is left out
            ' of the history.
            streason += "       chartout.cmc_checkinslno = chartmovement.CMC_CHECKINSLNO "
            streason += "   and patient.pt_no=chartmovement.pt_no"
            streason += "   and chartout.PT_NO=chartmovement.PT_NO"
            ' Outer join: a movement whose US_CODE has no user still appears with a null username;
            ' otherwise the real name is preferred over the login name.
            streason += "   and chartmovement.US_CODE=users.US_CODE(+) "
            streason += "    AND patient.sa_code = salutation.sa_code(+)"
            streason += "    and chartout.DO_CODE=doctor.DO_CODE(+)"

            streason += "   and doctor.Sa_CODE=s.sa_code(+)"
            streason += "   and outlet.ou_code=chartmovement.cmc_reqoucode "
            streason += "    AND chartmovement.CMC_CHECKINSLNO =?"
            AddParameter(cmd, refno.Trim)

            streason += "          AND chartmovement.PT_NO=?"
            AddParameter(cmd, ptno.Trim)

            streason += "         AND CHARTMOVEMENT.MH_CODE = ? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "         order by cmc_slno asc "
            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Builds a one-patient summary from that patient's most recent chart-out in the session
    ''' hospital: age, gender, titled name, chart-out and check-in times, check-in serial, and a
    ''' Location text saying where the chart is now. Markers are spread through nested subqueries,
    ''' so each AddParameter call sits right after the text holding its marker; moving a fragment
    ''' without its call shifts every value after it.
    ''' </summary>
    Public Function LoadChartdetailsbyptno(ByVal ptno As String, Optional ByVal _LstConThrEmrInd As Boolean = False) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason += "     SELECT  "
            ' Shows the largest non-zero unit: years if set, else months, else days, else nothing,
            ' with nulls counting as 0; a patient with 0 years and 7 months shows '7 Months'.
            streason += " decode ( nvl ( patient.PTN_YEARAGE , 0 ) , 0 , decode ( nvl ( patient.PTN_MONTHAGE , 0 ) , 0 ,"
            streason += "decode ( nvl ( patient.PTN_DAYAGE , 0 ) , 0 , '' , to_char ( patient.PTN_DAYAGE ) || ' Days' ) , to_char ( patient.PTN_MONTHAGE ) || ' Months' ) , "
            streason += " to_char ( patient.PTN_YEARAGE ) || ' Years' ) age ,"
            ' A missing sex counts as 'M', and codes other than M, F, T and O fall to 'Other'.
            streason += "    to_char(chartout.CHD_OUT,'dd/mm/yyyy hh:mi:ss AM') CHD_OUT,to_char(chartout.CHD_IN,'dd/mm/yyyy hh:mi:ss AM') CHD_IN, decode(nvl(patient.PTC_SEX,'M'),'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"
            streason += "   chartout.CMC_CHECKINSLNO,chartout.chc_type,"
            streason += "    initcap("
            streason += "         REPLACE( salutation.SAC_ALIAS, '.', '' ) || '. ' || patient.PTC_PTNAME"
            streason += "    ) PatientName,"
            ' WHEN branches are tried in order and the first match wins: a chart back in (CHD_IN
            ' set) is at 'MRD'; chart type 'I' is 'Patient Admitted'; a chart with no check-in
            ' serial whose patient's latest admission has no discharge is also 'Patient Admitted';
            ' a chart with no check-in serial otherwise is 'Waiting for Check-In'; a checked-in
            ' chart takes its place from the latest movement.
            streason += "   ( CASE "
            streason += "          WHEN  chartout.CHD_IN is not null"
            streason += "          THEN 'MRD' "
            streason += "    WHEN chartout.CHC_TYPE='I' THEN 'Patient Admitted' "
            streason += "    WHEN chartout.CHD_IN IS NULL  AND chartout.CMC_CHECKINSLNO IS NULL  and  (select count(*) from ipadmiss where pt_no=? and IPC_MHCODE = ? ) > 0 and (select ipadmiss.IPD_DISC  from ipadmiss where pt_no=? and ipd_date=(select max(ipd_date) from ipadmiss where pt_no=? and IPC_MHCODE = ?)) is null"
            ' These five values match the five markers of the admission branch in order: patient,
            ' hospital, patient, patient, hospital.
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            AddParameter(cmd, ptno)
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "    then 'Patient Admitted'"
            streason += "      WHEN chartout.CHD_IN is null and chartout.CMC_CHECKINSLNO is null "
            streason += "          THEN 'Waiting for Check-In' "
            streason += "         ELSE(   "
            ' The ELSE branch finds the movement with the highest CMC_SLNO for the patient in this
            ' hospital, joined to chart-out rows through the check-in serial, and turns its type
            ' into a place: D the doctor, A 'Admission', M a waiting message, C 'casualty', H the
            ' destination outlet, anything else 'MRD'.
            streason += "    ( select distinct docoutlet from (select chartmovement.do_code,chartmovement.CMC_REQOUCODE,cmc_slno, (CASE"
            streason += "           WHEN CMC_TYPE = 'D'"
            streason += "          THEN("
            streason += "             SELECT"
            streason += "       'Dr.' || initcap(doc_name)"
            streason += "           FROM "
            streason += "           doctor "
            streason += "          WHERE   "
            streason += "           do_code = chartmovement.DO_CODE"
            streason += "           )"
            streason += "       when CMC_TYPE='A' then 'Admission'"
            streason += "        when CMC_TYPE='M' then 'Waiting for  Chart In to MRD'"
            streason += "       when CMC_TYPE='C' then 'casualty'"
            streason += "   when CMC_TYPE='H' then ("
            streason += "              SELECT"
            streason += "            initcap(ouc_desc)"
            streason += "            FROM  "
            streason += "          outlet  "
            streason += "           WHERE "
            streason += "            ou_code = chartmovement.CMC_DESTOUCODE  "
            streason += "   ) "
            streason += "           ELSE("
            streason += " 'MRD' "
            streason += "          )"
            streason += "            End"
            streason += "    ) AS docoutlet "
            streason += "          from  "
            streason += "          chartmovement, "
            streason += "           chartout  "
            streason += "      where  "
            streason += "        chartmovement.CMC_CHECKINSLNO = chartout.CMC_CHECKINSLNO"
            streason += "     AND chartmovement.CMC_SLNO =( "
            streason += "       SELECT"
            streason += "           MAX(cmc_slno) "
            streason += "          FROM  "
            streason += "         chartmovement "
            streason += "       WHERE  "
            streason += "         pt_no = ? and MH_CODE = ?"
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "   )  "
            streason += " )  "
            streason += "  ))  "
            streason += "        End "
            streason += "     ) AS Location,chartout.vsc_slno ,    "
            ' When requested, EMRCONSULT is the highest ECC_CONSULT flag on the patient's latest
            ' consult date, that date taken within the session hospital, and 'N' when there is
            ' none; otherwise the column is the constant 'N' and no value is bound, which is why
            ' the binding sits inside the If.
            If _LstConThrEmrInd = True Then
                streason += " NVL(( SELECT max(NVL(ECC_CONSULT,'N')) EMRCONSULT FROM EMRCONSULT WHERE PT_NO=chartout.pt_no "
                streason += " AND ECD_CONSULTDATE=(SELECT MAX(ECD_CONSULTDATE) FROM EMRCONSULT WHERE PT_NO=chartout.pt_no and EMRCONSULT.MH_CODE=?)),'N') EMRCONSULT "
                AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            Else
                streason += " 'N' EMRCONSULT "
            End If
            ' DEATHSTATUS is 'Y' when any death register row exists for the patient, with no
            ' hospital filter; PTC_MLC defaults to 'N'.
            streason += " ,NVL(PATIENT.PTC_MLC,'N') PTC_MLC,CASE WHEN (SELECT COUNT(*) FROM DEATHREGMAST WHERE PT_NO = ?) > 0 THEN 'Y' ELSE 'N' END AS DEATHSTATUS "
            AddParameter(cmd, ptno)
            streason += "          FROM   "
            streason += "         chartout,"
            streason += "           patient,"
            streason += "         salutation  "
            streason += "       WHERE  "
            streason += "     chartout.pt_no = patient.pt_no "
            streason += "     AND patient.sa_code = salutation.sa_code(+)"
            ' Only chart-out rows at the patient's latest CHD_OUT in the session hospital are
            ' kept, so one row results unless two rows share that exact time.
            streason += "  AND CHD_OUT =("
            streason += "        SELECT"
            streason += "            MAX(CHD_OUT)"
            streason += "           FROM  "
            streason += "        chartout  "
            streason += "          WHERE   "
            streason += "       chartout.PT_NO = ? and chartout.CHC_MHCODE = ? "
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "   )   "
            streason += "    AND chartout.PT_NO = ?"
            AddParameter(cmd, ptno)
            streason += "         AND chartout.CHC_MHCODE = ? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Offers the doctors a patient visited on visitdate (non-cancelled visits, doctors active in
    ''' the session hospital) who have had no 'D' movement of that patient's chart on that day. The
    ''' first half lists mappings to the given outlet, the second half mappings to any other outlet,
    ''' joined by UNION ALL; DISTINCT works within each half only, so a doctor mapped to both
    ''' appears once per outlet.
    ''' </summary>
    Public Function LoadDoctor(ByVal ptno As String, ByVal visitdate As Date, ByVal oucode As String) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The label is the doctor's name, the outlet description in brackets and, when the
            ' visit has an appointment time, that time in brackets, for example 'ABC
            ' (General)(10:30:00 AM)'.
            streason = " select distinct visitdetl.do_code,droutlet.ou_code,doctor.doc_name || ' (' || (select initcap(ouc_desc) from outlet where ou_code=droutlet.ou_code) || ')' || case when vsd_apptime is null then '' else '(' || to_char(vsd_apptime,'hh:mi:ss AM') || ')' end  doc_name"
            streason += "       from visitdetl, doctor, droutlet, outlet,doctor_multi "
            streason += "       where visitdetl.do_code = doctor.do_code"
            streason += "       and doctor.do_code=doctor_multi.do_code and droutlet.DOC_MHCODE=doctor_multi.mh_code"
            streason += "       and droutlet.do_code(+)=visitdetl.do_code"
            streason += "       and droutlet.doc_mhcode=visitdetl.mh_code "
            streason += "       and visitdetl.mh_code=? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "       and PT_NO=? and nvl(vsc_cancel,'N')='N' and VSD_DATE=to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            AddParameter(cmd, ptno)
            streason += "       and nvl(doctor_multi.doc_status,'N')='Y'"
            ' OUTLET has no join condition, so OUTLET.ou_code=? only requires the given outlet
            ' code to exist in OUTLET; with DISTINCT it adds no extra rows.
            streason += "       and OUTLET.ou_code=? "
            AddParameter(cmd, oucode)
            streason += "         and droutlet.ou_code =? "
            AddParameter(cmd, oucode)
            ' Each half binds six values in this order: hospital, patient, outlet, outlet,
            ' patient, hospital. The day window runs from 00:00:00 to 23:59:59 of visitdate, both
            ' written as literals.
            streason += "    and visitdetl.do_code not in (select do_code from chartmovement where cmc_type='D' and PT_NO=? and cmd_date between to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            AddParameter(cmd, ptno)
            streason += "    and to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and chartmovement.mh_code=?) "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "      union all   "
            streason += "   select distinct visitdetl.do_code,droutlet.ou_code,doctor.doc_name || ' (' || (select initcap(ouc_desc) from outlet where ou_code=droutlet.ou_code) || ')' || case when vsd_apptime is null then '' else '(' || to_char(vsd_apptime,'hh:mi:ss AM') || ')' end  doc_name"
            streason += "        from visitdetl, doctor, droutlet, outlet,doctor_multi "
            streason += "        where visitdetl.do_code = doctor.do_code"
            streason += "       and doctor.do_code=doctor_multi.do_code and droutlet.DOC_MHCODE=doctor_multi.mh_code"
            streason += "       and droutlet.do_code(+)=visitdetl.do_code"
            streason += "       and droutlet.doc_mhcode=visitdetl.mh_code "
            streason += "       and visitdetl.mh_code=? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "       and PT_NO=? and nvl(vsc_cancel,'N')='N' and VSD_DATE=to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            AddParameter(cmd, ptno)
            streason += "       and nvl(doctor_multi.doc_status,'N')='Y'"
            streason += "       and OUTLET.ou_code=? "
            AddParameter(cmd, oucode)
            streason += "         and droutlet.ou_code not in(?)  "
            AddParameter(cmd, oucode)
            streason += "    and visitdetl.do_code not in (select do_code from chartmovement where cmc_type='D' and PT_NO=? and cmd_date between to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            AddParameter(cmd, ptno)
            streason += "    and to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and chartmovement.mh_code=?) "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists active doctors of the session hospital mapped to the session's MRD outlet, with the
    ''' title built as in LodCheckinList ('Dr' and 'abc' give 'Dr. Abc'), sorted by the raw doctor
    ''' name rather than the displayed text.
    ''' </summary>
    Public Function FillDoctor() As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim strsql As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "SELECT"
            strsql &= " initcap(REPLACE( SALUTATION.SAC_ALIAS, '.', '' ) || '. ' || doctor.DOC_NAME) DOC_NAME,doctor.do_code "
            strsql += " FROM doctor,doctor_multi,droutlet, salutation WHERE  "
            strsql += " doctor.DO_CODE = droutlet.DO_CODE(+)"
            strsql += " and doctor.do_code=doctor_multi.do_code and droutlet.DOC_MHCODE=doctor_multi.mh_code"
            strsql += " and    doctor.SA_CODE= salutation.SA_CODE(+) and DOC_MHCODE=?"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            strsql += " AND nvl(doctor_multi.doc_status,'N') = 'Y'"
            strsql += " AND droutlet.ou_code = ?"
            AddParameter(cmd, HttpContext.Current.Session("MRDOutletCode"))
            strsql += " order by doctor.doc_name "
            cmd.CommandText = strsql
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the bed history of one admission of the patient: each rmall row occupied by a
    ''' patient ('P'), with bed number, nursing station, the admission's discharge date and the
    ''' user, in occupancy order. A non-blank refno selects that IP number; otherwise the admission
    ''' with the latest ipd_date in the session hospital is used.
    ''' </summary>
    Public Function IPTrackChartDiagram(ByVal ptno As String, Optional ByVal refno As String = "") As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason += "     SELECT rmall.BD_code,ipadmiss.IPD_DISC,"
            streason += "   TO_CHAR(rmall.rmd_occupdate,'dd/mm/yyyy hh:mi AM') INTIME ,"
            streason += "             patient.ptc_ptname,"
            streason += "             bed.bdc_no BEDNO,"
            streason += "            nurstation.NSC_DESC NS,nvl(users.usc_realname,users.usc_name) UserName "
            streason += "           FROM  rmall,"
            streason += "               ipadmiss,"
            streason += "              patient,"
            streason += "              bed,"
            streason += "              NURSTATION,users"
            streason += "             WHERE rmall.BD_code = bed.BD_code(+) and rmall.us_code = users.us_code(+)"
            streason += "  AND ipadmiss.ip_no     =rmall.ip_no(+)"
            streason += "  AND ipadmiss.pt_no     =patient.pt_no(+)"
            streason += "  AND bed.ns_code        =nurstation.ns_code(+)"
            streason += "   and rmall.rmc_occupby='P' "
            streason += "    AND ipadmiss.pt_no=?"
            AddParameter(cmd, ptno)

            ' refno is trimmed only for this test; the value bound below is the text as passed.
            ' Either branch keeps the markers in step: one value for the IP number, or patient and
            ' hospital for the latest-date subquery, followed by the hospital code for the outer
            ' filter.
            If refno.Trim() <> "" Then
                streason += "   and ipadmiss.ip_no=? "
                AddParameter(cmd, refno)
            Else
                streason += "  AND ipadmiss.ipd_date  ="
                streason += "  (SELECT MAX(ipd_date) FROM ipadmiss WHERE pt_no=? and ipadmiss.IPC_MHCODE=?"
                AddParameter(cmd, ptno)
                AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                streason += "   )"
            End If
            streason += "   and ipadmiss.IPC_MHCODE=?"
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            streason += "      ORDER BY rmall.rmd_occupdate"

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Counts admissions of the patient on the latest ipd_date in the session hospital that have no
    ''' IPD_DISC; above zero means the latest admission is still open. The same 0 comes back for no
    ''' admission, a discharged one, or a failure.
    ''' </summary>
    Public Function CheckIPOP(ByVal ptno As String) As Integer
        Dim st As New AppSettings
        Dim strsql As String = ""
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim count As Integer = 0
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "select count(*) from ipadmiss where pt_no=? and ipadmiss.IPD_DISC is null and ipadmiss.ipd_date=(select max(ipd_date) from ipadmiss where pt_no=? and ipadmiss.IPC_MHCODE=?) and ipadmiss.IPC_MHCODE=?"
            AddParameter(cmd, ptno)
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            cmd.CommandText = strsql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    count = reader.Item(0)
                End While
            End Using

            Return count
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return count
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the IP number of the patient's admission with the latest ipd_date in the session
    ''' hospital, or "" when there is none or the query fails. If several admissions share that
    ''' date, the loop keeps the last row the reader returns, and the query sets no order.
    ''' </summary>
    Public Function GetIPno(ByVal ptno As String) As String
        Dim st As New AppSettings
        Dim strsql As String = ""
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ipno As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            strsql = "select ip_no from ipadmiss where pt_no=? and  ipadmiss.ipd_date=(select max(ipd_date) from ipadmiss where pt_no=? and ipadmiss.IPC_MHCODE=?) and ipadmiss.IPC_MHCODE=?"
            AddParameter(cmd, ptno)
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            cmd.CommandText = strsql
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                While reader.Read()
                    ipno = reader.Item(0).ToString
                End While
            End Using

            Return ipno
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ipno
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists doctors of the patient's non-cancelled visits on visitdate who are mapped to outlets
    ''' other than oucode and have had no 'D' movement for the patient that day, the same selection
    ''' as the second half of LoadDoctor.
    ''' </summary>
    Public Function Loadhelpdesk(ByVal ptno As String, ByVal visitdate As Date, ByVal oucode As String) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' The key joins do_code and ou_code with '|', for example 'D1|O2', for the caller to
            ' split. The outlet description is looked up only for outlets with OUC_TYPE 'M' and
            ' OUC_OUTLET 'Y'; for others the subquery is null and Oracle's || skips it, leaving '
            ' (' plus the doctor name and ')'.
            streason += "   select distinct visitdetl.do_code||'|'||droutlet.ou_code dooucode,(select initcap(ouc_desc) from outlet where ou_code=droutlet.ou_code AND OUC_TYPE  ='M' AND OUC_OUTLET='Y')  || ' (' || doctor.doc_name || ')'   doc_name"
            streason += "        from visitdetl, doctor, droutlet, outlet "
            streason += "        where visitdetl.do_code = doctor.do_code"
            streason += "       and droutlet.do_code(+)=visitdetl.do_code"
            streason += "       and droutlet.doc_mhcode=visitdetl.mh_code "
            streason += "       and visitdetl.mh_code=? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            ' Binding order: hospital, patient, outlet, outlet, patient, hospital, matching the
            ' markers as they are appended.
            streason += "       and PT_NO=? and nvl(vsc_cancel,'N')='N' and VSD_DATE=to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            AddParameter(cmd, ptno)
            streason += "       and nvl(doc_status,'N')='Y'"
            streason += "       and OUTLET.ou_code=? "
            AddParameter(cmd, oucode)
            streason += "         and droutlet.ou_code not in(?)  "
            AddParameter(cmd, oucode)
            streason += "    and visitdetl.do_code not in (select do_code from chartmovement where cmc_type='D' and PT_NO=? and cmd_date between to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            AddParameter(cmd, ptno)
            streason += "    and to_date('" & visitdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and chartmovement.mh_code=?) "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the patient's chart-out row at the given outdate, or at the latest CHD_OUT in the
    ''' session hospital when outdate is left at its default, with times as 12-hour text. For chart
    ''' type 'R' the destination and description come from the RECORDREQUISITION row with the same
    ''' patient and chart-out time; other types show the doctor. Username is the user on the row and
    ''' Chartoutuser the one in CHC_OUTUSCODE, each preferring the real name.
    ''' </summary>
    Public Function WaitngforCheckinTrack(ByVal ptno As String, Optional ByVal refno As String = "", Optional ByVal outdate As DateTime = Nothing) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason = "                  select to_char(chartout.chd_out,'dd/mm/yyyy hh:mi AM') CHD_OUT,to_char(chartout.chd_in,'dd/mm/yyyy hh:mi AM') CHD_IN,chc_type,PT_NO,"
            streason += "                  case when chc_type='R' then"
            streason += "                        'Direct chart issue to ' || (select RRC_REQBY FROM RECORDREQUISITION WHERE PT_NO=CHARTOUT.PT_NO AND RRD_CHARTOUTDT=CHARTOUT.CHD_OUT and RECORDREQUISITION.RRC_MHCODE=?)"
            ' The three requisition subqueries each take the hospital code, bound in the order
            ' their markers appear and before the patient number of the main filter.
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "                      else"
            streason += "              (select 'Dr.'|| initcap(doc_name) from doctor where do_code=chartout.do_code) end docoutlet,"
            streason += "                  case when chc_type='R' then"
            streason += "                       (select RRC_REQBY FROM RECORDREQUISITION WHERE PT_NO=CHARTOUT.PT_NO AND RRD_CHARTOUTDT=CHARTOUT.CHD_OUT and RECORDREQUISITION.RRC_MHCODE=?)"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "                      else"
            streason += "              (select 'Dr.'|| initcap(doc_name) from doctor where do_code=chartout.do_code)"
            streason += "               end outlet, Case When Chc_Type='R' Then ("
            streason += "               Select Rrc_Desc"
            streason += "               From Recordrequisition "
            streason += "               Where Pt_No = Chartout.Pt_No "
            streason += "               And Rrd_Chartoutdt=Chartout.Chd_Out "
            streason += "               And Recordrequisition.Rrc_Mhcode=?) Else '' End Description,"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "               nvl(users.usc_realname,users.usc_name) Username,Nvl(B.Usc_Realname,B.Usc_Name) Chartoutuser"
            streason += " from chartout,users,Users B  where chartout.us_code=users.us_code(+) And Chartout.Chc_Outuscode = B.Us_Code(+) and pt_no=?"
            AddParameter(cmd, ptno)

            If outdate <> Nothing Then
                ' outdate is written with the same invariant format and hh24 mask as elsewhere, so
                ' it must equal the stored CHD_OUT to the second to find the row.
                streason += "    and CHD_OUT =  to_date('" & outdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
            Else
                streason += "   and  chd_out=(select max(chd_out) from chartout where pt_no=? and CHC_MHCODE=?)"
                AddParameter(cmd, ptno)
                AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            End If

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns every chart-out of the patient in the session hospital with its visit, type and
    ''' check-in serial. The outer ORDER BY decides the final order, so rows come back oldest first.
    ''' </summary>
    Public Function PreviousChartoutDates(ByVal ptno As String) As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason = "select * from (select chd_out,vsc_slno,chc_type,cmc_checkinslno from chartout  where pt_no=? and CHC_MHCODE=? order by chd_out desc) ORDER BY chd_out ASC "
            AddParameter(cmd, ptno)
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists open chart-outs (no CHD_IN) of types N, V and A for visits of doctors mapped to the
    ''' session's MRD outlet, with the reported and consult times that SavePatientAnalysis writes.
    ''' It differs from LodChartOutList in joining visitkey, in covering one calendar day, and in
    ''' excluding patients with an open admission in the session hospital.
    ''' </summary>
    Public Function GetPatientCharout(Optional ByVal SheduleDate As DateTime = Nothing, Optional ByVal SheduleToDate As DateTime = Nothing, Optional ByVal docode As String = "") As DataTable

        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim od As New DataTable
        Dim streason As String = ""
        Try
            conn.ConnectionString = st.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            streason += "       SELECT  visitdetl.pt_no PTNO,TO_CHAR(chd_out ,'dd/MM/yyyy hh:mi AM')chd_out, CHARTOUT.VSC_SLNO, CHARTOUT.CHC_TYPE, CHARTOUT.DO_CODE, "
            streason += "    INITCAP( DECODE( INSTR( SAC_ALIAS, '.' ), 0, sac_alias "
            streason += "       || '.', sac_alias ) "
            streason += "         || Ptc_ptname ) PTNAME,  pattype.PTC_DESC,    INITCAP (DOCTOR.DOC_NAME) REQBY,  csession.csc_alias SESION, "
            streason += " TO_CHAR(CHD_PTREPORTEDTIME,'dd/MM/yyyy hh:mi:ss AM') CHD_PTREPORTEDTIME,"
            streason += " TO_CHAR(CHD_PTCONSULTTIME,'dd/MM/yyyy hh:mi:ss AM') CHD_PTCONSULTTIME, "
            ' Saved reads 'E' when either time has been recorded and 'I' when neither has; a row
            ' with only a consult time is 'E'.
            streason += " DECODE (NVL(CHD_PTREPORTEDTIME,''),'',Decode(NVL(CHD_PTCONSULTTIME,''),'','I','E'),'E') Saved "
            streason += "          FROM  "
            streason += "          CHARTOUT,"
            streason += "         PATIENT,"
            streason += "            DOCTOR,"
            streason += "         OPRACK,"
            streason += "        visitkey,"
            streason += "        salutation,"
            streason += "        VISITDETL,"
            streason += "         CSESSION,"
            streason += "         pattype,"
            streason += "      droutlet  "
            streason += "        WHERE  "
            streason += "       CHARTOUT.PT_NO = PATIENT.PT_NO"
            streason += "   and visitdetl.PT_NO=chartout.PT_NO"
            streason += "    AND visitdetl.VSC_SLNO = visitkey.VSC_SLNO"
            streason += "    AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE"
            streason += "    AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE"
            streason += "   AND patient.sa_code = salutation.sa_code"
            streason += "     AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE"
            streason += "     AND VISITDETL.CS_CODE = CSESSION.CS_CODE"
            streason += "    and visitdetl.DO_CODE=droutlet.DO_CODE"
            streason += "     and visitdetl.MH_CODE=droutlet.DOC_MHCODE"
            streason += "    and droutlet.OU_CODE=?"
            AddParameter(cmd, HttpContext.Current.Session("MRDOutletCode"))
            streason += "    AND CHARTOUT.CHD_IN IS NULL"

            If docode <> "" Then
                streason += "  AND visitdetl.DO_CODE = ? "
                AddParameter(cmd, docode)
            End If


            ' Only the date part of SheduleDate is used, spanning 00:00:00 to 23:59:59 of that
            ' day.
            If SheduleDate <> Nothing Then
                streason += "         AND  CHARTOUT.CHD_OUT BETWEEN to_date('" & SheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                streason += "    and to_date('" & SheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If
            streason += "    AND CHARTOUT.CHC_MHCODE = ?"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "    AND CHARTOUT.CHC_TYPE IN("
            streason += "          'N',"
            streason += "          'V','A'"
            streason += "    )"
            ' This subquery is not correlated with the outer row: it removes every patient who has
            ' an admission lacking IPD_DISC in the session hospital.
            streason += "      AND chartout.pt_no NOT IN("
            streason += "       SELECT"
            streason += "           pt_no "
            streason += "          FROM  "
            streason += "       ipadmiss  "
            streason += "        WHERE   "
            streason += "       ipd_disc IS NULL and IPC_MHCODE=?"
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            streason += "   )"
            streason += "        ORDER BY"
            streason += "          CHD_OUT DESC,"
            streason += "        PTNAME"

            cmd.CommandText = streason
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()
            Return od
        Catch ex As Exception
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Writes reported and consult times onto chart-out rows inside one transaction: every update
    ''' is committed, or on any failure all are rolled back and the method returns False instead of
    ''' throwing. A time left at its default, DateTime.MinValue tested against Nothing, sets its
    ''' column to NULL.
    ''' </summary>
    Public Function SavePatientAnalysis(ByVal _mrdPatient As List(Of MRDPatientAnalysisDto)) As Boolean
        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim tmpTran As OleDbTransaction
        Dim stringSql As String = ""

        Try
            conn.ConnectionString = st.GetConnectionString
            conn.Open()

            cmd.Connection = conn
            tmpTran = conn.BeginTransaction
            cmd.Transaction = tmpTran

            For Each _patientAnalysis As MRDPatientAnalysisDto In _mrdPatient
                With _patientAnalysis


                    stringSql = "UPDATE CHARTOUT SET "
                    ' Each SET fragment carries its own separator: the reported-time branch always
                    ' ends in a comma and the consult-time branch never does, so the clause is
                    ' valid in all four combinations.
                    If .ReportTime <> Nothing Then
                        stringSql += "    CHD_PTREPORTEDTIME=TO_DATE('" & .ReportTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                    Else
                        stringSql += "    CHD_PTREPORTEDTIME = NULL,"
                    End If

                    If .ConsultTime <> Nothing Then
                        stringSql += "    CHD_PTCONSULTTIME=TO_DATE('" & .ConsultTime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                    Else
                        stringSql += "    CHD_PTCONSULTTIME = NULL"
                    End If

                    ' The command is reused for every row, so old parameters are cleared before
                    ' this row's markers are bound: PT_NO, VSC_SLNO, DO_CODE, then CHC_TYPE, with
                    ' CHD_OUT written as a literal between them.
                    cmd.Parameters.Clear()
                    stringSql += "   WHERE PT_NO = ?    "
                    AddParameter(cmd, .PT_NO)
                    stringSql += "   AND VSC_SLNO = ?    "
                    AddParameter(cmd, .VSC_SLNO)
                    stringSql += "   AND DO_CODE = ?    "
                    AddParameter(cmd, .DO_CODE)
                    ' Rows are matched on the exact chart-out time to the second; a row whose
                    ' stored time differs is not updated, and ExecuteNonQuery reports zero rows
                    ' without an error, so the method still returns True.
                    stringSql += "   AND CHD_OUT = TO_DATE('" & .ChdOutDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')   "
                    stringSql += "   AND CHC_TYPE = ?    "
                    AddParameter(cmd, .CHC_TYPE)

                    cmd.CommandText = stringSql
                    cmd.ExecuteNonQuery()
                End With
            Next

            tmpTran.Commit()
            conn.Close()

            Return True
        Catch ex As Exception
            If tmpTran IsNot Nothing Then tmpTran.Rollback()
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when the most recently edited movement (highest CMD_EDTDATE) of the
    ''' patient's visit in the session hospital has exactly the given type and doctor code. Example:
    ''' latest row type 'D', doctor 'X' with arguments 'D' and 'X' gives True, with 'D' and 'Y'
    ''' gives False; no rows or any failure also give False. If two rows share the latest edit time,
    ''' which one is first is up to the database.
    ''' </summary>
    Public Function GetLastCheckin(ByVal PtNo As String, ByVal VscSlno As String, ByVal Type As String, ByVal DoCode As String) As Boolean
        Dim st As New AppSettings

        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim tmpTran As OleDbTransaction
        Dim stringSql As String = ""
        Dim od As New DataTable

        Try
            conn.ConnectionString = st.GetConnectionString
            conn.Open()

            cmd.Connection = conn
            stringSql = "select CMC_TYPE,DO_CODE from CHARTMOVEMENT where PT_NO=? and VSC_SLNO=? "
            AddParameter(cmd, PtNo)
            AddParameter(cmd, VscSlno)
            stringSql += " and MH_CODE=? order by CMD_EDTDATE desc "
            AddParameter(cmd, HttpContext.Current.Session("HoCode"))
            cmd.CommandText = stringSql
            Using rd As OleDbDataReader = cmd.ExecuteReader()
                od.Load(rd)
            End Using
            conn.Close()

            If od.Rows.Count > 0 Then
                ' Only the first row of the descending sort is examined, and a null DO_CODE is
                ' compared as "".
                If od.Rows(0)("CMC_TYPE") = Type And IIf(IsDBNull(od.Rows(0)("DO_CODE")), "", od.Rows(0)("DO_CODE")) = DoCode Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If

        Catch ex As Exception
            If tmpTran IsNot Nothing Then tmpTran.Rollback()
            st.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
