' Reads MEWS chart configuration and patient vital-sign rows through OleDb, using Oracle SQL
' functions such as DECODE, NVL and to_char, and renders them as an HTML score grid. GetVitalTypes
' returns the configured vital types and a pivoted set of entries. GetContentToDisplay walks each
' type's score bands from GetRange and places each entry's value in the band row it falls into,
' with GetMinMax letting the outermost bands catch out-of-range readings. Getmewsscorelist repeats
' that matching to total a score per entry, and GetScoreIndication maps a total to colours through
' the mewschartscore bands. Each query method opens and disposes its own connection, logs failures
' through AppSettings.SaveTextToFile, and returns Nothing, "" or a fallback instead of throwing.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web


Public Class MewsChartDAL

    ''' <summary>
    ''' Overwritten with AppSettings.GetClinicalUser whenever GetMewsInfo, GetMewsParam or
    ''' CheckMewsChartConfig runs.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Returns a DataSet whose table 0 holds the vital types and whose table 1 holds the entries.
    ''' Both tables are always added, so callers can index Tables(0) and Tables(1); on error the
    ''' result is Nothing. The entries query runs only when vital types exist and ip_no is not
    ''' empty, and allvitalreq takes the flag that GetMewsParam reads.
    ''' </summary>
    Public Function GetVitalTypes(Optional ByVal ip_no As String = "", Optional ByVal fromdate As Date = Nothing, Optional ByVal todate As Date = Nothing, Optional ByVal allvitalreq As String = "N") As DataSet
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL1 As String = ""
        Dim dtVitals As New DataTable
        Dim dtentries As New DataTable
        Dim dsvitalsandentries As New DataSet
        Dim sSQL As String
        Dim wherecls As String = ""
        Dim dictcls As String = ""
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection


            ' One row per vital type in MWN_ORDER. The column name is trimmed and uppercased
            ' because it becomes both a select expression and the alias that GetContentToDisplay
            ' later looks up in the entries table.
            sSQL1 = "select distinct MWC_VITALTYPE,MWC_VITALTYPEDISPDESC,MWN_ORDER ,"
            sSQL1 = sSQL1 & " TRIM(upper(MWC_VITALTYPEDBCOLNAME)) MWC_VITALTYPEDBCOLNAME "
            sSQL1 = sSQL1 & " from MEWSChart where MWC_VITALTYPEDBCOLNAME is not null "
            sSQL1 = sSQL1 & " and MWC_VITALTYPE is not null "
            sSQL1 = sSQL1 & " and MWN_ORDER is not null "
            sSQL1 = sSQL1 & " and MWC_VITALTYPEDISPDESC is not null"
            sSQL1 = sSQL1 & " order by MWN_ORDER "
            oCmd.CommandText = sSQL1
            Using oDR = oCmd.ExecuteReader
                dtVitals.Load(oDR)
            End Using
            dsvitalsandentries.Tables.Add(dtVitals)

            If dtVitals.Rows.Count > 0 Then
                If ip_no <> "" AndAlso Not IsNothing(fromdate) AndAlso Not IsNothing(todate) Then
                    wherecls = " WHERE("
                    dictcls = " WHERE("
                    ' The inner select T turns each configured column into a text value, or 'NIL'
                    ' when it is null or zero, and the outer select numbers the rows by date.
                    sSQL = "select ROW_NUMBER() OVER(ORDER BY VTD_DATE ASC) AS rownumber,T.* from (SELECT  VTD_DATE,"
                    sSQL = sSQL & "to_char(VTD_DATE, 'DD/MM/YY') ent_dateval,to_char(VTD_DATE, 'HH24:MI') ent_timeval, "
                    Dim varcolname
                    For Each row As DataRow In dtVitals.Rows
                        varcolname = row.Item("MWC_VITALTYPEDBCOLNAME")
                        ' A Celsius value is kept and a Fahrenheit value is converted and
                        ' truncated to two decimals, e.g. 100 F gives (100-32)*5/9 = 37.777…,
                        ' which becomes 37.77. Any other unit passes the raw value. A zero or null
                        ' reading becomes 'NIL', so a genuine 0 is treated as not recorded.
                        If varcolname = "VTN_TEMPRATURE" Then
                            sSQL = sSQL & " UPPER(DECODE(VTC_TEMPUNIT,'C',DECODE(NVL( VTN_TEMPRATURE,0),0,'NIL', VTN_TEMPRATURE),"
                            sSQL = sSQL & " 'F',DECODE(NVL( VTN_TEMPRATURE,0),0,'NIL', TRUNC(( VTN_TEMPRATURE-32)*(5/9),2)),"
                            sSQL = sSQL & " DECODE(NVL(VTN_TEMPRATURE,0),0,'NIL', VTN_TEMPRATURE) )) VTN_TEMPRATURE,"
                        ElseIf varcolname = "CLC_DESC" Then
                            ' Emits CL_CODE and the matching ConciousLevelMast description,
                            ' falling back to 'NIL' when no master row matches, so non-numeric
                            ' entries can be compared with the band text in MWC_RANGE.
                            sSQL = sSQL & " DECODE(nvl(CL_CODE,0),0,'NIL',CL_CODE) CL_CODE,UPPER(Trim((NVL(  (SELECT CLC_DESC  FROM ConciousLevelMast "
                            sSQL = sSQL & " WHERE ConciousLevelMast.CL_CODE=NVL(PATVITALSIGNS.CL_CODE,0) ),'NIL' )))) CLC_DESC ,"
                        Else
                            ' The column name from MEWSChart is spliced in as both the expression
                            ' and its alias. Each piece ends with a comma, which the VT_SLNO
                            ' column appended after the loop absorbs.
                            sSQL = sSQL & "UPPER(DECODE(NVL(" & varcolname & ",0),0,'NIL', " & varcolname & ")) " & varcolname & ","
                        End If
                        ' dictcls ANDs the columns, so a row needs every vital recorded; wherecls
                        ' ORs them, so a row needs at least one.
                        dictcls = dictcls & " " & varcolname & "<>upper('NIL') AND"
                        wherecls = wherecls & " " & varcolname & "<>upper('NIL') OR"

                    Next

                    ' Strips the trailing "OR" (2 characters), and the line after next strips the
                    ' trailing "AND" (3 characters). With columns A and B this gives " WHERE(
                    ' A<>upper('NIL') OR B<>upper('NIL'))".
                    wherecls = Left(wherecls, Len(wherecls) - 2)
                    wherecls = wherecls & ")"
                    dictcls = Left(dictcls, Len(dictcls) - 3)
                    dictcls = dictcls & ")"
                    sSQL = sSQL & " VT_SLNO "
                    sSQL = sSQL & " FROM  PATVITALSIGNS "
                    ' OleDb binds ? parameters by position, so ip_no is added after the text is
                    ' complete. The dates are formatted with the invariant culture to match the
                    ' to_date mask, and BETWEEN includes both ends.
                    sSQL = sSQL & " WHERE  ip_no= ? AND  VTD_DATE between "
                    sSQL = sSQL & "  to_date('" & fromdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss') and "
                    sSQL = sSQL & "  to_date('" & todate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss')) T "

                    ' "N" keeps entries with any vital recorded; any other value keeps only
                    ' entries with all vitals recorded.
                    If allvitalreq = "N" Then
                        sSQL = sSQL & " " & wherecls
                    Else
                        sSQL = sSQL & " " & dictcls
                    End If

                    sSQL = sSQL & "  order by  VTD_DATE asc"
                    oCmd.CommandText = sSQL
                    oCmd.Parameters.AddWithValue("ip_no", ip_no)
                    Using oDR = oCmd.ExecuteReader
                        dtentries.Load(oDR)
                    End Using

                End If
            End If

            dsvitalsandentries.Tables.Add(dtentries)
            oConnection.Close()

            Return dsvitalsandentries
        Catch ex As Exception
            ' Callers get Nothing here and must check it before reading Tables.
            oAppSettings.SaveTextToFile("MewsChartDAL GetVitalTypes :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one vital type's bands in MWN_SUBORDER order. The computed cssclass joins 'mews'
    ''' with the score, so a score of 2 gives "mews2". A Nothing VitalType is bound as an empty
    ''' string.
    ''' </summary>
    Public Function GetRange(ByVal VitalType As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim dtRange As New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSQL = "select  MWC_VITALTYPE,MWC_VITALTYPEDISPDESC,MWC_RANGE,MWN_MEWSSCORE,MWN_MINRANGE,MWN_MAXRANGE, "
            sSQL = sSQL & "  MWC_VITALTYPEBGCOLOR,TRIM(upper(MWC_VITALTYPEDBCOLNAME)) MWC_VITALTYPEDBCOLNAME ,MWC_VITALTYPEFORECOLOR, 'mews'||MWN_MEWSSCORE cssclass"
            sSQL = sSQL & " from MEWSChart where MWC_VITALTYPE= ? order by MWN_SUBORDER asc"
            oCmd.CommandText = sSQL
            oCmd.Parameters.AddWithValue("MWC_VITALTYPE", If(VitalType, ""))
            Using oDR = oCmd.ExecuteReader
                dtRange.Load(oDR)
            End Using
            oConnection.Close()
            Return dtRange
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetRange :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns one row holding the lowest MWN_MINRANGE and the highest MWN_MAXRANGE across the
    ''' type's bands. Aggregates still yield one row, with nulls, when the type has no bands. The
    ''' outermost bands use these bounds to take readings beyond every band.
    ''' </summary>
    Public Function GetMinMax(ByVal VitalType As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim dtMinMax As New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSQL = "select  min(MWN_MINRANGE) range_min ,max(MWN_MAXRANGE) range_max"
            sSQL = sSQL & " from MEWSChart where MWC_VITALTYPE= ?"
            oCmd.CommandText = sSQL
            oCmd.Parameters.AddWithValue("MWC_VITALTYPE", If(VitalType, ""))
            Using oDR = oCmd.ExecuteReader
                dtMinMax.Load(oDR)
            End Using
            oConnection.Close()
            Return dtMinMax
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetMinmax :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Declared without an As clause, so the result is an Object holding either the MEWSCHARTSCORE
    ''' rows in MSN_ORDER order or Nothing after a logged failure.
    ''' </summary>
    Public Function GetMewsInfo()
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim dtMewsComments As New DataTable
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            sClinicalUser = oAppSettings.GetClinicalUser

            sSQL = sSQL & "select * from MEWSCHARTSCORE order by MSN_ORDER"
            oCmd.CommandText = sSQL
            Using oDR = oCmd.ExecuteReader
                dtMewsComments.Load(oDR)
            End Using

            Return dtMewsComments
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetMewsInfo :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Expects tables 0 and 1 from GetVitalTypes and returns table rows as an HTML string. The
    ''' result is "" when either table is empty or when any step fails. The footer totals come from
    ''' Getmewsscorelist.
    ''' </summary>
    Public Function GetContentToDisplay(ByVal _dtvitals As DataTable, ByVal _dtentries As DataTable, ByVal ShowInfo As Boolean) As String
        Dim oAppSettings As New AppSettings
        Dim html As String = ""
        Dim html_vitalrecords As String = ""
        Dim htmlheader_date As String = ""
        Dim htmlheader_time As String = ""
        Dim html_footer_label As String = ""
        Dim dtmewsrange As New DataTable
        Dim dtminmax As New DataTable
        Dim iarrmews() As Integer

        Try
            ' ReDim sets the upper bound, so this makes Count+1 slots. Slots 0 to Count-1 receive
            ' one total per entry column.
            ReDim iarrmews(_dtentries.Rows.Count)
            If _dtentries.Rows.Count > 0 And _dtvitals.Rows.Count > 0 Then
                ' The 8-column title cell lines up with the body's 5-column vital name, 2-column
                ' range and 1-column score. ShowInfo adds the fixhead classes used for sticky
                ' headers.
                htmlheader_date = "<tr><th colspan='8' class='datetitle" & IIf(ShowInfo = True, " fixheaddate", "") & "'>Date</th>"
                htmlheader_time = "<tr><th colspan='8' class='timetitle" & IIf(ShowInfo = True, " fixheadtime", "") & "'>Time</th>"
                For cnt As Integer = 0 To _dtentries.Rows.Count - 1
                    htmlheader_date = htmlheader_date & "<th class='mewsdate" & IIf(ShowInfo = True, " fixheaddate", "") & "'><div>" & _dtentries(cnt).Item("ent_dateval") & "</div></th>"
                    htmlheader_time = htmlheader_time & "<th class='mewstime" & IIf(ShowInfo = True, " fixheadtime", "") & "'><div>" & _dtentries(cnt).Item("ent_timeval") & "</div></th>"
                Next
                htmlheader_date = htmlheader_date & "</tr>"
                htmlheader_time = htmlheader_time & "</tr>"
                html_vitalrecords = html_vitalrecords & htmlheader_date & htmlheader_time
                Dim strfcolor As String
                For Each row As DataRow In _dtvitals.Rows
                    html = ""
                    ' Every vital type costs two queries here, and Getmewsscorelist runs the same
                    ' two again.
                    dtmewsrange = GetRange(row.Item("MWC_VITALTYPE"))
                    dtminmax = GetMinMax(row.Item("MWC_VITALTYPE"))
                    For cpt As Integer = 0 To dtmewsrange.Rows.Count - 1
                        strfcolor = ""
                        ' The inline colours are applied only when both the background and
                        ' foreground colours are set on the band.
                        If Not IsDBNull(dtmewsrange(cpt).Item("MWC_VITALTYPEBGCOLOR")) And Not IsDBNull(dtmewsrange(cpt).Item("MWC_VITALTYPEFORECOLOR")) Then
                            strfcolor = "background-color:" & dtmewsrange(cpt).Item("MWC_VITALTYPEBGCOLOR") & ";color:" & dtmewsrange(cpt).Item("MWC_VITALTYPEFORECOLOR") & ";"
                        End If
                        ' The first band row carries the vital name with a rowspan equal to the
                        ' band count, so later band rows of the same type start without that cell.
                        If cpt = 0 Then
                            html = html & "<tr><th colspan='5' rowspan='" & (dtmewsrange.Rows.Count) & "' class='mewstitles" & IIf(ShowInfo = True, " fixedcols", "") & "'> <span>" & row.Item("MWC_VITALTYPEDISPDESC") & "</span></th>"
                        Else
                            html = html & "<tr> "
                        End If


                        html = html & "<th colspan='2' class=' mewsth mewsrangecols " & dtmewsrange(cpt).Item("cssclass") & "" & IIf(ShowInfo = True, " fixedcols", "") & "' style='" & strfcolor & "'>" & dtmewsrange(cpt).Item("MWC_RANGE") & "</th>"
                        For cpt1 As Integer = 0 To _dtentries.Rows.Count - 1
                            If cpt1 = 0 Then
                                ' Emitted only on the first pass so the band's score cell sits
                                ' once per row, before the entry columns.
                                html = html & "<th class='mewsth mewsscore mewscols " & dtmewsrange(cpt).Item("cssclass") & "" & IIf(ShowInfo = True, " fixedcols", "") & "' style='" & strfcolor & "'><span>" & dtmewsrange(cpt).Item("MWN_MEWSSCORE") & "</span></th>"
                            End If
                            Dim strname
                            strname = row.Item("MWC_VITALTYPEDBCOLNAME").Trim

                            ' Every band row gets a cell for every entry so the columns stay
                            ' aligned, but the value appears only in the band it matches. For
                            ' bands 0–8, 9–11 and 12–20 (overall range 0 to 20), a reading of 10
                            ' shows in the second row and 25 shows in the last row, because that
                            ' band's max equals range_max.
                            If Not IsDBNull(_dtentries(cpt1).Item("" & strname & "")) Then
                                If Not _dtentries(cpt1).Item("" & strname & "") = "NIL" Then
                                    ' Values without letters are compared with the band bounds
                                    ' numerically through late-bound conversion; text values fall
                                    ' through to the MWC_RANGE match below.
                                    If CheckNumeric(_dtentries(cpt1).Item("" & strname & "")) Then
                                        If _dtentries(cpt1).Item("" & strname & "") >= dtmewsrange(cpt).Item("MWN_MINRANGE") And _dtentries(cpt1).Item("" & strname & "") <= dtmewsrange(cpt).Item("MWN_MAXRANGE") Then
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'>" & _dtentries(cpt1).Item("" & strname & "") & "</td>"
                                        ElseIf dtmewsrange(cpt).Item("MWN_MINRANGE") = dtminmax.Rows(0).Item("range_min") And _dtentries(cpt1).Item("" & strname & "") < dtminmax.Rows(0).Item("range_min") Then
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'>" & _dtentries(cpt1).Item("" & strname & "") & "</td>"
                                        ElseIf dtmewsrange(cpt).Item("MWN_MAXRANGE") = dtminmax.Rows(0).Item("range_max") And _dtentries(cpt1).Item("" & strname & "") > dtminmax.Rows(0).Item("range_max") Then
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'>" & _dtentries(cpt1).Item("" & strname & "") & "</td>"
                                        Else
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'></td>"
                                        End If
                                    Else
                                        ' Text readings match the band whose MWC_RANGE equals them
                                        ' ignoring case, and they are shown in proper case, e.g.
                                        ' "ALERT" against "Alert" displays "Alert".
                                        If _dtentries(cpt1).Item("" & strname & "").ToString.ToUpper = dtmewsrange(cpt).Item("MWC_RANGE").ToString.ToUpper Then
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'>" & StrConv(_dtentries(cpt1).Item("" & strname & "").ToString, VbStrConv.ProperCase) & "</td>"
                                        Else
                                            html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'></td>"
                                        End If
                                    End If
                                Else
                                    html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'></td>"
                                End If
                            Else
                                html = html & "<td class='mewscols " & dtmewsrange(cpt).Item("cssclass") & "' style='" & strfcolor & "'></td>"
                            End If

                        Next
                        html = html & "</tr> "
                    Next
                    Dim collspan As Integer
                    ' With 5 entries this gives 22 columns, enough to span the whole separator
                    ' row.
                    collspan = 16 + _dtentries.Rows.Count + 1
                    html = html & "<tr class='vitalseparation'><td colspan='" & collspan & "'></td></tr>"
                    html_vitalrecords = html_vitalrecords & html
                Next
                ' Fills iarrmews ByRef with one total per entry, in the same order as the header
                ' columns.
                Getmewsscorelist(_dtvitals, _dtentries, iarrmews)
                html_footer_label = "<tr class='mews_footer'><th class='foottitle" & IIf(ShowInfo = True, " fixedfooter", "") & "' colspan='8' " & " style='background-color: rgb(238,236,225);'><span><b>Total MEWS Score</b>"
                If ShowInfo Then
                    html_footer_label = html_footer_label + "<img src='../img/MoreInfo.png' class='btnmewsinfo' title='View MEWS info' style='width:18px;height:13px;'>"
                End If
                html_footer_label = html_footer_label + "</span></th>"
                ' Writes one footer cell per entry, reading the totals by the same index as the
                ' date and time headers.
                For iCnt As Integer = 0 To _dtentries.Rows.Count - 1
                    html_footer_label = html_footer_label + "<td class='mewscols'><b>" & iarrmews(iCnt) & "</b></td>"
                Next
                html_vitalrecords = html_vitalrecords + html_footer_label
            Else
                html_vitalrecords = ""
            End If
            Return html_vitalrecords
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetContentTodisplay:" & ex.Message, Nothing, "", "")
            Return ""
        End Try
    End Function

    ''' <summary>
    ''' Applies the band matching from GetContentToDisplay but adds the matched band's MWN_MEWSSCORE
    ''' into arrmews(cpt1) instead of writing HTML. The array must hold at least one slot per entry
    ''' and is added to rather than reset. For example, an entry scoring 3 on respiration and 1 on
    ''' temperature ends with a total of 4.
    ''' </summary>
    Public Sub Getmewsscorelist(ByVal _dtvitals As DataTable, ByVal _dtentries As DataTable, ByRef arrmews() As Integer)
        Dim dtmewsrange As DataTable
        Dim dtminmax As DataTable
        Dim cpt As Integer
        For Each row As DataRow In _dtvitals.Rows

            dtmewsrange = GetRange(row.Item("MWC_VITALTYPE"))
            dtminmax = GetMinMax(row.Item("MWC_VITALTYPE"))

            For cpt = 0 To dtmewsrange.Rows.Count - 1
                Dim cpt1 As Integer
                For cpt1 = 0 To _dtentries.Rows.Count - 1
                    Dim strname


                    strname = row.Item("MWC_VITALTYPEDBCOLNAME").Trim

                    ' 'NIL' readings contribute nothing, and the other non-matching branches add
                    ' zero explicitly.
                    If Not _dtentries(cpt1).Item("" & strname & "") = "NIL" Then
                        If CheckNumeric(_dtentries(cpt1).Item("" & strname & "")) Then
                            If _dtentries(cpt1).Item("" & strname & "") >= dtmewsrange(cpt).Item("MWN_MINRANGE") And _dtentries(cpt1).Item("" & strname & "") <= dtmewsrange(cpt).Item("MWN_MAXRANGE") Then
                                arrmews(cpt1) = arrmews(cpt1) + dtmewsrange(cpt).Item("MWN_MEWSSCORE")
                            ElseIf dtmewsrange(cpt).Item("MWN_MINRANGE") = dtminmax.Rows(0).Item("range_min") And _dtentries(cpt1).Item("" & strname & "") < dtminmax.Rows(0).Item("range_min") Then
                                arrmews(cpt1) = arrmews(cpt1) + dtmewsrange(cpt).Item("MWN_MEWSSCORE")
                            ElseIf dtmewsrange(cpt).Item("MWN_MAXRANGE") = dtminmax.Rows(0).Item("range_max") And _dtentries(cpt1).Item("" & strname & "") > dtminmax.Rows(0).Item("range_max") Then
                                arrmews(cpt1) = arrmews(cpt1) + dtmewsrange(cpt).Item("MWN_MEWSSCORE")
                            Else
                                arrmews(cpt1) = arrmews(cpt1) + 0
                            End If

                        Else
                            ' Text readings add a score only when they equal the band's MWC_RANGE,
                            ' ignoring case.
                            If _dtentries(cpt1).Item("" & strname & "").ToString.ToUpper = dtmewsrange(cpt).Item("MWC_RANGE").ToString.ToUpper Then
                                arrmews(cpt1) = arrmews(cpt1) + dtmewsrange(cpt).Item("MWN_MEWSSCORE")
                            Else
                                arrmews(cpt1) = arrmews(cpt1) + 0
                            End If
                        End If
                    Else
                        arrmews(cpt1) = arrmews(cpt1) + 0

                    End If

                Next

            Next

        Next

    End Sub
    ''' <summary>
    ''' Returns table 0 with the total-score bands and their colours in MSN_ORDER order, and table 1
    ''' with one row holding the overall min and max. GetScoreIndication depends on this table
    ''' order.
    ''' </summary>
    Public Function GetEWS_ScoreSumRange() As DataSet
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim dtMinMax As New DataTable
        Dim dtcolumns As New DataTable
        Dim dstotal As New DataSet
        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSQL = "select MSC_MAXRANGE,MSC_MINRANGE, MSC_SCOREBGCOLOR,MSC_SCOREFORECOLOR,"
            sSQL = sSQL & " MSC_SCOREBGCOLORVITAL,MSC_SCOREFORECOLORVITAL from mewschartscore order by MSN_ORDER"

            oCmd.CommandText = sSQL
            Using oDR = oCmd.ExecuteReader
                dtcolumns.Load(oDR)
            End Using
            dstotal.Tables.Add(dtcolumns)


            sSQL = "select  min(MSC_MINRANGE) range_min ,max(MSC_MAXRANGE) range_max from mewschartscore "
            oCmd.CommandText = sSQL
            Using oDR = oCmd.ExecuteReader
                dtMinMax.Load(oDR)
            End Using
            dstotal.Tables.Add(dtMinMax)


            oConnection.Close()
            Return dstotal
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetEWS_ScoreSumRange :" & ex.Message, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns a one-row table of bgcolor and forecolor for a total score, taken from the *VITAL
    ''' colour columns. Every band is checked, so a later matching band overrides an earlier one,
    ''' and no match leaves both strings empty. For bands 0–4, 5–6 and 7–20, a total of 25 takes the
    ''' last band's colours because 25 exceeds range_max 20.
    ''' </summary>
    Public Function GetScoreIndication(ByVal vtnews As Double) As DataTable
        Dim oAppSettings As New AppSettings
        Dim dtEWS_ScoreSumRange As New DataTable
        Dim dtReturn As New DataTable
        Dim dtMinMax As New DataTable
        Dim dr As DataRow
        Dim ds_ScoreSum As DataSet
        Dim bgcolor As String = ""
        Dim forecolor As String = ""
        ds_ScoreSum = New DataSet

        Try
            dtReturn.Columns.Add("bgcolor")
            dtReturn.Columns.Add("forecolor")
            dr = dtReturn.NewRow


            ' If this returns Nothing, reading Tables throws, and the Catch returns the table with
            ' its columns but no row.
            ds_ScoreSum = GetEWS_ScoreSumRange()
            dtEWS_ScoreSumRange = ds_ScoreSum.Tables(0)
            dtMinMax = ds_ScoreSum.Tables(1)

            For cpt As Integer = 0 To dtEWS_ScoreSumRange.Rows.Count - 1

                If vtnews >= dtEWS_ScoreSumRange(cpt).Item("MSC_MINRANGE") And vtnews <= dtEWS_ScoreSumRange(cpt).Item("MSC_MAXRANGE") Then
                    ' A null colour becomes "", so callers always receive a string.
                    bgcolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL"))
                    forecolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL"))
                ElseIf dtEWS_ScoreSumRange(cpt).Item("MSC_MINRANGE") = dtMinMax.Rows(0).Item("range_min") And vtnews < dtMinMax.Rows(0).Item("range_min") Then
                    bgcolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL"))
                    forecolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL"))
                ElseIf dtEWS_ScoreSumRange(cpt).Item("MSC_MAXRANGE") = dtMinMax.Rows(0).Item("range_max") And vtnews > dtMinMax.Rows(0).Item("range_max") Then
                    bgcolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREBGCOLORVITAL"))
                    forecolor = IIf(IsDBNull(dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL")), "", dtEWS_ScoreSumRange(cpt).Item("MSC_SCOREFORECOLORVITAL"))
                End If
            Next
            dr.Item("bgcolor") = bgcolor
            dr.Item("forecolor") = forecolor
            dtReturn.Rows.Add(dr)
            dtReturn.AcceptChanges()
            Return dtReturn
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetScoreIndication :" & ex.Message, Nothing, "", "")
            Return dtReturn
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Reads the hospital flag, with NVL defaulting it to 'N'. The value feeds the allvitalreq
    ''' argument of GetVitalTypes, and "N" is also returned after a failure.
    ''' </summary>
    Public Function GetMewsParam() As String
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim Allvitalreq As String = "N"

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            sClinicalUser = oAppSettings.GetClinicalUser

            sSQL = sSQL & "select nvl(HOC_MEWSSCORECALCREQDALLVALUE,'N') Allvitalreq from hospital"
            oCmd.CommandText = sSQL
            Allvitalreq = oCmd.ExecuteScalar()
            Return Allvitalreq
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL GetMewsParam :" & ex.Message, Nothing, "", "")
            Return "N"
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Treats a string as numeric when it has no cased letters: "37.5" and "-" give True, while
    ''' "Alert" gives False. A Nothing string throws inside the Try, and the Catch logs it and
    ''' returns False.
    ''' </summary>
    Public Function CheckNumeric(ByVal str As String) As Boolean
        Dim oAppSettings As New AppSettings
        Dim isnumericval As Boolean
        Try
            If str.ToUpper = str.ToLower Then

                isnumericval = True
            Else
                isnumericval = False
            End If
            Return isnumericval

        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL CheckNumeric :" & ex.Message, Nothing, "", "")
            Return False
        Finally
        End Try
    End Function

    ''' <summary>
    ''' Returns "Nodata" when mewschart is empty, "Nulldata" when any row lacks a required column,
    ''' "True" when every row is complete, and "" on error.
    ''' </summary>
    Public Function CheckMewsChartConfig() As String
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim Isconfigured As String
        Dim checkexist As Integer
        Dim checknulls As Integer

        Isconfigured = "Nodata"
        checkexist = 0
        checknulls = 0

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            sClinicalUser = oAppSettings.GetClinicalUser

            sSQL = " select count(*) from mewschart"
            oCmd.CommandText = sSQL
            checkexist = oCmd.ExecuteScalar()
            If checkexist = 0 Then
                Isconfigured = "Nodata"
            Else
                ' Counts rows missing any column that the vital queries and HTML rendering read,
                ' including both colour columns.
                sSQL = "select count(*) from mewschart where "
                sSQL = sSQL & " MWC_VITALTYPE is null or "
                sSQL = sSQL & " MWC_VITALTYPEDISPDESC is null or "
                sSQL = sSQL & " MWN_MINRANGE is null or "
                sSQL = sSQL & " MWN_MAXRANGE is null or "
                sSQL = sSQL & " MWC_RANGE is null or "
                sSQL = sSQL & " MWN_MEWSSCORE is null or "
                sSQL = sSQL & " MWN_ORDER is null or "
                sSQL = sSQL & " MWN_SUBORDER is null or "
                sSQL = sSQL & " MWC_VITALTYPEBGCOLOR is null or "
                sSQL = sSQL & " MWC_VITALTYPEFORECOLOR is null "
                oCmd.CommandText = sSQL
                checknulls = oCmd.ExecuteScalar()
                If checknulls > 0 Then
                    Isconfigured = "Nulldata"
                Else
                    Isconfigured = "True"
                End If

            End If
            Return Isconfigured
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL CheckMewsConfig :" & ex.Message, Nothing, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Reports on mewschartscore with the same "Nodata"/"Nulldata"/"True"/"" results. Only the
    ''' exact string "True" in maindisplay also requires the main-display colour columns.
    ''' </summary>
    Public Function CheckMewsScoreConfig(Optional ByVal maindisplay As String = "") As String
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDb.OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        Dim Isconfigured As String
        Dim checkexist As Integer
        Dim checknulls As Integer

        Isconfigured = "Nodata"
        checkexist = 0
        checknulls = 0

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            sSQL = sSQL & "select count(*) from mewschartscore"
            oCmd.CommandText = sSQL
            checkexist = oCmd.ExecuteScalar()

            If checkexist = 0 Then
                Isconfigured = "Nodata"
            Else
                sSQL = "select count(*) from mewschartscore where"
                sSQL = sSQL & " MSC_MINRANGE is null or MSC_MAXRANGE is null "
                If maindisplay = "True" Then
                    sSQL = sSQL & " or MSC_SCOREBGCOLOR is null  "
                    sSQL = sSQL + " or MSC_SCOREFORECOLOR is null "
                End If
                oCmd.CommandText = sSQL
                checknulls = oCmd.ExecuteScalar()

                If checknulls > 0 Then
                    Isconfigured = "Nulldata"
                Else
                    Isconfigured = "True"
                End If
            End If
            Return Isconfigured
        Catch ex As Exception
            oAppSettings.SaveTextToFile("MewsChartDAL CheckMewsScoreConfig :" & ex.Message, Nothing, "", "")
            Return ""
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

End Class
