' Reads lines-and-tubes care records through OleDb: counts of per-device entries, header serial
' numbers, per-form header counts, pick lists of active doctors or nurses, and the latest date of
' each recorded activity. Each method opens its own connection from AppSettings, builds SQL whose
' ? markers are bound in the order the parameters are added, loads a scalar or a DataTable, and
' disposes the command and connection in Finally. The form codes PL, CVL, AL, NOT, UC, DT and ETC
' choose which device table is read: joined to the LinesandTubesCare header when counting, and on
' its own for activity dates. Errors are written through SaveTextToFile and become 0 or Nothing
' instead of being raised.
Imports System.Data.OleDb


Partial Public Class LinesAndTubesCareDAL

    ''' <summary>
    ''' Counts child rows of one device table joined to their LinesandTubesCare header for one
    ''' patient, admission and do_code. With CheckActivity "Y" the count is narrowed to the one
    ''' header LcnSlno and, depending on Activity, to certain activity codes; with any other value
    ''' every header matching the three keys is counted.
    ''' </summary>
    Public Function GetHistoryCount(ByVal FormName As String, ByVal PatNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal CheckActivity As String = "", Optional ByVal LcnSlno As String = "", Optional ByVal Activity As String = "") As Integer
        Dim AppSet As New AppSettings
        Dim Sqlstr As String = ""
        Dim cn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim numOfRows As Integer = 0

        Try
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            SqlCmd.Connection = cn

            ' The branches differ only in table and column prefix. Each appends the header join
            ' and, when checking activity, binds LcnSlno first, so that its marker comes before
            ' the three key markers appended after this chain.
            If FormName = "PL" Then
                Sqlstr = "Select count(LPN_SLNO) from LinesandTubesCarePeripheral, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCarePeripheral.LCN_SLNO "
                If CheckActivity = "Y" Then
                    ' Activity "M" matches both D and R rows, and "D" or "R" matches only that
                    ' code. Any other value adds no activity filter but still restricts the count
                    ' to LcnSlno. Example: FormName "PL", CheckActivity "Y" and Activity "M" give
                    ' "... LPC_ACTIVITY in ('D', 'R') and LinesandTubesCarePeripheral.LCN_SLNO=?
                    ' and pt_no= ? ...", bound as LcnSlno, PatNo, IPNo, DoCode.
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LPC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LPC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCarePeripheral.LCN_SLNO=? "
                    ' OleDb binds ? markers by position, not by the @ names, so this parameter
                    ' must be added before the three below to line up with its marker. If(..., "")
                    ' turns Nothing into an empty string.
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "CVL" Then
                Sqlstr = "Select count(LVN_SLNO) from LinesandTubesCareCentralVenous, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareCentralVenous.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LVC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LVC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCareCentralVenous.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "AL" Then
                Sqlstr = "Select count(LAN_SLNO) from LinesandTubesCareArterialLine, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareArterialLine.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LAC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LAC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCareArterialLine.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "NOT" Then
                Sqlstr = "Select count(LNN_SLNO) from LinesandTubesCareNasoOrogastrc, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareNasoOrogastrc.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LNC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LNC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCareNasoOrogastrc.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "UC" Then
                Sqlstr = "Select count(LUN_SLNO) from LinesandTubesCareUrinaryCath, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareUrinaryCath.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LUC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LUC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCareUrinaryCath.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "DT" Then
                Sqlstr = "Select count(LDN_SLNO) from linesandtubescaredrainstubes, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = linesandtubescaredrainstubes.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LDC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LDC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and linesandtubescaredrainstubes.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            ElseIf FormName = "ETC" Then
                Sqlstr = "Select count(LEN_SLNO) from LinesandTubesCareEndotracheal, LinesandTubesCare where "
                Sqlstr = Sqlstr & " LinesandTubesCare.LCN_SLNO = LinesandTubesCareEndotracheal.LCN_SLNO "
                If CheckActivity = "Y" Then
                    If Activity = "M" Then
                        Sqlstr = Sqlstr & " and LEC_ACTIVITY in ('D', 'R') "
                    ElseIf Activity = "D" Or Activity = "R" Then
                        Sqlstr = Sqlstr & " and LEC_ACTIVITY = '" & Activity & "' "
                    End If
                    Sqlstr = Sqlstr & " and LinesandTubesCareEndotracheal.LCN_SLNO=? "
                    SqlCmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
                End If

            End If

            ' These three markers always come last, so their parameters are added after any
            ' LcnSlno parameter from the branches above.
            Sqlstr = Sqlstr & " and pt_no= ? and ip_no =? and LinesandTubesCare.do_code= ? "
            SqlCmd.Parameters.AddWithValue("@PatNo", If(PatNo, ""))
            SqlCmd.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            SqlCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))

            SqlCmd.CommandText = Sqlstr
            ' The COUNT result comes back as an object and is converted implicitly to Integer; for
            ' example, three peripheral rows under the header give 3.
            numOfRows = SqlCmd.ExecuteScalar()

            cn.Close()
            Return numOfRows
        Catch ex As Exception
            AppSet.SaveTextToFile("GetHistoryCount :" & ex.Message, Nothing, "", "")
            ' A failure also yields 0, so a caller gets the same result for an error as for no
            ' matching rows.
            Return 0
        Finally
            SqlCmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lcn_slno values of LinesandTubesCare headers whose LTC_MAINDESC equals FormName
    ''' for the given patient, admission and do_code, sorted ascending. An empty table means no
    ''' header matches; Nothing means the query failed.
    ''' </summary>
    Public Function GetFormSerialNo(ByVal FormName As String, ByVal PatNo As String, ByVal IPNo As String, ByVal DoCode As String, Optional ByVal LcnSlno As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim Sqlstr As String = ""
        Dim cn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim sdTable As New DataTable

        Try
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            SqlCmd.Connection = cn

            Sqlstr = "Select lcn_slno from LinesandTubesCare where LTC_MAINDESC = ? "
            SqlCmd.Parameters.AddWithValue("@FormName", If(FormName, ""))
            Sqlstr = Sqlstr & " and pt_no= ? and ip_no =? and do_code= ? "
            SqlCmd.Parameters.AddWithValue("@PatNo", If(PatNo, ""))
            SqlCmd.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            SqlCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            ' In VB a Nothing string compares equal to "", so both values skip this filter. When
            ' LcnSlno is given, its marker follows the three key markers, which matches the order
            ' of the parameter adds.
            If LcnSlno <> "" Then
                Sqlstr = Sqlstr & " and LCN_SLNO = ? "
                SqlCmd.Parameters.AddWithValue("@LcnSlno", LcnSlno)
            End If
            Sqlstr = Sqlstr & " order by lcn_slno "
            SqlCmd.CommandText = Sqlstr
            Using sdReader As OleDbDataReader = SqlCmd.ExecuteReader
                sdTable.Load(sdReader)
            End Using

            cn.Close()
            Return sdTable
        Catch ex As Exception
            AppSet.SaveTextToFile("GetFormSerialNo :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row per LTC_MAINDESC with the number of headers that form has for the patient,
    ''' admission and do_code, ordered by form description. The count column has no alias, so its
    ''' name is whatever the provider assigns.
    ''' </summary>
    Public Function GetFormbyCount(ByVal PtNo As String, ByVal IPNo As String, ByVal DoCode As String) As DataTable
        Dim AppSet As New AppSettings
        Dim Sqlstr As String = ""
        Dim cn As New OleDbConnection
        Dim SqlCmd As New OleDbCommand
        Dim sdTable As New DataTable

        Try
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            SqlCmd.Connection = cn

            Sqlstr = "select LTC_MAINDESC, count(lcn_slno) from linesandtubescare where pt_no = ? and ip_no=? and do_code=? "
            SqlCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            SqlCmd.Parameters.AddWithValue("@IPNo", If(IPNo, ""))
            SqlCmd.Parameters.AddWithValue("@DoCode", If(DoCode, ""))
            Sqlstr = Sqlstr & " group by LTC_MAINDESC order by LTC_MAINDESC "

            SqlCmd.CommandText = Sqlstr
            Using sdReader As OleDbDataReader = SqlCmd.ExecuteReader
                sdTable.Load(sdReader)
            End Using

            cn.Close()
            Return sdTable
        Catch ex As Exception
            AppSet.SaveTextToFile("GetFormbyCount :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            SqlCmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the pick list of active doctors (UserMode "D") or active nurses ("N"). NVL treats a
    ''' null status as 'N', so only rows marked 'Y' are listed. SqlStr is appended as raw SQL after
    ''' the status condition, so it must begin with " and ". It must also end with a space, because
    ''' "order by" is appended with no leading space; for example " and Do_Code like 'A%' ".
    ''' </summary>
    Public Function GetDoctorsList(ByVal SqlStr As String, Optional ByVal UserMode As String = "D") As DataTable
        Dim AppSet As New AppSettings
        Dim cn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""

        Try
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            sqlcmd.Connection = cn

            If UserMode = "D" Then
                sqlstring = "SELECT Doc_Name, Do_Code from Doctor WHERE NVL(DOC_STATUS, 'N')='Y' "
                If SqlStr <> "" Then
                    sqlstring = sqlstring & SqlStr
                End If
                sqlstring = sqlstring & "order by Doc_Name "
            ElseIf UserMode = "N" Then
                ' Nurse names and serial numbers are aliased to Doc_Name and Do_Code, so both
                ' modes give the caller the same column names.
                sqlstring = "SELECT Nr_name Doc_Name, NR_SLNO Do_Code from Nurse WHERE NVL(NR_STATUS, 'N')='Y' "
                If SqlStr <> "" Then
                    sqlstring = sqlstring & SqlStr
                End If
                sqlstring = sqlstring & "order by Nr_name "
            End If

            sqlcmd.CommandText = sqlstring
            Using dr As OleDbDataReader = sqlcmd.ExecuteReader
                dt.Load(dr)
            End Using

            ' The connection is not closed explicitly here; disposing it in Finally closes it.
            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For one header LcnSlno, returns one row per activity code in the device table chosen by
    ''' FormName. Each row holds the latest activity date recorded for that code, under the alias
    ''' ActivityDate.
    ''' </summary>
    Public Function GetActivityDates(ByVal FormName As String, ByVal LcnSlno As String) As DataTable
        Dim AppSet As New AppSettings
        Dim cn As New OleDbConnection
        Dim sqlcmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlstring As String = ""

        Try
            cn.ConnectionString = AppSet.GetConnectionString()
            cn.Open()
            sqlcmd.Connection = cn

            If FormName = "PL" Then
                sqlstring = "select LPC_ACTIVITY, max(lpd_activityDate) ActivityDate from linesandtubescareperipheral where lcn_slno=? group by LPC_ACTIVITY"
            ElseIf FormName = "CVL" Then
                sqlstring = "select LVC_ACTIVITY, max(lvd_activityDate) ActivityDate from linesandtubescarecentralvenous where lcn_slno=? group by LVC_ACTIVITY"
            ElseIf FormName = "AL" Then
                sqlstring = "select LAC_ACTIVITY, max(lad_activityDate) ActivityDate from linesandtubescarearterialline where lcn_slno=? group by LAC_ACTIVITY"
            ElseIf FormName = "NOT" Then
                sqlstring = "select LNC_ACTIVITY, max(lnd_activityDate) ActivityDate from linesandtubescarenasoorogastrc where lcn_slno=? group by LNC_ACTIVITY"
            ElseIf FormName = "UC" Then
                sqlstring = "select LUC_ACTIVITY, max(lud_activityDate) ActivityDate from linesandtubescareurinarycath where lcn_slno=? group by LUC_ACTIVITY"
            ElseIf FormName = "DT" Then
                sqlstring = "select LDC_ACTIVITY, max(ldd_activityDate) ActivityDate from linesandtubescaredrainstubes where lcn_slno=? group by LDC_ACTIVITY"
            ElseIf FormName = "ETC" Then
                sqlstring = "select LEC_ACTIVITY, max(led_activityDate) ActivityDate from linesandtubescareendotracheal where lcn_slno=? group by LEC_ACTIVITY"
            End If

            sqlcmd.CommandText = sqlstring
            ' There is only one ? marker here, so adding the parameter after setting the text
            ' cannot misalign the binding.
            sqlcmd.Parameters.AddWithValue("@LcnSlno", If(LcnSlno, ""))
            Using dr As OleDbDataReader = sqlcmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            AppSet.SaveTextToFile("LinesAndTubesCareDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlcmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
