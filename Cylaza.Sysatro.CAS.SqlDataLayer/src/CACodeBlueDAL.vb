' Saves and reads code blue call records kept in a master table and an ordered detail table on an
' Oracle database reached through OLE DB. SaveCodeBlueCall takes the session's master record and
' its list of detail rows. Inside one transaction it inserts, updates or soft-cancels each one
' according to its IsSaved, IsEdited and IsRemoved flags, and it cancels the master once no active
' detail remains. The two read methods load either the master rows of one patient visit, or the
' joined master and detail rows of one serial number, into DataTables. Saving reads the hospital
' and user codes from the ASP.NET session, and every method's error log reads the current request
' URL, so each call needs a current HttpContext.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Web
''' <summary>
''' Holds no state: each method opens and disposes its own connection and command.
''' </summary>
Public Class CACodeBlueDAL

    ''' <summary>
    ''' Save New/Existing CodeBlue Details
    ''' </summary>
    ''' <param name="_Dtdata">Current Session Data related with CodeBlue</param>
    ''' <param name="_Codebluelist">CollectionData</param>
    Public Function SaveCodeBlueCall(_Dtdata As CACodeBlueDto, ByVal _Codebluelist As List(Of CACodeBlueDetDto)) As Boolean
        Dim sSql As String = ""
        Dim _CoreAppSettings As New AppSettings
        Dim _OleDbConnection As New OleDbConnection
        Dim _OleDbCommand As New OleDbCommand
        ' Starts as Nothing and is set only after the connection opens, which is why the Catch
        ' block tests it before rolling back.
        Dim _OleDbTransaction As OleDbTransaction
        ' Master serial number, filled only when a new master is inserted; otherwise it is taken
        ' from _Dtdata.CBC_SLNO inside the detail loop.
        Dim dbSLno As String = ""
        Dim nextserialNo As String = ""
        Try
            'Open Connection
            _OleDbConnection.ConnectionString = _CoreAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' Every statement below shares this transaction, so a master insert and its detail
            ' rows are committed together or rolled back together if any statement throws.
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction
            Dim objcodeblue As CACodeBlueDto
            objcodeblue = _Dtdata
            'check it is a new record or existing one
            If Not objcodeblue.IsSaved Then

                'INSERTING
                'get new code using DR
                sSql = "select  F_CODEBLUECALLMAST (" & Today.Year & ", ?) from dual"

                ' The database function gets the current year as a literal from the server clock
                ' and the hospital code as its one positional parameter; its scalar result is
                ' taken as the next master serial number.
                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                ' OLE DB binds ? placeholders by position, not by name, so the order of the
                ' AddWithValue calls must match the placeholders and the names are labels only.
                ' Appending an empty string turns a missing session value into an empty string
                ' instead of Nothing.
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("hoCode") & "")
                Dim SlnoResult As Object = _OleDbCommand.ExecuteScalar()
                dbSLno = IIf(IsDBNull(SlnoResult), "", SlnoResult)

                ' Fallback when the function returns NULL or an empty string: hospital code, then
                ' the two-digit year, then 000001. For hospital code H1 and a year ending in 25
                ' this gives H125000001.
                If String.IsNullOrEmpty(dbSLno) Then
                    dbSLno = HttpContext.Current.Session("hoCode") & Right(Today.Year, 2) & "000001"
                End If

                ' A new master is written with CBC_CANCEL 'N' and CBD_EDITDATE from the database
                ' clock; the remaining values are bound in column order, and the called date is
                ' passed as text for TO_DATE.
                sSql = " INSERT INTO CODEBLUECALLMAST ( "
                sSql += " CBC_SLNO,  "
                sSql += "PT_NO ,         "
                sSql += "VSC_SLNO,     "
                sSql += "DO_CODE,       "
                sSql += "CBD_CALLEDDATE ,     "
                sSql += "CBC_CALLEDPERSON ,             "
                sSql += "CBC_CALLEDREASON ,           "
                sSql += "CBD_EDITDATE  ,              "
                sSql += "US_CODE,                "
                sSql += "MH_CODE,CBC_CANCEL ) "

                sSql += "     VALUES (?, "
                sSql += "                         ?, "
                sSql += "                         ?, "
                sSql += "                         ?, "
                sSql += "                         TO_DATE(?,'dd/MM/yy hh12:mi AM'),"
                sSql += "                         ?, "
                sSql += "                         ?, "
                sSql += "                            sysdate, "
                sSql += "                         ?, "
                sSql += "                         ?,'N') "

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", dbSLno & "")
                _OleDbCommand.Parameters.AddWithValue("PT_NO", objcodeblue.PT_NO & "")
                _OleDbCommand.Parameters.AddWithValue("VSC_SLNO", objcodeblue.VSC_SLNO & "")
                _OleDbCommand.Parameters.AddWithValue("DO_CODE", objcodeblue.DO_CODE & "")
                ' Formatting with the invariant culture keeps the digits and the AM/PM marker
                ' independent of the server locale. Day 5 of month 3 at 2:30 in the afternoon
                ' becomes 05/03/, then the four-digit year, then 02:30 PM, with day before month
                ' as the TO_DATE mask expects.
                _OleDbCommand.Parameters.AddWithValue("CBD_CALLEDDATE", objcodeblue.CBD_CALLEDDATE.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                _OleDbCommand.Parameters.AddWithValue("CBC_CALLEDPERSON", objcodeblue.CBC_CALLEDPERSON & "")
                _OleDbCommand.Parameters.AddWithValue("CBC_CALLEDREASON", objcodeblue.CBC_CALLEDREASON & "")
                _OleDbCommand.Parameters.AddWithValue("US_CODE", HttpContext.Current.Session("UserCode") & "")
                _OleDbCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("hoCode") & "")
                _OleDbCommand.ExecuteNonQuery()
            End If
            'check it is a existing record and edited
            If (objcodeblue.IsEdited) Then
                'UPDATE
                sSql = " UPDATE CODEBLUECALLMAST SET "
                ' This check is separate from the insert check, not an Else, so a record flagged
                ' both unsaved and edited is inserted and then updated in the same transaction.
                ' The update matches on the DTO's own CBC_SLNO and rewrites only the called date,
                ' person, reason, editing user and edit time.
                sSql += "CBD_CALLEDDATE=TO_DATE(?,'dd/MM/yy hh12:mi AM') , "
                sSql += "CBC_CALLEDPERSON=?,   "
                sSql += "CBC_CALLEDREASON= ?, "
                sSql += "CBD_EDITDATE= sysdate,   "
                sSql += "US_CODE=? "
                sSql += "where CBC_SLNO= ? "

                _OleDbCommand.CommandText = sSql
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.Parameters.AddWithValue("CBD_CALLEDDATE", objcodeblue.CBD_CALLEDDATE.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                _OleDbCommand.Parameters.AddWithValue("CBC_CALLEDPERSON", objcodeblue.CBC_CALLEDPERSON & "")
                _OleDbCommand.Parameters.AddWithValue("CBC_CALLEDREASON", objcodeblue.CBC_CALLEDREASON & "")
                _OleDbCommand.Parameters.AddWithValue("US_CODE", HttpContext.Current.Session("UserCode") & "")
                ' CBC_SLNO is bound last because its placeholder is the last one, in the WHERE
                ' clause.
                _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", objcodeblue.CBC_SLNO & "")
                _OleDbCommand.ExecuteNonQuery()
            End If

            objcodeblue = Nothing
            'check for  detail deleted records  from db
            For Each objCaCode As CACodeBlueDetDto In _Codebluelist
                ' Resolved inside the loop, so an empty detail list leaves dbSLno as it was. For
                ' an already-saved master no number was generated, so inserted details use the
                ' stored serial number.
                If dbSLno = "" Then
                    dbSLno = _Dtdata.CBC_SLNO
                End If
                'checking weather its a New  item in collection data
                If Not objCaCode.IsSaved Then
                    'This Code Work under Inserted Method
                    'INSERTING detail DATA
                    sSql = " INSERT INTO CODEBLUECALLDETL ( "
                    ' Detail rows are identified by master serial number plus CBN_ORDER. The order
                    ' value is written into the SQL text rather than bound, so only seven
                    ' parameters follow, and new rows start with CBC_CANCEL 'N'.
                    sSql += " CBC_SLNO,              "
                    sSql += "CBN_ORDER ,              "
                    sSql += "DP_CODE ,                "
                    sSql += "CBC_ATTENDTYPE,          "
                    sSql += "CBC_ATTENDDOCODE,        "
                    sSql += "CBC_ATTENDNRSLNO,        "
                    sSql += "CBD_ATTENDTIME ,         "
                    sSql += "CBC_ATTENDPERSON,CBC_CANCEL   )   "

                    sSql += "     VALUES (?, "
                    sSql += "             " & objCaCode.CBN_ORDER & ", "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "             ?, "
                    sSql += "            TO_DATE(?,'dd/MM/yy hh12:mi AM'),"
                    sSql += "            ?,'N') "

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    ' Uses dbSLno, the master serial resolved above, so the details of a freshly
                    ' inserted master attach to the number that was just generated.
                    _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", dbSLno & "")
                    _OleDbCommand.Parameters.AddWithValue("DP_CODE", objCaCode.DP_CODE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDTYPE", objCaCode.CBC_ATTENDTYPE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDDOCODE", objCaCode.CBC_ATTENDDOCODE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDNRSLNO", objCaCode.CBC_ATTENDNRSLNO & "")
                    _OleDbCommand.Parameters.AddWithValue("CBD_ATTENDTIME", objCaCode.CBD_ATTENDTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDPERSON", objCaCode.CBC_ATTENDPERSON & "")
                    _OleDbCommand.ExecuteNonQuery()
                End If
                'checking weather its a existing item and Updated in collection data
                If (objCaCode.IsEdited) Then
                    ' An edited detail is matched by the DTO's own CBC_SLNO and CBN_ORDER; the
                    ' master serial resolved above is not used here.
                    sSql = " UPDATE CODEBLUECALLDETL SET "
                    sSql += "DP_CODE=? , "
                    sSql += "CBC_ATTENDTYPE=?, "
                    sSql += "CBC_ATTENDDOCODE=?,  "
                    sSql += "CBC_ATTENDNRSLNO=?,  "
                    sSql += "CBD_ATTENDTIME=TO_DATE(?,'dd/MM/yy hh12:mi AM'),  "
                    sSql += "CBC_ATTENDPERSON= ? " & _
                            " where CBC_SLNO= ? and CBN_ORDER=" & objCaCode.CBN_ORDER & " "

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("DP_CODE", objCaCode.DP_CODE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDTYPE", objCaCode.CBC_ATTENDTYPE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDDOCODE", objCaCode.CBC_ATTENDDOCODE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDNRSLNO", objCaCode.CBC_ATTENDNRSLNO & "")
                    _OleDbCommand.Parameters.AddWithValue("CBD_ATTENDTIME", objCaCode.CBD_ATTENDTIME.ToString("dd/MM/yyyy hh:mm tt", System.Globalization.CultureInfo.InvariantCulture))
                    _OleDbCommand.Parameters.AddWithValue("CBC_ATTENDPERSON", objCaCode.CBC_ATTENDPERSON & "")
                    ' Bound last to fill the ? in the WHERE clause, since CBN_ORDER is already
                    ' part of the text.
                    _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", objCaCode.CBC_SLNO & "")
                    _OleDbCommand.ExecuteNonQuery()
                End If
                'checking weather its a existing item and Removed from collection data
                If objCaCode.IsRemoved Then
                    ' Removal is a soft cancel: the row stays with CBC_CANCEL 'Y' and the
                    ' cancelling user's code, and the read methods, which filter on CBC_CANCEL
                    ' 'N', stop returning it.
                    sSql = " UPDATE CODEBLUECALLDETL SET "
                    sSql += "CBC_CANCEL='Y' , "
                    sSql += "CBC_CANCELUSCODE=? " & _
                            " where CBC_SLNO= ? and CBN_ORDER=" & objCaCode.CBN_ORDER & " "

                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("CBC_CANCELUSCODE", objCaCode.CBC_CANCELUSCODE & "")
                    _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", objCaCode.CBC_SLNO & "")

                    _OleDbCommand.ExecuteNonQuery()
                    ''DELETE IF ALL 0 ITEM at MastTable 
                    sSql = "SELECT COUNT(*) FROM CODEBLUECALLDETL WHERE CBC_SLNO= ? AND CBC_CANCEL = 'N'"
                    ' After each cancel, the master's remaining active details are counted inside
                    ' the same transaction, so the count already reflects the cancel just made.
                    _OleDbCommand.CommandText = sSql
                    _OleDbCommand.Parameters.Clear()
                    _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", _Dtdata.CBC_SLNO & "")
                    Dim cnt As Integer = Convert.ToInt32(_OleDbCommand.ExecuteScalar)
                    ' With no active detail left, the master itself is cancelled. For a master
                    ' with two active details, removing one leaves a count of 1 and the master
                    ' stays; removing the second gives 0 and the master gets CBC_CANCEL 'Y'.
                    If cnt < 1 Then
                        sSql = "UPDATE CODEBLUECALLMAST SET CBC_CANCEL = 'Y', "

                        sSql += " CBD_EDITDATE= sysdate,   "
                        sSql += " US_CODE=?"
                        sSql += " WHERE CBC_SLNO= ?"
                        _OleDbCommand.CommandText = sSql
                        _OleDbCommand.Parameters.Clear()
                        _OleDbCommand.Parameters.AddWithValue("US_CODE", HttpContext.Current.Session("UserCode") & "")
                        _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", _Dtdata.CBC_SLNO & "")
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                End If

            Next

            ' Reached only after every statement has run; this is the one path that returns True,
            ' because any failure leaves through the Catch block by throwing.
            _OleDbTransaction.Commit()
            'Close the Connection
            _OleDbConnection.Close()
            SaveCodeBlueCall = True
        Catch ex As Exception
            ' Rolls back every statement run so far, including a master insert whose details
            ' failed. It then logs the method name, message and request URL and rethrows the error
            ' wrapped, so callers see an exception and never a False result.
            If _OleDbTransaction IsNot Nothing Then
                If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            End If
            _CoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save CodeBlue ", ex)
        Finally
            ' Runs on both success and failure; disposing the connection also releases it when an
            ' exception skipped the Close above.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' getting code blue data by patientno and visit no
    ''' </summary>
    Public Function GetCodeBlueDataByPatientNoandVscSlNo(ByVal _PtNo As String, _VscSlNo As String) As DataTable
        Dim _CoreAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _CoreAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' Both ROW_NUMBER columns give the same 1-based sequence ordered by called date, so
            ' the earliest call of the visit is row 1. Only masters with CBC_CANCEL 'N' are
            ' returned.
            sSql = " SELECT ROW_NUMBER() OVER (ORDER BY CBD_CALLEDDATE ASC) AS SlNo,ROW_NUMBER() OVER (ORDER BY CBD_CALLEDDATE ASC) AS ItemSlno,CODEBLUECALLMAST.*"
            sSql += "   FROM CODEBLUECALLMAST "
            sSql += "   WHERE     PT_NO = ? "
            sSql += "   AND VSC_SLNO = ? "
            sSql += "   AND CBC_CANCEL = 'N' "
            sSql += "ORDER BY CODEBLUECALLMAST.CBD_CALLEDDATE "

            _OleDbCommand.CommandText = sSql
            ' Bound in the order PT_NO, then VSC_SLNO, to match the two placeholders.
            _OleDbCommand.Parameters.AddWithValue("PT_NO", _PtNo & "")
            _OleDbCommand.Parameters.AddWithValue("VSC_SLNO", _VscSlNo & "")
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader

                'Avoid using a full sized Data set,, as it grows the memory usage of the system
                'Data set stores the values in memory, so the memory usage will double
                dt.Load(rdr)
            End Using

            Return dt
        Catch ex As Exception

            _CoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike saving, a read failure is logged and reported as Nothing instead of thrown,
            ' so callers must check for Nothing before using the table.
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' getting code blue detail data by codeblueno
    ''' </summary>
    Public Function GetCodeBlueDataByCodeBlueSlNo(_CodeBlueNo As String) As DataTable
        Dim _CoreAppSettings As New AppSettings
        Dim dt As New DataTable
        Dim _OleDbCommand As New OleDbCommand
        Dim _OleDbConnection As New OleDbConnection
        Dim sSql As String = ""
        Try
            _OleDbConnection.ConnectionString = _CoreAppSettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection

            ' Joins each detail to its master, so every row repeats all the master columns next to
            ' the detail columns; numbering follows CBN_ORDER.
            sSql = " SELECT ROW_NUMBER() OVER (ORDER BY CODEBLUECALLDETL.CBN_ORDER ASC) AS SlNo,ROW_NUMBER() OVER (ORDER BY CODEBLUECALLDETL.CBN_ORDER ASC) AS ItemSlno,CODEBLUECALLMAST.*, "
            sSql += "         CODEBLUECALLDETL.*, "
            ' The attend time comes back as 12-hour text such as 02:30 PM, which fits the
            ' eight-character cast.
            sSql += "        CAST(to_char(CODEBLUECALLDETL.CBD_ATTENDTIME, 'hh12:mi AM') as varchar(8)) as AttendTime, "
            ' Department, doctor and nurse names come from correlated lookups wrapped in NVL, so a
            ' detail whose code has no match still appears.
            sSql += "  NVL((SELECT DEPARTMENT.DPC_DESC "
            sSql += "            FROM department "
            sSql += "           WHERE department.dp_code = CODEBLUECALLDETL.DP_CODE),'') "
            sSql += "            AS department, "
            sSql += "        NVL((SELECT DOCTOR.DOC_NAME "
            sSql += "            FROM doctor "
            sSql += "         WHERE doctor.do_code = CODEBLUECALLDETL.CBC_ATTENDDOCODE),'') "
            sSql += "           AS doctorName, "
            sSql += "      NVL((SELECT NURSE.NR_NAME "
            sSql += "            FROM nurse "
            sSql += "           WHERE NURSE.NR_SLNO = CODEBLUECALLDETL.CBC_ATTENDNRSLNO),'') "
            ' The constant flag columns give every row Saved 1, Removed 0 and Edited 0, as an
            ' initial state for the caller.
            sSql += "         AS NurseName, 1 as Saved,0 as Removed,0 as Edited"
            sSql += "    FROM CODEBLUECALLMAST, CODEBLUECALLDETL "
            sSql += "  WHERE CODEBLUECALLDETL.CBC_SLNO=? "
            ' Only the detail's cancel flag is tested here; the master columns come through
            ' whatever their own cancel flag is.
            sSql += "         AND CODEBLUECALLDETL.CBC_CANCEL = 'N' "
            sSql += "         AND CODEBLUECALLMAST.CBC_SLNO = CODEBLUECALLDETL.CBC_SLNO "
            sSql += "ORDER BY CODEBLUECALLDETL.CBN_ORDER "

            _OleDbCommand.CommandText = sSql
            _OleDbCommand.Parameters.AddWithValue("CBC_SLNO", _CodeBlueNo & "")
            Using rdr As OleDbDataReader = _OleDbCommand.ExecuteReader

                'Avoid using a full sized Data set,, as it grows the memory usage of the system
                'Data set stores the values in memory, so the memory usage will double
                dt.Load(rdr)
            End Using

            Return dt
        Catch ex As Exception

            _CoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other read method, a failure returns Nothing after it is logged.
            Return Nothing

        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


End Class
