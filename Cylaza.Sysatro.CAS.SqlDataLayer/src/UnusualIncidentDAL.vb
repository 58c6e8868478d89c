' Stores and reads unusual-incident records in the unusualincident table over OleDb. Each SQL
' statement is built as literal text, with single quotes in values doubled. SaveIncident assigns
' the next serial under an exclusive table lock inside a transaction and inserts the row.
' Updateincdent rewrites the editable fields of a row found by that serial, GetIncdentReports
' lists incidents by day for a grid, and LoadReports fetches one serial with its three doctor
' names resolved. Each method opens its own connection from AppSettings and disposes it in
' Finally; an exception inside a Try is logged through AppSettings.SaveTextToFile and turned into
' Nothing or False rather than thrown.
Imports System.Data.OleDb
Public Class UnusualIncidentDAL


    ''' <summary>
    ''' Returns the new serial, or Nothing when the insert affects no rows or any step throws. The
    ''' serial is written into the caller's DTO before the insert runs, so after a failure the DTO
    ''' still carries a serial that was never committed.
    ''' </summary>
    Public Function SaveIncident(ByVal _unusIncident As Cylaza.Sysatro.CAS.Core.UnusualIncidentDto) As String

        Dim _conSettings As New AppSettings
        Dim dbf As ClassDbFunctions
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand()
        dbf = New ClassDbFunctions
        Dim trn As OleDbTransaction

        Dim SQl As String = ""
        Dim sId As String = ""
        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' The lock, the max read and the insert all run in this one transaction, so the
            ' computed serial and its row become visible together on commit.
            trn = con.BeginTransaction
            cmd.Transaction = trn

            ' The table lock is held until commit or rollback, so a second save waits here
            ' instead of reading the same maximum.
            cmd.CommandText = " LOCK TABLE unusualincident IN EXCLUSIVE MODE "
            cmd.ExecuteNonQuery()
            ' nvl turns the NULL max of an empty table into 0, so the first incident gets serial
            ' 1; with serials 1 to 7 stored, the next is 8.
            SQl = " select nvl(max(UIN_SLNO),0)+1 MaxSlNo from unusualincident "
            cmd.CommandText = SQl
            ' The scalar result goes straight into UIN_SLNO and is later written into the insert
            ' as a quoted literal.
            _unusIncident.UIN_SLNO = cmd.ExecuteScalar()
            SQl = "INSERT "
            SQl += "INTO unusualincident "
            SQl += "  ( "
            SQl += "    UIN_SLNO, "
            SQl += "    UID_DATEOFINCI, "
            SQl += "    UID_DATEOFREPORT, "
            SQl += "    UIC_INCIDESC, "
            SQl += "    UIC_INCIIMMREMACTTAKEN, "
            SQl += "    UIC_HSDOCODE, "
            SQl += "    UIC_REGIDOCODE, "
            SQl += "    UIC_ATTSEDOCODE, "
            SQl += "    UIC_SRACTIONAPP, "
            SQl += "    UIC_SRCAUSEINCI, "
            SQl += "    UIC_SRINCIREPEATED, "
            SQl += "    UIC_SRINDRESPOSIBLE, "
            SQl += "    UIC_SRFURCOMMENTS, "
            SQl += "    UIC_SRNUREDUCOMMENTS, "
            SQl += "    US_Code, "
            SQl += "    UID_EDDATE "
            SQl += "  ) "
            SQl += "  VALUES "
            SQl += "  ( "

            SQl += "    '" & Replace(_unusIncident.UIN_SLNO, "'", "''") & "', "
            ' Both dates travel as text and are parsed again by Oracle's TO_DATE. The invariant
            ' culture keeps the AM/PM marker in English, so half past two in the afternoon is sent
            ' as 02:30 PM, which the hh12 and AM mask reads back.
            SQl += "   TO_DATE('" & _unusIncident.UID_DATEOFINCI.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'), "
            SQl += "    TO_DATE('" & _unusIncident.UID_DATEOFREPORT.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yy hh12:mi AM'), "
            ' The description and remark fields call String.Replace on the value, so each must be
            ' non-Nothing; otherwise the exception path logs and returns Nothing.
            SQl += "    '" & _unusIncident.UIC_INCIDESC.Replace("'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_INCIIMMREMACTTAKEN.Replace("'", "''") & "', "
            SQl += "   '" & Replace(_unusIncident.UIC_HSDOCODE, "'", "''") & "', "
            SQl += "    '" & Replace(_unusIncident.UIC_REGIDOCODE, "'", "''") & "', "
            SQl += "    '" & Replace(_unusIncident.UIC_ATTSEDOCODE, "'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_SRACTIONAPP.Replace("'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_SRCAUSEINCI.Replace("'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_SRINCIREPEATED.Replace("'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_SRINDRESPOSIBLE.Replace("'", "''") & "', "
            SQl += "   '" & _unusIncident.UIC_SRFURCOMMENTS.Replace("'", "''") & "', "
            SQl += "    '" & _unusIncident.UIC_SRNUREDUCOMMENTS.Replace("'", "''") & "', "
            SQl += "    '" & Replace(_unusIncident.US_Code, "'", "''") & "', "
            ' sysdate stamps the edit date from the database server's clock, not the web server's.
            SQl += "    sysdate )"
            cmd.CommandText = SQl
            Dim i As Integer
            i = cmd.ExecuteNonQuery()
            ' The transaction is committed only when the insert reports at least one affected row.
            ' Closing here still leaves the Finally block to dispose the command and connection.
            If (i > 0) Then
                trn.Commit()
                con.Close()
                Return _unusIncident.UIN_SLNO
            Else
                Return Nothing
            End If
        Catch ex As Exception
            ' trn is still Nothing when the failure happened before BeginTransaction, such as a
            ' failed Open, so the rollback is guarded. Rolling back also releases the table lock.
            If trn IsNot Nothing Then trn.Rollback()
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Overwrites every editable column of the row whose UIN_SLNO matches and stamps UID_EDDATE
    ''' with sysdate; the serial and both incident dates are left as stored. The affected-row count
    ''' is not read, so True means the statement ran without an exception. False means the failure
    ''' was logged and the transaction rolled back.
    ''' </summary>
    Public Function Updateincdent(ByVal _unusIncident As Cylaza.Sysatro.CAS.Core.UnusualIncidentDto) As Boolean
        Dim _conSettings As New AppSettings
        Dim dbf As ClassDbFunctions
        Dim cmd As OleDbCommand
        Dim con As New OleDbConnection
        cmd = New OleDbCommand()
        dbf = New ClassDbFunctions
        Dim trn As OleDbTransaction
        Dim SQl As String = ""

        Dim sId As String = ""
        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            trn = con.BeginTransaction
            cmd.Transaction = trn

            SQl = " Update unusualincident set "

            SQl += "UIC_INCIDESC='" & _unusIncident.UIC_INCIDESC.Replace("'", "''") & "',"
            SQl += "UIC_INCIIMMREMACTTAKEN='" & _unusIncident.UIC_INCIIMMREMACTTAKEN.Replace("'", "''") & "', "
            SQl += "UIC_HSDOCODE='" & Replace(_unusIncident.UIC_HSDOCODE, "'", "''") & "', "
            SQl += "UIC_REGIDOCODE='" & Replace(_unusIncident.UIC_REGIDOCODE, "'", "''") & "', "

            SQl += "UIC_ATTSEDOCODE='" & Replace(_unusIncident.UIC_ATTSEDOCODE, "'", "''") & "' ,"

            SQl += "UIC_SRACTIONAPP='" & _unusIncident.UIC_SRACTIONAPP.Replace("'", "''") & "',"
            SQl += "UIC_SRCAUSEINCI='" & _unusIncident.UIC_SRCAUSEINCI.Replace("'", "''") & "',"
            SQl += "UIC_SRINCIREPEATED='" & _unusIncident.UIC_SRINCIREPEATED.Replace("'", "''") & "', "
            SQl += "UIC_SRINDRESPOSIBLE='" & _unusIncident.UIC_SRINDRESPOSIBLE.Replace("'", "''") & "', "
            SQl += "UIC_SRFURCOMMENTS='" & _unusIncident.UIC_SRFURCOMMENTS.Replace("'", "''") & "', "
            SQl += "UIC_SRNUREDUCOMMENTS='" & _unusIncident.UIC_SRNUREDUCOMMENTS.Replace("'", "''") & "', "
            SQl += "US_Code='" & Replace(_unusIncident.US_Code, "'", "''") & "', "
            SQl += " UID_EDDATE = sysdate "
            ' The serial is compared as a quoted string, the same way SaveIncident wrote it.
            SQl += " where  UIN_SLNO='" & Replace(_unusIncident.UIN_SLNO, "'", "''") & "'"

            cmd.CommandText = SQl
            cmd.ExecuteNonQuery()

            trn.Commit()
            con.Close()
            Return True


        Catch ex As Exception
            If trn IsNot Nothing Then trn.Rollback()
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists incidents for a grid, newest serial first, with the name of the doctor in
    ''' UIC_HSDOCODE. A Date argument left at Nothing (the default Date value) drops that filter, so
    ''' passing Nothing for both returns every incident.
    ''' </summary>
    Public Function GetIncdentReports(ByVal incedentdate As Date, ByVal reportdate As Date) As DataTable

        Dim SQl As String = ""
        Dim dt As New DataTable
        Dim _conSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand()

        Dim sCondit As String = ""
        sCondit = ""
        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            SQl = " select UIN_SLNO, UID_DATEOFINCI, UID_DATEOFREPORT, UIC_INCIDESC, doctor.doc_name "
            SQl += "    from unusualincident, doctor    "
            ' (+) is Oracle's outer-join marker: an incident whose code matches no doctor row is
            ' still listed, with a null doc_name.
            SQl += "       where unusualincident.UIC_HSDOCODE = doctor.do_code(+) "
            If (incedentdate <> Nothing) Then
                ' trunc drops the stored time, so the comparison matches the whole calendar day
                ' whatever hour was saved.
                SQl += "       AND trunc(unusualincident.UID_DATEOFINCI) = TO_DATE ('" + incedentdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')"
            End If
            If (reportdate <> Nothing) Then
                SQl += "       AND trunc(unusualincident.UID_DATEOFREPORT) = TO_DATE ('" + reportdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')"
            End If
            SQl += " order by  unusualincident.UIN_SLNO desc"
            cmd.CommandText = SQl
            ' DataTable.Load consumes the reader. No matches give an empty table, whereas Nothing
            ' from this method means the query threw.
            Using reader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the full record for one serial. Each of the three doctor codes is resolved to a name
    ''' through its own alias of the doctor table.
    ''' </summary>
    Public Function LoadReports(ByVal slno As String) As DataTable

        Dim SQl As String = ""
        Dim dt As New DataTable
        Dim _conSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand()

        Dim sCondit As String = ""
        sCondit = ""
        Try
            con.ConnectionString = _conSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            SQl += "   Select UIN_SLNO, "
            SQl += "    UID_DATEOFINCI, "
            SQl += "    UID_DATEOFREPORT, "
            SQl += "    UIC_INCIDESC, "
            SQl += "    UIC_INCIIMMREMACTTAKEN, "
            SQl += "    UIC_HSDOCODE, UIC_REGIDOCODE, UIC_ATTSEDOCODE, "
            ' The aliases Hsdoc, Registrar and Physician become the DataTable column names that
            ' callers read.
            SQl += "    hsdoc.doc_name Hsdoc, regdoc.doc_name Registrar, attdoc.doc_name Physician, "
            SQl += "    UIC_SRACTIONAPP, "
            SQl += "    UIC_SRCAUSEINCI, "
            SQl += "    UIC_SRINCIREPEATED, "
            SQl += "    UIC_SRINDRESPOSIBLE, "
            SQl += "    UIC_SRFURCOMMENTS, "
            SQl += "    UIC_SRNUREDUCOMMENTS, "
            SQl += "    unusualincident.US_Code "
            SQl += "    from unusualincident, doctor hsdoc, doctor regdoc, doctor attdoc  "
            ' Each code is outer-joined separately, so a blank or unknown code leaves only its own
            ' name column null instead of dropping the row.
            SQl += "    where UIC_HSDOCODE = hsdoc.do_code(+) "
            SQl += "    and UIC_REGIDOCODE = regdoc.do_code(+) "
            SQl += "    and UIC_ATTSEDOCODE = attdoc.do_code(+) "
            ' An unknown serial yields an empty table, not Nothing.
            SQl += "    and    UIN_SLNO = '" & Replace(slno, "'", "''") & "'"

            cmd.CommandText = SQl
            Using reader = cmd.ExecuteReader()
                dt.Load(reader)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            _conSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

End Class
