' Reads laser treatment records, medicines marked as taken, and consultation keys from Oracle for
' one patient, doctor and code. Every method opens its own connection from AppSettings and stores
' the clinical-user value in the shared sClinicalUser field. That value is pasted in front of each
' table name, while the patient, doctor and code go in as named parameters. The date-range methods
' build whole-day bounds from fdate and tdate. GetTreatmentDetails either uses a given
' consultation key or first looks up the highest one for the visit. On any exception a method logs
' it and returns Nothing, and the Finally block always disposes the connection and command.
Imports System.Exception
Imports FentaVo.Mediware.CAS.Core
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Linq
Imports System.Data
Imports System.Web

Partial Public Class DoctorDAL

    ''' <summary>
    ''' Returns the treatment rows under one OPN_KEY, each joined to its treatment-area and
    ''' side-effect descriptions and ordered by LHRT_SLNO. With opnkey given, the key is queried
    ''' directly. With opnkey empty, it first finds the highest OPN_KEY in laserhremv for the
    ''' patient, doctor, visit and code, then reuses the same command for the treatment query. A
    ''' Nothing opnkey fails at the Length check, and the Catch then returns Nothing.
    ''' </summary>
    Public Function GetTreatmentDetails(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "", Optional ByVal opnkey As String = "") As DataTable

        Dim objAppSettings As New AppSettings()
        Dim con As New System.Data.OracleClient.OracleConnection()
        Dim cmd As New OracleCommand
        Dim query As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        Try
            ' Each call opens and later disposes its own connection, so no connection outlives the
            ' method.
            con.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            con.Open()
            cmd.Connection = con
            ' The field is overwritten on every call, and its value is concatenated directly
            ' before each table name with nothing in between.
            sClinicalUser = objAppSettings.GetClinicalUser()
            If opnkey.Length = 0 Then

                ' MAX without GROUP BY always yields exactly one row, holding NULL when no
                ' laserhremv row matches all four filters. Oracle upper-cases the unquoted alias,
                ' so the column is read back as OPN_KEY.
                query = "select max(OPN_key) as Opn_key from " & sClinicalUser & "laserhremv where  pt_no=:ptno and DO_CODE=:docode  AND VSC_SLNO =:visitno  and LAC_MHCODE=:hocode "
                cmd.CommandText = query
                ' If(x, "") binds Nothing arguments as empty strings. Every parameter is still
                ' compared by equality, so an omitted argument narrows the search instead of
                ' acting as a wildcard.
                cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
                cmd.Parameters.AddWithValue("docode", If(docode, ""))
                cmd.Parameters.AddWithValue("visitno", If(visitno, ""))
                cmd.Parameters.AddWithValue("hocode", If(hocode, ""))
                Using dr As OracleDataReader = cmd.ExecuteReader
                    dt1.Load(dr)
                End Using
                ' Given the single-row result of MAX, this test always passes.
                If dt1.Rows.Count > 0 Then
                    ' Same query text as the direct-key branch below, so any change to columns or
                    ' aliases must be made in both places. The joins on LT_CODE and LS_CODE drop
                    ' any treatment row whose codes have no match in LASERTREATMENT or
                    ' LASERSIDEEFFECT. initcap turns a value such as "UPPER LIP" into "Upper Lip".
                    query = "Select LHRT_SLNO Slno,to_char(TREATMENT_DATE,'dd/mm/yyyy') TrDate,FLUENCE Fluence,PULSEWIDTH PulseWidth," _
                              & "" & sClinicalUser & "laserhremv_Treatment.LT_CODE TreatmentCode," & sClinicalUser & "laserhremv_Treatment.LS_CODE SideEffectCode,nvl(initcap(REMARKS),'') Remark,initcap(LS_DESC) SideEffect,initcap(LT_DESC) Treatmentarea  " _
                              & "from " & sClinicalUser & "laserhremv_Treatment," & sClinicalUser & "LASERTREATMENT," & sClinicalUser & "LASERSIDEEFFECT " _
                              & " where OPN_KEY=:opnkey AND " & sClinicalUser & "laserhremv_Treatment.LT_CODE=" & sClinicalUser & "LASERTREATMENT.LT_CODE " _
                              & "AND " & sClinicalUser & "laserhremv_Treatment.LS_CODE=" & sClinicalUser & "LASERSIDEEFFECT.LS_CODE  order by LHRT_SLNO "
                    If Not IsDBNull(dt1.Rows(0)("OPN_KEY")) Then
                        ' Clearing removes the four bindings of the lookup, so only :opnkey is
                        ' bound when the command is reused.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("opnkey", dt1.Rows(0)("OPN_KEY").ToString)
                    Else
                        ' With no key, :opnkey is bound as NULL, so the query returns no rows.
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("opnkey", DBNull.Value)
                    End If
                End If
            Else
                ' On this path the command has no earlier parameters, so :opnkey is simply added.
                query = "Select LHRT_SLNO Slno,to_char(TREATMENT_DATE,'dd/mm/yyyy') TrDate,FLUENCE Fluence,PULSEWIDTH PulseWidth," _
                        & "" & sClinicalUser & "laserhremv_Treatment.LT_CODE TreatmentCode," & sClinicalUser & "laserhremv_Treatment.LS_CODE SideEffectCode,nvl(initcap(REMARKS),'') Remark,initcap(LS_DESC) SideEffect,initcap(LT_DESC) Treatmentarea  " _
                        & "from " & sClinicalUser & "laserhremv_Treatment," & sClinicalUser & "LASERTREATMENT," & sClinicalUser & "LASERSIDEEFFECT " _
                        & " where OPN_KEY=:opnkey AND " & sClinicalUser & "laserhremv_Treatment.LT_CODE=" & sClinicalUser & "LASERTREATMENT.LT_CODE " _
                        & "AND " & sClinicalUser & "laserhremv_Treatment.LS_CODE=" & sClinicalUser & "LASERSIDEEFFECT.LS_CODE  order by LHRT_SLNO "
                cmd.Parameters.AddWithValue("opnkey", opnkey)
            End If

            ' CommandText is set here for both paths, after the branch has bound :opnkey.
            cmd.CommandText = query
            ' Load takes column names from the aliases, so callers read Slno, TrDate, Fluence and
            ' so on. TrDate arrives as dd/mm/yyyy text, not as a date.
            Using dr As OracleDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            ' The failure is written through SaveTextToFile with the class, method, message and
            ' the current request's raw URL, and is not rethrown.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell Nothing (an error) apart from an empty table (no matching rows).
            Return Nothing
        Finally
            ' Runs on success and failure alike; the reader was already closed by its Using block.
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every laserhremv row for a patient, doctor and code whose LHRT_DATE falls on a day
    ''' from fdate to tdate, newest first.
    ''' </summary>
    Public Function getprevLaserDetails(ByVal fdate As Date, ByVal tdate As Date,
                                          Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable

        Dim objAppSettings As New AppSettings()
        Dim con As New System.Data.OracleClient.OracleConnection()
        Dim cmd As New OracleCommand
        Dim query As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser()
            query = "Select *  from " & sClinicalUser & "laserhremv where "
            ' InvariantCulture is used because "/" in a .NET format string means the culture's
            ' date separator; the invariant culture gives "/", matching the Oracle mask. Only the
            ' day part of fdate is used, and the bound starts at midnight.
            query = query & " LHRT_DATE >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            ' The bound ends at 23:59:59 of tdate's day, so a tdate carrying 10:30 still admits a
            ' row at 18:00 that day. If tdate's day is before fdate's, no row can match.
            query = query & "  AND LHRT_DATE<= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' Only the patient, doctor and code are bound parameters; the dates are written into
            ' the SQL text.
            query = query & "  AND PT_NO=:ptno "
            query = query & "  AND DO_CODE=:docode "
            query = query & "  AND LAC_MHCODE=:hocode "
            query = query & " ORDER BY  LHRT_DATE DESC"
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            cmd.Parameters.AddWithValue("docode", If(docode, ""))
            cmd.Parameters.AddWithValue("hocode", If(hocode, ""))
            Using dr As OracleDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns medicine rows whose EDIT_DATE lies in the day range and which are marked as taken,
    ''' joined to the consultation owning their OPN_KEY. The patient, doctor and code filters apply
    ''' to the consultation, not to the medicine table, and Select * returns columns from both
    ''' tables.
    ''' </summary>
    Public Function GetPrevMedicineTaken(ByVal fdate As DateTime, ByVal tdate As DateTime, Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim con As New System.Data.OracleClient.OracleConnection()
        Dim cmd As New OracleCommand
        Dim query As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser()
            query = "select * from " & sClinicalUser & "laserhremv_TAKENMED," & sClinicalUser & "OPPATIENTCONSULT where  "
            query = query & " " & sClinicalUser & "laserhremv_TAKENMED.EDIT_DATE >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            query = query & "  AND " & sClinicalUser & "laserhremv_TAKENMED.EDIT_DATE<= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.OPN_KEY=" & sClinicalUser & "laserhremv_TAKENMED.OPN_KEY "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.PT_NO=:ptno "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.DO_CODE=:docode "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.OPC_MHCODE=:hocode "
            ' NVL maps a NULL MED_TAKEN to 'N', so only rows explicitly marked 'Y' are returned.
            query = query & "  AND NVL(" & sClinicalUser & "laserhremv_TAKENMED.MED_TAKEN,'N')='Y' "
            query = query & " ORDER BY  EDIT_DATE DESC"
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            cmd.Parameters.AddWithValue("docode", If(docode, ""))
            cmd.Parameters.AddWithValue("hocode", If(hocode, ""))
            Using dr As OracleDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists treatment rows across consultations, using the same joins as GetTreatmentDetails plus
    ''' a join to OPPATIENTCONSULT. Rows are filtered by an EDIT_DATE day range and by patient,
    ''' doctor and code on the consultation, with the newest edit first.
    ''' </summary>
    Public Function GetPrevTreatmentDetails(ByVal fdate As Date, ByVal tdate As Date,
                                          Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal hocode As String = "") As DataTable

        Dim objAppSettings As New AppSettings()
        Dim con As New System.Data.OracleClient.OracleConnection()
        Dim cmd As New OracleCommand
        Dim query As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser()

            ' Unlike GetTreatmentDetails, TrDate is returned as the raw TREATMENT_DATE value and
            ' the descriptions are not passed through initcap.
            query = "Select LHRT_SLNO Slno,TREATMENT_DATE TrDate,FLUENCE Fluence,PULSEWIDTH PulseWidth,"
            ' OPN_KEY is included in the output, which tells rows from different consultations
            ' apart.
            query = query & "" & sClinicalUser & "laserhremv_Treatment.LT_CODE TreatmentCode," & sClinicalUser & "laserhremv_Treatment.LS_CODE SideEffectCode,nvl(REMARKS,'') Remark,LS_DESC SideEffect,LT_DESC Treatmentarea," & sClinicalUser & "laserhremv_Treatment.OPN_KEY OPN_KEY  "
            query = query & "from " & sClinicalUser & "laserhremv_Treatment," & sClinicalUser & "LASERTREATMENT," & sClinicalUser & "LASERSIDEEFFECT," & sClinicalUser & "OPPATIENTCONSULT "
            query = query & " where  " & sClinicalUser & "laserhremv_Treatment.LT_CODE=" & sClinicalUser & "LASERTREATMENT.LT_CODE "
            query = query & "AND " & sClinicalUser & "laserhremv_Treatment.LS_CODE=" & sClinicalUser & "LASERSIDEEFFECT.LS_CODE "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.OPN_KEY=" & sClinicalUser & "laserhremv_Treatment.OPN_KEY "
            ' Same whole-day bounds as getprevLaserDetails, applied to the treatment row's
            ' EDIT_DATE rather than TREATMENT_DATE.
            query = query & "  AND " & sClinicalUser & "laserhremv_Treatment.EDIT_DATE >= TO_DATE ('" & fdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            query = query & "  AND " & sClinicalUser & "laserhremv_Treatment.EDIT_DATE<= TO_DATE ('" & tdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.PT_NO=:ptno "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.DO_CODE=:docode "
            query = query & "  AND " & sClinicalUser & "OPPATIENTCONSULT.OPC_MHCODE=:hocode "
            query = query & " order by EDIT_DATE DESC "

            cmd.CommandText = query
            cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            cmd.Parameters.AddWithValue("docode", If(docode, ""))
            cmd.Parameters.AddWithValue("hocode", If(hocode, ""))
            Using dr As OracleDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose OPN_KEY holds the highest consultation key for the patient,
    ''' doctor, visit and code, or DBNull when none match. It mirrors the lookup inside
    ''' GetTreatmentDetails but reads OPPATIENTCONSULT and filters on OPC_MHCODE instead of
    ''' laserhremv and LAC_MHCODE.
    ''' </summary>
    Public Function GetOpnKey(Optional ByVal docode As String = "", Optional ByVal ptno As String = "", Optional ByVal visitno As String = "", Optional ByVal hocode As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim con As New System.Data.OracleClient.OracleConnection()
        Dim cmd As New OracleCommand
        Dim query As String = ""
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser()
            query = "SELECT MAX(OPN_KEY) OPN_KEY FROM " & sClinicalUser & "OPPATIENTCONSULT WHERE pt_no=:ptno and DO_CODE=:docode  AND VSC_SLNO =:visitno and OPC_MHCODE=:hocode "
            cmd.CommandText = query
            cmd.Parameters.AddWithValue("ptno", If(ptno, ""))
            cmd.Parameters.AddWithValue("docode", If(docode, ""))
            cmd.Parameters.AddWithValue("visitno", If(visitno, ""))
            cmd.Parameters.AddWithValue("hocode", If(hocode, ""))
            Using dr As OracleDataReader = cmd.ExecuteReader
                dt1.Load(dr)
            End Using
            ' The cell may be DBNull, so test it with IsDBNull before use, as GetTreatmentDetails
            ' does for its own lookup.
            Return dt1
        Catch ex As Exception
            ' After logging, Nothing is returned instead of a table, so the one-row result holds
            ' only when no exception occurs.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            con.Dispose()
            cmd.Dispose()
        End Try

    End Function
End Class
