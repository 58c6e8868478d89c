' Saves, updates and reads paediatric nutrition assessment rows in DTASSESSNUTRITIONPAEDIA through
' OleDb. Saving first asks the database function FN_DTASENUTPAE_SLNO for a new code, then inserts
' the row under that code inside one transaction. Updating rewrites the editable columns of the
' row with a given code. The save and update paths read the hospital code from the current HTTP
' session, so they need a live request with session state. Each method opens and disposes its own
' connection, binds values through AddParameter, and logs any exception to a file rather than
' throwing it, returning False or Nothing instead.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports System.Globalization
Public Class DTNutritionAssesPaediatricsDAL
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Adds the value as a parameter and returns the "?" placeholder to splice into the SQL text.
    ''' OleDb binds parameters by position, not by name, so the order of AddParameter calls must
    ''' match the order of placeholders in the final statement. The "" &amp; value concatenation
    ''' sends every value as a string: Nothing becomes "", and numbers become their text form, so
    ''' type conversion is left to the database.
    ''' </summary>
    Private Function AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        cmd.Parameters.AddWithValue("?", "" & value)
        Return "?"
    End Function
    ''' <summary>
    ''' Returns True only after the insert is committed, and False when no code is produced or any
    ''' step throws.
    ''' </summary>
    Public Function SaveNutritionAssessmentPaediatrics(ByVal DTnutridto As Cylaza.Sysatro.CAS.Core.DTNutritionAssesPaediatricsDto) As Boolean
        Dim Common As New AppSettings
        Dim DBFunctions As ClassDbFunctions
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        Dim mTransaction As OleDbTransaction
        cmd = New OleDbCommand
        DBFunctions = New ClassDbFunctions
        Dim StrSql As String = ""
        Dim Nutri_NO As String = ""
        Nutri_No = ""
        Try
            conn.ConnectionString = Common.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            mTransaction = conn.BeginTransaction()
            cmd.Transaction = mTransaction
            ' The current year from the web server clock is put straight into the text as a
            ' number, while the session hospital code is bound as the single parameter of this
            ' query.
            StrSql = "select FN_DTASENUTPAE_SLNO (" & System.DateTime.Today.Year & "," & AddParameter(cmd, HttpContext.Current.Session("hoCode")) & ") from dual"

            cmd.CommandText = StrSql
            Dim NutriResult As Object = cmd.ExecuteScalar
            ' A database null is turned into "", which the next check treats as failure.
            Nutri_NO = IIf(IsDBNull(NutriResult), "", NutriResult)


            If Nutri_NO <> "" Then
                ' Clearing is required because the hospital-code parameter of the code lookup is
                ' still attached; leaving it would shift every placeholder of the insert by one.
                cmd.Parameters.Clear()
                With DTnutridto
                    ' The 37 columns listed here pair one-to-one, in order, with the 37
                    ' placeholders appended below, so adding or moving a column means changing
                    ' both lists at the same position.
                    StrSql = " INSERT INTO DTASSESSNUTRITIONPAEDIA ( "
                    StrSql = StrSql & " DNC_CODE,VSC_SLNO,PT_NO,IP_NO,DO_CODE,US_CODE,DNN_HEADCIRC, "
                    StrSql = StrSql & " DNN_MIDUPARMCIRC,DNN_WEIGHT,DNN_WEIGHTFORHEIGHT,DNC_WEIGHTFORHEIGHTWASTING, "
                    StrSql = StrSql & " DNN_HEIGHT,DNN_HEIGHTFORAGE,DNV_HEIGHTFORAGESTUNTING,DNC_CHEWORSWALLOWDIFF,DNC_ORALNPOIVINATKE,"
                    StrSql = StrSql & " DNC_TPNPPNTUBEFEED,DNC_LOSSAPPETITE,DNC_NAUSEA,DNC_VOMITING,DNC_DIARRHOEA, "
                    StrSql = StrSql & " DNC_MALNUTRITION,DNC_SEPSIS,DNC_DISORDERS,DNC_DYSPHAGIA,DNC_JUVENILEDIABETES,DNC_OBESITY,DNC_OTHERDIAGNOSIS,"
                    StrSql = StrSql & " DNC_SURGINTERVENTION,DNC_DROOLINGSALIVA,DNC_LACTOINTOLERENCE,DNC_FOODPREFER, "
                    StrSql = StrSql & " DNC_FOODPREFEROTHER,DNC_DIETPRESCRIBED,DND_DATETIME,MH_CODE,DNC_STATUS) VALUES ( "
                    ' Nutri_No and Nutri_NO are the same variable, since Visual Basic identifiers
                    ' are not case-sensitive.
                    StrSql = StrSql & " " & AddParameter(cmd, Nutri_No) & " ,"
                    StrSql = StrSql & " " & AddParameter(cmd, .VSC_SLNO) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .PT_NO) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .IP_NO) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .DO_CODE) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .US_CODE) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .HEADCIRC) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .MIDUPARMCIRC) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .WEIGHT) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .WEIGHTFORHEIGHT) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .WEIGHTFORHEIGHTWASTING) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .HEIGHT) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .HEIGHTFORAGE) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .HEIGHTFORAGESTUNTING) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .CHEWORSWALLOWDIFF) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .ORALNPOIVINATKE) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .TPNPPNTUBEFEED) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .LOSSAPPETITE) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .NAUSEA) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .VOMITING) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .DIARRHOEA) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .MALNUTRITION) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .SEPSIS) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .DISORDERS) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .DYSPHAGIA) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .JUVENILEDIABETES) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .OBESITY) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .OTHERDIAGNOSIS) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .SURGINTERVENTION) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .DROOLINGSALIVA) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .LACTOINTOLERENCE) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .FOODPREFER) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .FOODPREFEROTHER) & ","
                    StrSql = StrSql & " " & AddParameter(cmd, .DIETPRESCRIBED) & ","
                    ' The date is formatted with the invariant culture as dd/MM/yyyy and parsed
                    ' back with the same mask, so any time of day is dropped and the row is stored
                    ' at midnight of that day.
                    StrSql = StrSql & " to_date(" & AddParameter(cmd, .NutritionDATETIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & ",'dd/MM/yyyy'),"
                    ' MH_CODE comes from the session hospital code, not from the DTO.
                    StrSql = StrSql & " " & AddParameter(cmd, HttpContext.Current.Session("hoCode")) & ", "
                    StrSql = StrSql & " " & AddParameter(cmd, .DNC_STATUS)
                    StrSql = StrSql & ")"
                    cmd.CommandText = StrSql
                    cmd.ExecuteNonQuery()
                End With
                ' The commit happens only after the insert succeeds. Closing here is followed by
                ' Dispose in Finally.
                mTransaction.Commit()
                conn.Close()
                Return True
            Else
                ' No insert is run and no commit happens on this path; the connection is still
                ' disposed in Finally.
                Return False
            End If

        Catch ex As Exception
            ' mTransaction is still Nothing if the failure came before BeginTransaction, for
            ' example while opening the connection, hence the check before rolling back.
            If mTransaction IsNot Nothing Then mTransaction.Rollback()
            ' The log entry holds the class and method name, the exception message and the raw
            ' request URL, so HttpContext.Current must also exist when an error occurs.
            Common.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites the clinical columns, date, status, hospital, DO_CODE and US_CODE of one row.
    ''' VSC_SLNO, PT_NO, IP_NO and the code itself are never changed here. The affected-row count is
    ''' not read, so the method returns True after the commit even when no row has the given code.
    ''' </summary>
    Public Function UpdateNutritionAssessmentPaediatrics(ByVal DTnutridto As Cylaza.Sysatro.CAS.Core.DTNutritionAssesPaediatricsDto) As Boolean
        Dim Common As New AppSettings
        Dim DBFunctions As ClassDbFunctions
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection
        Dim mTransaction As OleDbTransaction
        cmd = New OleDbCommand
        DBFunctions = New ClassDbFunctions
        Dim StrSql As String = ""
        Dim StrSql1 As String = ""
        StrSql = ""
        Try
            conn.ConnectionString = Common.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            mTransaction = conn.BeginTransaction()
            cmd.Transaction = mTransaction

            With DTnutridto

                StrSql = " UPDATE DTASSESSNUTRITIONPAEDIA SET "
                StrSql = StrSql & " DNN_HEADCIRC=" & AddParameter(cmd, .HEADCIRC) & ",DNN_MIDUPARMCIRC=" & AddParameter(cmd, .MIDUPARMCIRC) & ",DNN_WEIGHT=" & AddParameter(cmd, .WEIGHT) & ",DNN_WEIGHTFORHEIGHT=" & AddParameter(cmd, .WEIGHTFORHEIGHT) & ",DNC_WEIGHTFORHEIGHTWASTING=" & AddParameter(cmd, .WEIGHTFORHEIGHTWASTING) & ", "
                StrSql = StrSql & " DNN_HEIGHT=" & AddParameter(cmd, .HEIGHT) & ",DNN_HEIGHTFORAGE=" & AddParameter(cmd, .HEIGHTFORAGE) & ",DNV_HEIGHTFORAGESTUNTING=" & AddParameter(cmd, .HEIGHTFORAGESTUNTING) & ",DNC_CHEWORSWALLOWDIFF=" & AddParameter(cmd, .CHEWORSWALLOWDIFF) & ",DNC_ORALNPOIVINATKE=" & AddParameter(cmd, .ORALNPOIVINATKE) & ","
                StrSql = StrSql & " DNC_TPNPPNTUBEFEED=" & AddParameter(cmd, .TPNPPNTUBEFEED) & ",DNC_LOSSAPPETITE=" & AddParameter(cmd, .LOSSAPPETITE) & ",DNC_NAUSEA=" & AddParameter(cmd, .NAUSEA) & ",DNC_VOMITING=" & AddParameter(cmd, .VOMITING) & ",DNC_DIARRHOEA= " & AddParameter(cmd, .DIARRHOEA) & ", "
                StrSql = StrSql & " DNC_MALNUTRITION=" & AddParameter(cmd, .MALNUTRITION) & ",DNC_SEPSIS=" & AddParameter(cmd, .SEPSIS) & ",DNC_DISORDERS=" & AddParameter(cmd, .DISORDERS) & ",DNC_DYSPHAGIA=" & AddParameter(cmd, .DYSPHAGIA) & ",DNC_JUVENILEDIABETES=" & AddParameter(cmd, .JUVENILEDIABETES) & ",DNC_OBESITY=" & AddParameter(cmd, .OBESITY) & ",DNC_OTHERDIAGNOSIS=" & AddParameter(cmd, .OTHERDIAGNOSIS) & ","
                StrSql = StrSql & " DNC_SURGINTERVENTION=" & AddParameter(cmd, .SURGINTERVENTION) & ",DNC_DROOLINGSALIVA=" & AddParameter(cmd, .DROOLINGSALIVA) & ",DNC_LACTOINTOLERENCE=" & AddParameter(cmd, .LACTOINTOLERENCE) & ",DNC_FOODPREFER=" & AddParameter(cmd, .FOODPREFER) & ", "
                ' As in the insert, DND_DATETIME keeps only the day, through the matching
                ' dd/MM/yyyy format and mask.
                StrSql = StrSql & " DNC_FOODPREFEROTHER=" & AddParameter(cmd, .FOODPREFEROTHER) & ",DNC_DIETPRESCRIBED=" & AddParameter(cmd, .DIETPRESCRIBED) & ",DND_DATETIME=to_date(" & AddParameter(cmd, .NutritionDATETIME.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture)) & ",'dd/MM/yyyy'),"

                ' DND_EDITDATE uses the database server clock (sysdate) rather than the web server
                ' clock. MH_CODE is reset to the hospital code of whoever makes the edit.
                StrSql = StrSql & " MH_CODE=" & AddParameter(cmd, HttpContext.Current.Session("hoCode")) & ",DNC_STATUS=" & AddParameter(cmd, .DNC_STATUS) & ",DO_CODE=" & AddParameter(cmd, .DO_CODE) & ",US_CODE=" & AddParameter(cmd, .US_CODE) & ", DND_EDITDATE=sysdate"


                ' The key placeholder is added last because it is the last "?" in the statement.
                ' The DTO property DNN_CODE supplies the value matched against column DNC_CODE.
                StrSql = StrSql & " WHERE DNC_CODE=" & AddParameter(cmd, .DNN_CODE) & " "

                cmd.CommandText = StrSql
                cmd.ExecuteNonQuery()
            End With
            mTransaction.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If mTransaction IsNot Nothing Then mTransaction.Rollback()
            Common.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the matching rows as a DataTable, which is empty when nothing matches, or Nothing
    ''' when the query fails.
    ''' </summary>
    Public Function GetNutritionaAssessments(Optional ByVal Ip_No As String = "", Optional ByVal Pt_No As String = "", Optional ByVal VSC_SLNO As String = "") As DataTable
        Dim common As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim rdr As OleDbDataReader
        Dim dtTable As DataTable
        Dim strSql As String = ""
        dtTable = New DataTable

        Try
            conn.ConnectionString = common.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            strSql = "SELECT * "
            strSql = strSql & " FROM DTASSESSNUTRITIONPAEDIA "

            ' The first branch wins whenever both Ip_No and Pt_No are given, so with Ip_No "I1",
            ' Pt_No "P1" and VSC_SLNO "V1", the VSC_SLNO value is ignored. With only Pt_No "P1"
            ' and VSC_SLNO "V1", the second branch filters on those two. Both branches keep only
            ' rows with DNC_STATUS 'Y'.
            If Ip_No <> "" And Pt_No <> "" Then
                strSql = strSql & " WHERE IP_NO=" & AddParameter(cmd, Ip_No) & " and PT_NO=" & AddParameter(cmd, Pt_No) & " and DNC_STATUS='Y'"
            ElseIf Pt_No <> "" And VSC_SLNO <> "" Then
                strSql = strSql & " WHERE PT_NO=" & AddParameter(cmd, Pt_No) & " and VSC_SLNO=" & AddParameter(cmd, VSC_SLNO) & " and DNC_STATUS='Y'"
            End If

            ' When neither pair of arguments is complete, for example only Ip_No is given, no
            ' WHERE clause is added, and every row in the table is returned regardless of status.
            cmd.CommandText = strSql
            rdr = cmd.ExecuteReader()
            ' Using closes the reader once Load has copied all rows into dtTable.
            Using rdr
                dtTable.Load(rdr)
            End Using
            Return dtTable

        Catch ex As Exception
            common.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, rather than an empty table, signals failure, so callers must test for it
            ' before reading rows.
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try


    End Function
End Class
