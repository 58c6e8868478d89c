' Reads and writes a doctor call roster and a log of individual doctor calls, using Oracle SQL
' sent through OleDb. Each save method opens its own connection and transaction and locks its
' table in exclusive mode. It numbers new rows as MAX+1, then either commits every row or rolls
' back, logs the error and rethrows it wrapped. Each read method runs one filtered query and loads
' the result into a DataTable; on error it logs and returns Nothing instead of throwing. Every
' query is scoped to the session value "HoCode", so each method needs a live HttpContext with a
' session.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no state between calls: each method creates, uses and disposes its own connection and
''' command. The methods can be called in any order and on any instance.
''' </summary>
Public Class NSDoctorCallSheduleDAL


    ''' <summary>
    ''' This function is used to save DoctorsSchedule Information into DB.
    ''' </summary>
    ''' <param name="_DoctorsSheduleList">List of DoctorsCalllist</param>
    ''' <param name="SheduleDate">Schedule Date</param>
    ''' <param name="DepCode">Department Code</param>
    ''' <param name="RepeatDays">Repeat for Days including for Present Date</param>
    Public Function SaveDoctorsCallShedule(ByVal _DoctorsSheduleList As List(Of NSDoctorCallSheduleDto), ByVal SheduleDate As Date, ByVal DepCode As String, ByVal RepeatDays As Integer) As Boolean
        ' AppSettings supplies the connection string and the error log writer used in the Catch
        ' block.
        Dim DMSettings As New AppSettings
        Dim Oleconn As New OleDb.OleDbConnection
        Dim OleCommand As New OleDb.OleDbCommand
        Dim RepeatCnt As Integer
        ' Starts as Nothing so the Catch block rolls back only if the transaction was actually
        ' begun.
        Dim OleTran As OleDbTransaction = Nothing
        Dim ExtFrmReqNo As Integer
        Dim sSql As String = ""
        Dim EndDate As Date
        Dim Sheduledatewise As Date
        Try


            Oleconn.ConnectionString = DMSettings.GetConnectionString
            Oleconn.Open()
            OleCommand.Connection = Oleconn
            OleTran = Oleconn.BeginTransaction
            OleCommand.Transaction = OleTran
            ' Saves run one at a time until commit, so the MAX(DCN_NO) below stays unique.
            OleCommand.CommandText = "LOCK TABLE DOCTORCALLSCHEDULE IN EXCLUSIVE MODE"
            OleCommand.ExecuteNonQuery()


            ' EndDate is RepeatDays after SheduleDate. For example, a start of the 10th with
            ' RepeatDays 2 gives the 12th, which is the last day the loop below fills.
            EndDate = DateAdd(DateInterval.Day, RepeatDays, SheduleDate)
            ' Clears the whole target range for this department and hospital before inserting.
            ' Saving the same range again replaces the roster instead of adding duplicates, and an
            ' empty list simply empties the range. If RepeatDays is negative, EndDate falls before
            ' the start, so nothing is deleted and the loop below never runs.
            sSql = " DELETE FROM DOCTORCALLSCHEDULE "
            sSql = sSql + "      WHERE DOCTORCALLSCHEDULE.DCC_DPCODE=? "
            ' Dates are written as literals with a fixed dd/MM/yyyy format and invariant culture,
            ' so the matching Oracle mask reads them back the same way whatever the server culture
            ' is. TO_DATE without a time part gives midnight, the same as the stored rows.
            sSql = sSql + "     AND DOCTORCALLSCHEDULE.DCD_DATE>=TO_DATE ('" + SheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') "
            sSql = sSql + "     AND DOCTORCALLSCHEDULE.DCD_DATE<=TO_DATE ('" + EndDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') And DOCTORCALLSCHEDULE.DCC_MHCODE = ? "

            OleCommand.CommandText = sSql
            OleCommand.Parameters.Clear()
            ' OleDb parameters are positional, so the order of these AddWithValue calls must match
            ' the order of the ? marks. Here that order is department first, then hospital.
            OleCommand.Parameters.AddWithValue("?", If(DepCode, ""))
            OleCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            OleCommand.ExecuteNonQuery()


            ' The loop runs RepeatDays + 1 times, with RepeatCnt from 0 to RepeatDays inclusive.
            ' Each day gets one row per list entry. For example, 2 doctors and RepeatDays 2
            ' produce 6 rows.
            For RepeatCnt = 0 To RepeatDays
                Sheduledatewise = SheduleDate.AddDays(RepeatCnt)
                For Each DoctorsShedule As NSDoctorCallSheduleDto In _DoctorsSheduleList

                    ' Takes the next number from the current maximum, or 1 if the table is empty.
                    ' The value is read again before every insert, so rows in one call number up
                    ' by one. For example, with a maximum of 41, the six rows above get 42 to 47.
                    sSql = "SELECT NVL(MAX(DCN_NO),0 ) + 1 DCN_NO  FROM DOCTORCALLSCHEDULE"

                    OleCommand.CommandText = sSql
                    ' The SELECT takes no parameters. Clearing here also drops the five parameters
                    ' left by the previous insert, so each insert starts from an empty list.
                    OleCommand.Parameters.Clear()
                    ExtFrmReqNo = CInt(OleCommand.ExecuteScalar)

                    sSql = " INSERT INTO DOCTORCALLSCHEDULE (DCN_NO, "
                    sSql += "                               DCD_DATE, "
                    sSql += "                               DCC_DOCODE, "
                    sSql += "                               DCC_DPCODE, "
                    sSql += "                               DCC_RANK, "
                    sSql += "                               DCC_USCODE, "
                    sSql += "                               DCC_EDDATE,DCC_MHCODE) "
                    ' The row number is inlined as an integer literal, and the date is the loop
                    ' day at midnight. DCC_EDDATE is filled with the server clock through sysdate
                    ' rather than a parameter.
                    sSql += "  values (" & ExtFrmReqNo & " ,TO_DATE ('" + Sheduledatewise.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy'),    "
                    sSql += "  ?,?,    "
                    sSql += "  ?, "
                    sSql += " ?,sysdate, ? )"
                    OleCommand.CommandText = sSql
                    ' These five values fill, in order, DCC_DOCODE, DCC_DPCODE, DCC_RANK,
                    ' DCC_USCODE and DCC_MHCODE. Null codes are stored as empty strings.
                    OleCommand.Parameters.AddWithValue("?", If(DoctorsShedule.DoCode, ""))
                    OleCommand.Parameters.AddWithValue("?", If(DepCode, ""))
                    OleCommand.Parameters.AddWithValue("?", DoctorsShedule.DocRank)
                    OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("UserCode")), ""))
                    OleCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
                    OleCommand.ExecuteNonQuery()

                Next
            Next
            ' Commits only after every day and doctor has been inserted. Any failure before this
            ' point leaves the deleted range and all inserts undone by the rollback below.
            OleTran.Commit()
            Oleconn.Close()
            Return True

        Catch ex As Exception
            ' After rolling back, the error is logged with the class, method and request URL. It
            ' is then rethrown wrapped, so callers see an exception rather than False. The
            ' function never returns False.
            If OleTran IsNot Nothing Then OleTran.Rollback()
            DMSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                       System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                       HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save NSDoctorsCallShedule", ex)

        Finally
            ' Runs on success and failure alike. Disposing the connection also closes it when an
            ' exception skipped the Close call above.
            OleCommand.Dispose()
            Oleconn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' This function is used to Get Doctor Shedule for Selected Department and Date 
    ''' </summary>
    ''' <param name="SheduleDate">Shedule Date</param>
    ''' <param name="DepartmentCode">Department Code</param>
    ''' <returns>This function returns Doctors shedule List</returns>
    Public Function GetDoctorShedule(ByVal SheduleDate As Date, ByVal DepartmentCode As String) As DataTable
        Dim DMSettings As New AppSettings
        Dim Oleconn As New OleDb.OleDbConnection
        Dim OleCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            Oleconn.ConnectionString = DMSettings.GetConnectionString
            Oleconn.Open()
            OleCommand.Connection = Oleconn
            ' Joins each roster row to its doctor to add the name and a contact string, sorted by
            ' DCC_RANK so the lowest rank comes first.
            sSql += "SELECT DCN_NO, "
            sSql += "          DCC_DOCODE DO_CODE, "
            sSql += "           DCC_RANK PRIORITY, "
            sSql += "       DCC_USCODE, "
            ' Joins phone and mobile with ", " and then trims commas and spaces from both ends. A
            ' missing phone with mobile 555 gives ", 555", which becomes "555". If both are
            ' missing, only ", " is left, which trims to nothing.
            sSql += " ltrim(rtrim(DOC_PHONE|| ', ' || DOC_MOBILE , ', '), ', ' ) AS Contact, "
            sSql += "       DCC_EDDATE,DOCTOR.DOC_NAME DOC_NAME"
            sSql += "  FROM Doctorcallschedule,doctor "
            sSql += "  where DOCTORCALLSCHEDULE.DCC_DOCODE=DOCTOR.DO_CODE "
            ' TRUNC drops any time part of DCD_DATE, so a row still matches its day even if it
            ' carries a time.
            sSql += "  AND TRUNC(DOCTORCALLSCHEDULE.DCD_DATE) =TO_DATE ('" + SheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') "
            sSql += " and DOCTORCALLSCHEDULE.DCC_DPCODE   =?"
            sSql += " and DOCTORCALLSCHEDULE.DCC_MHCODE   =?"
            sSql += " order by DCC_RANK "


            OleCommand.CommandText = sSql
            OleCommand.Parameters.AddWithValue("?", If(DepartmentCode, ""))
            ' The hospital code is read with CStr and defaulted to an empty string. A missing
            ' session value therefore matches no rows instead of throwing.
            OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))
            Using oleDataReader As OleDbDataReader = OleCommand.ExecuteReader
                dt.Load(oleDataReader)
            End Using

            Oleconn.Close()
            Return dt

        Catch ex As Exception
            DMSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                     System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                     HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than an empty table after logging, so callers must test for
            ' Nothing before using the result.
            Return Nothing
        Finally
            OleCommand.Dispose()
            Oleconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' This function is used to save DoctorsCallDetails into DB.
    ''' </summary>
    ''' <param name="_DoctorsCallDetails">Doctor Call Details </param>
    Public Function SaveDoctorsCallShedule(ByVal _DoctorsCallDetails As NSDoctorCallDetailsDto) As Boolean
        Dim DMSettings As New AppSettings
        Dim Oleconn As New OleDb.OleDbConnection
        Dim OleCommand As New OleDb.OleDbCommand
        Dim DoctorCallseq As Integer
        Dim OleTran As OleDbTransaction = Nothing
        Dim sSql As String = ""
        Try
            Oleconn.ConnectionString = DMSettings.GetConnectionString
            Oleconn.Open()
            OleCommand.Connection = Oleconn
            OleTran = Oleconn.BeginTransaction
            OleCommand.Transaction = OleTran
            ' Saves run one at a time until commit, so the MAX(DSN_NO) below stays unique.
            OleCommand.CommandText = "LOCK TABLE DOCTORCALLSCHEDULEDET IN EXCLUSIVE MODE"
            OleCommand.ExecuteNonQuery()


            ' Works like the roster numbering: the maximum DSN_NO plus one, or 1 if the table is
            ' empty. The exclusive lock above keeps it unique until commit. The column alias does
            ' not matter, because ExecuteScalar reads the first column.
            sSql = "SELECT NVL(MAX(DSN_NO),0 ) + 1 DCN_NO  FROM DOCTORCALLSCHEDULEDET"

            OleCommand.CommandText = sSql
            DoctorCallseq = CInt(OleCommand.ExecuteScalar)

            sSql = " INSERT INTO DOCTORCALLSCHEDULEDET (DSN_NO, "
            sSql += "                                   DSD_DATE, "
            sSql += "                                   DSD_CALLTIME, "
            sSql += "                                   DSC_CALLSTATUS, "
            sSql += "                                   DSC_DOCODE, "
            sSql += "                                   DSC_DPCODE, "
            sSql += "                                   DSC_PURPOSE,"
            sSql += "                                   DSC_CALLATTENDED,"
            sSql += "                                   PT_NO,"
            sSql += "                                   IP_NO,"
            sSql += "                                   VSC_SLNO,"
            sSql += "                                   DSC_USCODE, "
            sSql += "                                   DSC_MHCODE, "
            sSql += "                                   DSC_EDDATE) "
            ' DSD_DATE holds only the call day at midnight. GetDoctorCalldetails relies on this,
            ' because it compares DSD_DATE to a midnight date with no TRUNC.
            sSql += "  values (" & DoctorCallseq & " ,TO_DATE ('" + _DoctorsCallDetails.CallDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy'),    "
            ' The .NET pattern "hh:mm:ss tt" with invariant culture gives 12-hour time with an AM
            ' or PM suffix, which the Oracle mask HH:MI:SS AM reads. For example, 14:05:09 is
            ' written as 02:05:09 PM and stored back as 14:05:09.
            sSql += "  TO_DATE ('" + _DoctorsCallDetails.CallTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy HH:MI:SS AM'),     "
            ' There are ten ? marks, one for each column from DSC_CALLSTATUS through DSC_MHCODE.
            ' The ten parameters below must be added in exactly that column order.
            sSql += "  ?,?,    "
            sSql += "  ?, "
            sSql += "  ?,"
            sSql += "  ?,"
            sSql += "  ?,"
            sSql += "  ?,"
            sSql += "  ?,"
            sSql += " ?,"
            sSql += " ?,"
            sSql += "sysdate )   "
            OleCommand.CommandText = sSql
            OleCommand.Parameters.Clear()
            ' The status is trimmed and upper-cased before it is stored. GetDoctorCallStatus
            ' upper-cases its search prefix to match. A Nothing CallStatus throws here, which
            ' rolls back and rethrows.
            OleCommand.Parameters.AddWithValue("?", _DoctorsCallDetails.CallStatus.Trim.ToUpper)
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.DoCode, ""))
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.DepCode, ""))
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.CallPurpose, ""))
            ' IsCallAttended is stored as given, with an empty string when it is null. The read
            ' query shows a null value as 'N'.
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.IsCallAttended, ""))
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.PatientNo, ""))
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.IPNo, ""))
            OleCommand.Parameters.AddWithValue("?", If(_DoctorsCallDetails.VisitNo, ""))
            OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("UserCode")), ""))
            OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))
            OleCommand.ExecuteNonQuery()

            OleTran.Commit()
            Oleconn.Close()
            Return True

        Catch ex As Exception
            If OleTran IsNot Nothing Then OleTran.Rollback()
            DMSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                  System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                  HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save NSDoctorsCallDetails", ex)

        Finally
            OleCommand.Dispose()
            Oleconn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' This function is used to Get Doctor Call Details for Selected Doctor and Date 
    ''' </summary>
    ''' <param name="SheduleDate">Shedule Date</param>
    ''' <param name="DepartmentCode">Department Code</param>
    ''' <returns>This function returns Doctors CallList</returns>
    Public Function GetDoctorCalldetails(ByVal SheduleDate As Date, ByVal DepartmentCode As String, ByVal DoctorCode As String, ByVal PTNO As String, Optional ByVal IPNO As String = "", Optional ByVal Visit As String = "", Optional ByVal CFrom As String = "") As DataTable
        Dim DMSettings As New AppSettings
        Dim Oleconn As New OleDb.OleDbConnection
        Dim OleCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            Oleconn.ConnectionString = DMSettings.GetConnectionString
            Oleconn.Open()
            OleCommand.Connection = Oleconn
            ' NVL reports calls with no attended flag as 'N', and the result is sorted by call
            ' time.
            sSql = " SELECT DSN_NO, "
            sSql += "       DSD_DATE, "
            sSql += "       DSD_CALLTIME, "
            sSql += "       DSC_CALLSTATUS, "
            sSql += "       DSC_PURPOSE, "
            sSql += "       NVL(DSC_CALLATTENDED,'N') DSC_CALLATTENDED "
            sSql += "  FROM DOCTORCALLSCHEDULEDET "
            sSql += " WHERE     DSD_DATE = TO_DATE ('" + SheduleDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy') "
            sSql += "       AND DSC_DOCODE = ? "
            ' Each parameter is added right after its ? is appended, so the positional order stays
            ' correct even though the final filter depends on CFrom.
            OleCommand.Parameters.AddWithValue("?", If(DoctorCode, ""))
            sSql += "       AND DSC_DPCODE = ? "
            OleCommand.Parameters.AddWithValue("?", If(DepartmentCode, ""))
            sSql += "       AND PT_NO = ?"
            OleCommand.Parameters.AddWithValue("?", If(PTNO, ""))
            sSql += "       AND DSC_MHCODE = ?"
            OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))

            ' Only the exact value "NS" filters by inpatient number. Any other value, including
            ' the default empty string, filters by visit number instead. Only one of IPNO and
            ' Visit is ever used.
            If CFrom = "NS" Then
                sSql += "       AND IP_NO = ?"
                OleCommand.Parameters.AddWithValue("?", If(IPNO, ""))
            Else
                sSql += "       AND VSC_SLNO = ?"
                OleCommand.Parameters.AddWithValue("?", If(Visit, ""))
            End If

            sSql += " ORDER BY DSD_CALLTIME "


            OleCommand.CommandText = sSql
            Using oleDataReader As OleDbDataReader = OleCommand.ExecuteReader
                dt.Load(oleDataReader)
            End Using

            Oleconn.Close()
            Return dt

        Catch ex As Exception
            DMSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                     System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                     HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As with the other reads, a failure is logged and Nothing is returned, and no
            ' exception reaches the caller.
            Return Nothing
        Finally
            OleCommand.Dispose()
            Oleconn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' This function is used to Get the distinct Doctor CallStatus values of the current hospital
    ''' </summary>
    ''' <param name="sWord">Beginning of the call status to search for</param>
    ''' <returns>This function returns Doctors CallStatus</returns>
    Public Function GetDoctorCallStatus(ByVal sWord As String) As DataTable
        Dim DMSettings As New AppSettings
        Dim Oleconn As New OleDb.OleDbConnection
        Dim OleCommand As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            Oleconn.ConnectionString = DMSettings.GetConnectionString
            Oleconn.Open()
            OleCommand.Connection = Oleconn
            ' DISTINCT returns each status once, limited to the session hospital, and the result
            ' is sorted by the alias CALLSTATUS.
            sSql = " SELECT DISTINCT (DSC_CALLSTATUS) CALLSTATUS "
            sSql += "  FROM DOCTORCALLSCHEDULEDET "
            sSql += "     WHERE DSC_MHCODE = ?"
            OleCommand.Parameters.AddWithValue("?", If(CStr(System.Web.HttpContext.Current.Session("HoCode")), ""))
            ' An empty sWord, or Nothing, which VB compares as equal to "", skips the filter and
            ' returns every status for the hospital.
            If sWord <> "" Then
                sSql += " AND DSC_CALLSTATUS LIKE ? "
                ' Builds a prefix match: "pen" becomes "PEN%" and matches the upper-cased stored
                ' statuses. Single quotes are removed first. A % or _ inside sWord still acts as
                ' an Oracle LIKE wildcard.
                OleCommand.Parameters.AddWithValue("?", sWord.Trim.ToUpper.Replace("'", "") + "%")
            End If
            sSql += " ORDER BY CALLSTATUS "
            OleCommand.CommandText = sSql
            Using oleDataReader As OleDbDataReader = OleCommand.ExecuteReader
                dt.Load(oleDataReader)
            End Using
            Oleconn.Close()
            Return dt
        Catch ex As Exception
            DMSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                 System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & _
                 HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            OleCommand.Dispose()
            Oleconn.Dispose()
        End Try

    End Function

End Class
