' Stores and reads delivery register entries in an Oracle database through OleDb, along with the
' nurses and doctors linked to each entry. Save, Update and Delete each open their own connection
' and run all their statements in one transaction, so the DELIVERYREGISTER row and its DELREGNURSE
' and DELREGDOCTOR link rows are committed or rolled back together. The read methods return
' DataTables for the entry form and its pick lists, and several of them are limited to the
' hospital code held in the web session. Every value reaches SQL through AddParameter, which
' appends an OleDb parameter and returns a positional placeholder, so placeholders must appear in
' the text in the same order as the parameters are added. Failures are logged through
' AppSettings.SaveTextToFile and reported as False or Nothing rather than thrown.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Keeps no connection between calls: each public method creates, uses and disposes its own
''' connection and command, and the write methods also create and finish their own transaction.
''' </summary>
Public Class DeliveryEntryDAL
    ''' <summary>
    ''' Set from AppSettings.GetClinicalUser by each read method on every call; because it is an
    ''' instance field, it holds the value from the most recent call on this object.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Inserts a new register entry under a newly generated serial number, then adds one
    ''' DELREGNURSE row per nurse and one DELREGDOCTOR row per doctor, all in one transaction.
    ''' Returns True after commit, or False after rollback and logging. Both lists must be non-null
    ''' because their Count is read. The generated serial is written into _deliveryreg.DRC_SLNO, so
    ''' the caller can read it after the call.
    ''' </summary>
    Public Function Save(ByVal _deliveryreg As DeliveryDto, ByVal _delregnurse As List(Of DelregNurseDto), ByVal _delregdoctr As List(Of DelregDoctorDto)) As Boolean
        Dim myAppSettings As New AppSettings
        Dim _objdbfunctions As ClassDbFunctions
        Dim _objTrans As OleDbTransaction
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        _objdbfunctions = New ClassDbFunctions
        Dim sSql As String = ""
        Dim bSqlStatus As Boolean
        Dim sSqlResult As String = ""
        Try
            _dbconn.ConnectionString = myAppSettings.GetConnectionString
            _dbconn.Open()
            _sqlcmd.Connection = _dbconn
            ' The transaction can only begin once the connection is open, and the command must be
            ' given it explicitly, because ADO.NET refuses to execute a command on a connection
            ' with a pending local transaction unless the command carries that transaction.
            _objTrans = _dbconn.BeginTransaction
            _sqlcmd.Transaction = _objTrans

            ' Clearing resets the parameter count, so AddParameter names restart at p0 for this
            ' statement.
            _sqlcmd.Parameters.Clear()
            ' The serial comes from the database function FN_DELIVERYREGISTER_SLNO, called with
            ' the four-digit current year from the database clock and the session hospital code.
            ' It runs on the same connection and transaction as the inserts that follow.
            sSql = "select FN_DELIVERYREGISTER_SLNO(TO_CHAR(SYSDATE, 'YYYY') ," & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("HoCode"))) & ") from dual"
            _sqlcmd.CommandText = sSql
            ' Storing the scalar back in the DTO makes the INSERT below and every link row use the
            ' same serial.
            _deliveryreg.DRC_SLNO = _sqlcmd.ExecuteScalar()
            ' Clears the hospital-code parameter of the serial query so it is not bound to the
            ' first placeholder of the INSERT.
            _sqlcmd.Parameters.Clear()
            With _deliveryreg
                ' Column list and VALUES list are matched by position. Each value appended below
                ' must stay at the same index as its column, and OleDb binds parameters in the
                ' order the '?' marks appear, so reordering one line means reordering both the
                ' column and its value.
                sSql = " INSERT INTO DELIVERYREGISTER( "
                sSql += "   DRC_SLNO,PT_NO,IP_NO,DO_CODE,DRD_DATE,DRC_DELTYPE,DRC_ABNORMALTYPE,DRD_DELIVERYDATE, "
                sSql += " DRN_GRAVIDA,DRN_PARA,DRN_HB,DRN_TERMINWEEKS,DRD_EDD,DRC_DELIVERYNOTES,DRN_FIRSTHOUR,DRN_FIRSTMIN,DRN_SECHOUR,"
                sSql += "DRN_SECMIN,DRN_THIRDHOUR,DRN_THIRDMIN,DRN_PLACENTAWT,DRC_PLACENTAUNIT,DRN_CORDLENGTH,DRC_BLOODLOSS,DRC_ANESTHTYPE,"
                sSql += " DRC_BABYSEX,DRN_BABYWT,DRN_BABYHT,DRC_PDDOCODE,DRC_ALIVE,DRC_STILLBIRTH,DRC_IUD,DRN_APGARONE,DRN_APGARFIVE,DRN_CONDUCTEDDOCODE,"
                sSql += "  DRC_UNIT,DRC_COMPLICATION,DRD_EDDATE,MH_CODE,DRC_ANESDOCODE,US_CODE) VALUES ( "
                sSql = sSql & AddParameter(_sqlcmd, .DRC_SLNO) & " ,"
                sSql = sSql & AddParameter(_sqlcmd, .PT_NO) & ","
                sSql = sSql & AddParameter(_sqlcmd, .IP_NO) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DO_CODE) & ", "
                ' DRD_DATE takes the database server's clock, not the web server's.
                sSql += "sysdate,"
                sSql = sSql & AddParameter(_sqlcmd, .DRC_DELTYPE) & ", "
                sSql = sSql & AddParameter(_sqlcmd, .DRC_ABNORMALTYPE) & ", "
                ' The delivery date goes in as a formatted literal rather than a parameter.
                ' InvariantCulture keeps the slashes and the AM/PM designator from being
                ' localised, and the .NET 12-hour pattern matches the Oracle mask: 14:05:09 is
                ' written as 02:05:09 PM, and Oracle's AM indicator in the mask also accepts PM.
                sSql = sSql & "to_date('" & .DRD_DELIVERYDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                ' An empty numeric field is written as a literal NULL and adds no parameter, so
                ' the count of '?' marks and parameters stays equal. For example, a blank
                ' DRN_GRAVIDA yields "NULL," and the next parameter takes the number it would have
                ' used.
                sSql = sSql & "" & If(.DRN_GRAVIDA = "", "NULL", AddParameter(_sqlcmd, .DRN_GRAVIDA)) & ","
                sSql = sSql & "" & If(.DRN_PARA = "", "NULL", AddParameter(_sqlcmd, .DRN_PARA)) & ","
                sSql = sSql & "" & If(.DRN_HB = "", "NULL", AddParameter(_sqlcmd, .DRN_HB)) & ","
                sSql = sSql & "" & If(.DRN_TERMINWEEKS = "", "NULL", AddParameter(_sqlcmd, .DRN_TERMINWEEKS)) & ","
                ' When DRD_EDD equals its default value the column gets NULL; otherwise it gets a
                ' date-only literal in day/month/year order. IIf evaluates both branches, so the
                ' ToString call runs even in the NULL case.
                sSql = sSql & "" & IIf(.DRD_EDD = Nothing, "NULL", "to_date('" & .DRD_EDD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')") & ","
                ' Free-text notes are trimmed of surrounding spaces before storage; blood loss and
                ' complication below are handled the same way.
                sSql = sSql & AddParameter(_sqlcmd, Trim(.DRC_DELIVERYNOTES)) & ", "
                sSql = sSql & "" & If(.DRN_FIRSTHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_FIRSTHOUR)) & ","
                sSql = sSql & "" & If(.DRN_FIRSTMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_FIRSTMIN)) & ","
                sSql = sSql & "" & If(.DRN_SECHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_SECHOUR)) & ","
                sSql = sSql & "" & If(.DRN_SECMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_SECMIN)) & ","
                sSql = sSql & "" & If(.DRN_THIRDHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_THIRDHOUR)) & ","
                sSql = sSql & "" & If(.DRN_THIRDMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_THIRDMIN)) & ","
                sSql = sSql & "" & If(.DRN_PLACENTAWT = "", "NULL", AddParameter(_sqlcmd, .DRN_PLACENTAWT)) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRC_PLACENTAUNIT) & ", "
                sSql = sSql & "" & If(.DRN_CORDLENGTH = "", "NULL", AddParameter(_sqlcmd, .DRN_CORDLENGTH)) & ","
                sSql = sSql & AddParameter(_sqlcmd, Trim(.DRC_BLOODLOSS)) & " ,"
                sSql = sSql & AddParameter(_sqlcmd, .DRC_ANESTHTYPE) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRC_BABYSEX) & ","
                sSql = sSql & "" & If(.DRN_BABYWT = "", "NULL", AddParameter(_sqlcmd, .DRN_BABYWT)) & ","
                sSql = sSql & "" & If(.DRN_BABYHT = "", "NULL", AddParameter(_sqlcmd, .DRN_BABYHT)) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRC_PDDOCODE) & ", "
                sSql = sSql & AddParameter(_sqlcmd, .DRC_ALIVE) & " ,"
                sSql = sSql & AddParameter(_sqlcmd, .DRC_STILLBIRTH) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRC_IUD) & ","
                sSql = sSql & "" & If(.DRN_APGARONE = "", "NULL", AddParameter(_sqlcmd, .DRN_APGARONE)) & ","
                sSql = sSql & "" & If(.DRN_APGARFIVE = "", "NULL", AddParameter(_sqlcmd, .DRN_APGARFIVE)) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRN_CONDUCTEDDOCODE) & ", "
                sSql = sSql & AddParameter(_sqlcmd, .DRC_UNIT) & ", "
                sSql = sSql & AddParameter(_sqlcmd, Trim(.DRC_COMPLICATION)) & ", "
                ' DRD_EDDATE records when the row was last written, again from the database clock.
                sSql = sSql & "sysdate,"
                ' MH_CODE and the serial-function argument both come from the session HoCode, so
                ' the entry belongs to the hospital of the signed-in user.
                sSql = sSql & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("HoCode"))) & ","
                sSql = sSql & AddParameter(_sqlcmd, .DRC_ANESDOCODE) & ","
                ' US_CODE records the session user who wrote the row.
                sSql = sSql & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("UserCode")))
                sSql = sSql & ")"
            End With
            _sqlcmd.CommandText = sSql
            ' Link rows are written only when the INSERT reports an affected row; the commit below
            ' runs in either case.
            If _sqlcmd.ExecuteNonQuery <> 0 Then

                ' Every link row reuses the serial generated above, which ties the nurse to this
                ' entry.
                If _delregnurse.Count > 0 Then
                    For Each _delregnursedtls As DelregNurseDto In _delregnurse
                        With _delregnursedtls
                            ' The command is reused across iterations, so the previous row's two
                            ' parameters must be cleared; otherwise four parameters would be bound
                            ' to two placeholders.
                            _sqlcmd.Parameters.Clear()
                            sSql = "       INSERT INTO DELREGNURSE(DRC_SLNO,NR_SLNO) "
                            sSql = sSql & " VALUES(" & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO) & ", " & AddParameter(_sqlcmd, _delregnursedtls.NR_SLNO) & ")"
                            _sqlcmd.CommandText = sSql
                            _sqlcmd.ExecuteNonQuery()
                        End With
                    Next
                End If

                ' Doctor links follow the same pattern as nurse links, taking the doctor code from
                ' each item's Docode.
                If _delregdoctr.Count > 0 Then
                    For Each _delregdoctrdtls As DelregDoctorDto In _delregdoctr
                        With _delregdoctrdtls
                            _sqlcmd.Parameters.Clear()
                            sSql = "       INSERT INTO DELREGDOCTOR(DRC_SLNO,DO_CODE) "
                            sSql = sSql & " VALUES(" & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO) & ", " & AddParameter(_sqlcmd, _delregdoctrdtls.Docode) & ")"
                            _sqlcmd.CommandText = sSql
                            _sqlcmd.ExecuteNonQuery()
                        End With
                    Next
                End If

            End If
            ' Reached only if every statement succeeded; any exception skips the commit and goes
            ' to the rollback.
            _objTrans.Commit()
            _dbconn.Close()
            bSqlStatus = True
        Catch ex As Exception
            ' _objTrans is still Nothing if Open or BeginTransaction failed, so the rollback is
            ' guarded.
            If _objTrans IsNot Nothing Then _objTrans.Rollback()
            ' The log text includes the class name, method name, exception message and the request
            ' URL from HttpContext.Current, so these methods expect to run within a web request,
            ' as the Session reads above also do.
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bSqlStatus = False
        Finally
            ' Disposal runs on success and failure; disposing the connection also closes it when
            ' an exception left it open.
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
        Return bSqlStatus
    End Function


    ''' <summary>
    ''' Rewrites an existing entry and its nurse and doctor links in one transaction. The old links
    ''' are deleted first, the register row is updated, and the supplied links are inserted again,
    ''' so the lists passed in become the complete set. An empty list leaves the entry with no links
    ''' of that kind. Returns True after commit, or False after rollback and logging.
    ''' </summary>
    Public Function Update(ByVal _deliveryreg As DeliveryDto, ByVal _delregnurse As List(Of DelregNurseDto), ByVal _delregdoctr As List(Of DelregDoctorDto)) As Boolean
        Dim myAppSettings As New AppSettings
        Dim _objdbfunctions As ClassDbFunctions
        Dim _objTrans As OleDbTransaction
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        _objdbfunctions = New ClassDbFunctions
        Dim sSql As String = ""
        Dim bSqlStatus As Boolean
        Dim sSqlResult As String = ""
        Try
            _dbconn.ConnectionString = myAppSettings.GetConnectionString
            _dbconn.Open()
            _sqlcmd.Connection = _dbconn
            _objTrans = _dbconn.BeginTransaction
            _sqlcmd.Transaction = _objTrans

            _sqlcmd.Parameters.Clear()
            ' The old links are removed before the update. Re-inserting without this would
            ' duplicate every link that was already present.
            sSql = "delete from  DELREGNURSE where DRC_SLNO = " & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO)
            _sqlcmd.CommandText = sSql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            sSql = "delete from  DELREGDOCTOR where DRC_SLNO = " & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO)
            _sqlcmd.CommandText = sSql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            With _deliveryreg
                ' DRD_DATE and MH_CODE are not in the SET list, so they keep the values from Save.
                ' PT_NO, IP_NO and DO_CODE appear only in the WHERE clause and cannot be changed
                ' here.
                sSql = " UPDATE DELIVERYREGISTER SET "
                sSql = sSql & " DRC_DELTYPE=" & AddParameter(_sqlcmd, .DRC_DELTYPE) & ", "
                sSql = sSql & "DRC_ABNORMALTYPE=" & AddParameter(_sqlcmd, .DRC_ABNORMALTYPE) & ", "
                ' Uses the same date literal format as Save, so a delivery date round-trips
                ' unchanged.
                sSql = sSql & "DRD_DELIVERYDATE=to_date('" & .DRD_DELIVERYDATE.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),"
                sSql = sSql & "DRN_GRAVIDA=" & If(.DRN_GRAVIDA = "", "NULL", AddParameter(_sqlcmd, .DRN_GRAVIDA)) & ","
                sSql = sSql & "DRN_PARA=" & If(.DRN_PARA = "", "NULL", AddParameter(_sqlcmd, .DRN_PARA)) & ","
                sSql = sSql & "DRN_HB=" & If(.DRN_HB = "", "NULL", AddParameter(_sqlcmd, .DRN_HB)) & ","
                sSql = sSql & "DRN_TERMINWEEKS=" & If(.DRN_TERMINWEEKS = "", "NULL", AddParameter(_sqlcmd, .DRN_TERMINWEEKS)) & ","
                sSql = sSql & "DRD_EDD=" & IIf(.DRD_EDD = Nothing, "NULL", "to_date('" & .DRD_EDD.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy')") & ","
                sSql = sSql & "DRC_DELIVERYNOTES=" & AddParameter(_sqlcmd, Trim(.DRC_DELIVERYNOTES)) & ", "
                sSql = sSql & "DRN_FIRSTHOUR=" & If(.DRN_FIRSTHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_FIRSTHOUR)) & ","
                sSql = sSql & "DRN_FIRSTMIN=" & If(.DRN_FIRSTMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_FIRSTMIN)) & ","
                sSql = sSql & "DRN_SECHOUR=" & If(.DRN_SECHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_SECHOUR)) & ","
                sSql = sSql & "DRN_SECMIN=" & If(.DRN_SECMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_SECMIN)) & ","
                sSql = sSql & "DRN_THIRDHOUR=" & If(.DRN_THIRDHOUR = "", "NULL", AddParameter(_sqlcmd, .DRN_THIRDHOUR)) & ","
                sSql = sSql & "DRN_THIRDMIN=" & If(.DRN_THIRDMIN = "", "NULL", AddParameter(_sqlcmd, .DRN_THIRDMIN)) & ","
                sSql = sSql & "DRN_PLACENTAWT=" & If(.DRN_PLACENTAWT = "", "NULL", AddParameter(_sqlcmd, .DRN_PLACENTAWT)) & ","
                sSql = sSql & "DRC_PLACENTAUNIT=" & AddParameter(_sqlcmd, .DRC_PLACENTAUNIT) & ", "
                sSql = sSql & "DRN_CORDLENGTH=" & If(.DRN_CORDLENGTH = "", "NULL", AddParameter(_sqlcmd, .DRN_CORDLENGTH)) & ","
                sSql = sSql & "DRC_BLOODLOSS=" & AddParameter(_sqlcmd, Trim(.DRC_BLOODLOSS)) & " ,"
                sSql = sSql & "DRC_ANESTHTYPE=" & AddParameter(_sqlcmd, .DRC_ANESTHTYPE) & ","
                sSql = sSql & "DRC_BABYSEX=" & AddParameter(_sqlcmd, .DRC_BABYSEX) & ","
                sSql = sSql & "DRN_BABYWT=" & If(.DRN_BABYWT = "", "NULL", AddParameter(_sqlcmd, .DRN_BABYWT)) & ","
                sSql = sSql & "DRN_BABYHT=" & If(.DRN_BABYHT = "", "NULL", AddParameter(_sqlcmd, .DRN_BABYHT)) & ","
                sSql = sSql & "DRC_PDDOCODE=" & AddParameter(_sqlcmd, .DRC_PDDOCODE) & ", "
                sSql = sSql & "DRC_ALIVE=" & AddParameter(_sqlcmd, .DRC_ALIVE) & " ,"
                sSql = sSql & "DRC_STILLBIRTH=" & AddParameter(_sqlcmd, .DRC_STILLBIRTH) & ","
                sSql = sSql & "DRC_IUD=" & AddParameter(_sqlcmd, .DRC_IUD) & ","
                sSql = sSql & "DRN_APGARONE=" & If(.DRN_APGARONE = "", "NULL", AddParameter(_sqlcmd, .DRN_APGARONE)) & ","
                sSql = sSql & "DRN_APGARFIVE=" & If(.DRN_APGARFIVE = "", "NULL", AddParameter(_sqlcmd, .DRN_APGARFIVE)) & ","
                sSql = sSql & "DRN_CONDUCTEDDOCODE=" & AddParameter(_sqlcmd, .DRN_CONDUCTEDDOCODE) & ", "
                sSql = sSql & "DRC_UNIT=" & AddParameter(_sqlcmd, .DRC_UNIT) & ", "
                sSql = sSql & "DRC_COMPLICATION=" & AddParameter(_sqlcmd, Trim(.DRC_COMPLICATION)) & ", "
                ' Each update refreshes DRD_EDDATE to the database time and US_CODE to the current
                ' session user.
                sSql = sSql & "DRD_EDDATE=sysdate,"
                sSql = sSql & "DRC_ANESDOCODE=" & AddParameter(_sqlcmd, .DRC_ANESDOCODE) & ","
                sSql = sSql & "US_CODE=" & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("UserCode")))

                ' The WHERE parameters are added after all the SET parameters, matching the order
                ' in which their '?' marks appear in the text.
                sSql = sSql & " WHERE "
                sSql = sSql & " DRC_SLNO=" & AddParameter(_sqlcmd, .DRC_SLNO)
                sSql = sSql & " AND PT_NO=" & AddParameter(_sqlcmd, .PT_NO)
                sSql = sSql & " AND IP_NO=" & AddParameter(_sqlcmd, .IP_NO)
                sSql = sSql & " AND DO_CODE=" & AddParameter(_sqlcmd, .DO_CODE) & " "
            End With
            _sqlcmd.CommandText = sSql
            ' When the WHERE matches no row, the link inserts are skipped but the commit still
            ' runs, so the link deletions above are kept.
            If _sqlcmd.ExecuteNonQuery <> 0 Then
                If _delregnurse.Count > 0 Then
                    For Each _delregnursedtls As DelregNurseDto In _delregnurse
                        With _delregnursedtls
                            _sqlcmd.Parameters.Clear()
                            sSql = "       INSERT INTO DELREGNURSE(DRC_SLNO,NR_SLNO) "
                            sSql = sSql & " VALUES(" & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO) & ", " & AddParameter(_sqlcmd, _delregnursedtls.NR_SLNO) & ")"
                            _sqlcmd.CommandText = sSql
                            _sqlcmd.ExecuteNonQuery()
                        End With
                    Next
                End If


                If _delregdoctr.Count > 0 Then
                    For Each _delregdoctrdtls As DelregDoctorDto In _delregdoctr
                        With _delregdoctrdtls
                            _sqlcmd.Parameters.Clear()
                            sSql = "       INSERT INTO DELREGDOCTOR(DRC_SLNO,DO_CODE) "
                            sSql = sSql & " VALUES(" & AddParameter(_sqlcmd, _deliveryreg.DRC_SLNO) & ", " & AddParameter(_sqlcmd, _delregdoctrdtls.Docode) & ")"
                            _sqlcmd.CommandText = sSql
                            _sqlcmd.ExecuteNonQuery()
                        End With
                    Next
                End If

            End If
            _objTrans.Commit()
            _dbconn.Close()
            bSqlStatus = True
        Catch ex As Exception
            If _objTrans IsNot Nothing Then _objTrans.Rollback()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bSqlStatus = False
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
        Return bSqlStatus
    End Function

    ''' <summary>
    ''' Removes an entry's nurse links, doctor links and register row in one transaction. Returns
    ''' True even when no row had that serial, because the affected-row counts are not checked.
    ''' </summary>
    Public Function Delete(ByVal drslno As String) As Boolean
        Dim myAppSettings As New AppSettings
        Dim _objdbfunctions As ClassDbFunctions
        Dim _objTrans As OleDbTransaction
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        _objdbfunctions = New ClassDbFunctions
        Dim sSql As String = ""
        Dim bSqlStatus As Boolean
        Try
            _dbconn.ConnectionString = myAppSettings.GetConnectionString
            _dbconn.Open()
            _sqlcmd.Connection = _dbconn
            _objTrans = _dbconn.BeginTransaction
            _sqlcmd.Transaction = _objTrans
            _sqlcmd.Parameters.Clear()
            ' Link rows are removed before the register row, so no link is left referring to a
            ' deleted entry at any point in the transaction.
            sSql = "delete from  DELREGNURSE where DRC_SLNO = " & AddParameter(_sqlcmd, drslno)
            _sqlcmd.CommandText = sSql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            sSql = "delete from  DELREGDOCTOR where DRC_SLNO = " & AddParameter(_sqlcmd, drslno)
            _sqlcmd.CommandText = sSql
            _sqlcmd.ExecuteNonQuery()

            _sqlcmd.Parameters.Clear()
            sSql = "delete from  DELIVERYREGISTER where DRC_SLNO = " & AddParameter(_sqlcmd, drslno)
            _sqlcmd.CommandText = sSql
            _sqlcmd.ExecuteNonQuery()

            _objTrans.Commit()
            _dbconn.Close()
            bSqlStatus = True
        Catch ex As Exception
            If _objTrans IsNot Nothing Then _objTrans.Rollback()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            bSqlStatus = False
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
        Return bSqlStatus
    End Function

    ''' <summary>
    ''' Returns the register rows for one patient, admission and doctor, with descriptions of the
    ''' delivery type, unit and anesthesia type joined in. Returns an empty table when nothing
    ''' matches and Nothing when the query fails.
    ''' </summary>
    Public Function GetDeliveryDetails(ByVal docode As String, ByVal ipno As String, ByVal ptno As String) As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            _sSql = _sSql & " select   DRC_SLNO,PT_NO,IP_NO,DO_CODE,DRD_DATE,DRC_DELTYPE,DRC_ABNORMALTYPE,DRD_DELIVERYDATE, "
            _sSql = _sSql & " DRN_GRAVIDA,DRN_PARA,DRN_HB,DRN_TERMINWEEKS,DRD_EDD,DRC_DELIVERYNOTES,DRN_FIRSTHOUR,DRN_FIRSTMIN,DRN_SECHOUR,"
            _sSql = _sSql & "DRN_SECMIN,DRN_THIRDHOUR,DRN_THIRDMIN,DRN_PLACENTAWT,DRC_PLACENTAUNIT,DRN_CORDLENGTH,DRC_BLOODLOSS,DRC_ANESTHTYPE,"
            _sSql = _sSql & " DRC_BABYSEX,DRN_BABYWT,DRN_BABYHT,DRC_PDDOCODE,DRC_ALIVE,DRC_STILLBIRTH,DRC_IUD,DRN_APGARONE,DRN_APGARFIVE,DRN_CONDUCTEDDOCODE,"
            ' The correlated scalar subqueries return the unit description and the active
            ' anesthesia description. Each yields NULL when no row matches, and Oracle raises an
            ' error if more than one row matches.
            _sSql = _sSql & "  DRC_UNIT,DRC_COMPLICATION,DRC_ANESDOCODE,DTC_DESC,(select NVL(UTC_DESC,'')  from unit where UT_CODE=DRC_UNIT) UTC_DESC, "
            _sSql = _sSql & "  (select NVL(anc_desc,'') from anestype where AN_CODE= DRC_ANESTHTYPE and ANC_STATUS = 'Y') anc_desc "
            ' The Oracle (+) marks an outer join, so an entry whose abnormal type has no
            ' DELIVERYTYPEOB row is still returned, with a null DTC_DESC.
            _sSql = _sSql & "  from DELIVERYREGISTER,DELIVERYTYPEOB where DELIVERYREGISTER.DRC_ABNORMALTYPE=DELIVERYTYPEOB.DT_CODE(+) "
            ' Parameters are bound in the order ptno, ipno, docode, which follows the text and not
            ' the argument order of the method.
            _sSql = _sSql & "  and PT_NO=" & AddParameter(_sqlcmd, ptno) & " and IP_NO=" & AddParameter(_sqlcmd, ipno) & " and DO_CODE=" & AddParameter(_sqlcmd, docode)
            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists every nurse by name. The DRC_SLNO column holds drslno when that nurse is linked to the
    ''' entry and is null otherwise. For example, with two nurses and only the first linked, two
    ''' rows come back and only the first has DRC_SLNO filled, which lets the caller mark the
    ''' current selection.
    ''' </summary>
    Public Function GetNurseNames(ByVal drslno As String) As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            _sSql = "select NR_NAME,NURSE.NR_SLNO,(select DRC_SLNO from DELREGNURSE where NR_SLNO=NURSE.NR_SLNO and DRC_SLNO=" & AddParameter(_sqlcmd, drslno) & ") DRC_SLNO from NURSE order by NR_NAME"
            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active doctors of the session hospital whose speciality belongs to a department of
    ''' type G. As with GetNurseNames, DRC_SLNO is filled only for doctors already linked to entry
    ''' drslno.
    ''' </summary>
    Public Function GetDoctorNames(ByVal drslno As String) As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            ' The aliases DoCode and DocName are the column names callers see, and ORDER BY refers
            ' to DocName by its alias.
            _sSql = "  select VW_DOCTOR.DO_CODE DoCode,DOC_NAME DocName,"
            _sSql = _sSql & "  (select DRC_SLNO from DELREGDOCTOR where DO_CODE = VW_DOCTOR.DO_CODE and DRC_SLNO=" & AddParameter(_sqlcmd, drslno) & ") DRC_SLNO  "
            _sSql = _sSql & " from VW_DOCTOR,SPECIALITY,DEPARTMENT where "
            _sSql = _sSql & "     VW_DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
            _sSql = _sSql & "  AND SPECIALITY.DP_CODE =DEPARTMENT.DP_CODE(+) "
            ' This filter keeps only rows with a matching DEPARTMENT row of type G, so doctors
            ' whose speciality has no department are not listed.
            _sSql = _sSql & "  AND DEPARTMENT.DPC_DPTYPE='G' "
            _sSql = _sSql & " and MH_CODE =" & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("HoCode")))
            _sSql = _sSql & "  AND DOC_STATUS='Y'"

            _sSql = _sSql & "    ORDER BY DocName"
            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns active anesthesia types. When a filter is given, the filter is upper-cased and
    ''' wrapped in '%' by Oracle string concatenation for a substring match. For example, "gen"
    ''' becomes the pattern %GEN%. The column is compared as stored, without case folding.
    ''' </summary>
    Public Function GetAnesthesiaType(Optional ByVal sfilter As String = "") As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            _sSql = "select An_code,anc_desc  from anestype  where anc_status='Y'"
            If sfilter <> "" Then
                ' The filter is passed as a parameter, and the '%' wildcards are added in SQL
                ' around the placeholder.
                _sSql = _sSql & " and anc_desc like '%' || " & AddParameter(_sqlcmd, sfilter.ToUpper) & " || '%'  "
            End If
            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the active delivery types, with the same optional upper-cased
    ''' substring filter on dtc_desc as GetAnesthesiaType.
    ''' </summary>
    Public Function GetDeliveryType(Optional ByVal sfilter As String = "") As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            _sSql = "select * from DELIVERYTYPEOB where DTC_STATUS='Y' "
            If sfilter <> "" Then
                _sSql = _sSql & " and dtc_desc like '%' || " & AddParameter(_sqlcmd, sfilter.ToUpper) & " || '%'  "
            End If

            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns every column of the units belonging to the session hospital, with the same optional
    ''' upper-cased substring filter on utc_desc.
    ''' </summary>
    Public Function GetUnits(Optional ByVal sfilter As String = "") As DataTable
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _dt As New DataTable
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            ' The hospital parameter is added before the optional filter parameter, matching the
            ' order of their placeholders.
            _sSql = "SELECT * FROM unit where mh_code=" & AddParameter(_sqlcmd, CStr(HttpContext.Current.Session("HoCode"))) & " "
            If sfilter <> "" Then
                _sSql = _sSql & " and utc_desc like '%' || " & AddParameter(_sqlcmd, sfilter.ToUpper) & " || '%'  "
            End If
            _sqlcmd.CommandText = _sSql
            Using _sqlDr As OleDbDataReader = _sqlcmd.ExecuteReader
                _dt.Load(_sqlDr)
            End Using
            Return _dt
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the name of the active doctor with the given code. Returns Nothing when no active
    ''' doctor has that code, and also when the query fails.
    ''' </summary>
    Public Function GetdoctorNamebyid(ByVal docode As String) As String
        Dim _sqlcmd As New OleDbCommand
        Dim _dbconn As New OleDbConnection
        Dim _objAppSettings As New AppSettings
        Dim _sSql As String = ""
        Dim _sSqlresult As String = ""
        Dim _sSqlFiletr As String = ""
        Try
            _dbconn.ConnectionString = _objAppSettings.GetConnectionString
            _dbconn.Open()
            sClinicalUser = _objAppSettings.GetClinicalUser()
            _sqlcmd.Connection = _dbconn
            _sSql = "select DOC_NAME from VW_DOCTOR where DO_CODE=" & AddParameter(_sqlcmd, docode) & " and DOC_STATUS='Y' "

            _sqlcmd.CommandText = _sSql
            ' ExecuteScalar gives the first column of the first row, or Nothing when there are no
            ' rows. A DBNull name fails the implicit conversion to String and falls into the
            ' catch, which also returns Nothing.
            _sSqlresult = _sqlcmd.ExecuteScalar
            Return _sSqlresult
        Catch ex As Exception
            _objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                           System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _sqlcmd.Dispose()
            _dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds value as the next OleDb parameter and returns the "?" marker to splice into the SQL
    ''' text. The name is built from the count before the add: the third call after a Clear adds p2.
    ''' OleDb binds by position and ignores the name. A Nothing value becomes DBNull.Value so the
    ''' database receives NULL, and AddWithValue infers the parameter type from the runtime value.
    ''' </summary>
    Private Shared Function AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object) As String
        cmd.Parameters.AddWithValue("p" & cmd.Parameters.Count.ToString(), If(value, DBNull.Value))
        Return "?"
    End Function


End Class
