' Reads dialysis appointments, visits, staff and master lookups from the database over OLE DB
' using Oracle-dialect SQL, and cancels visits with their bookings in one transaction. Each method
' opens its own connection from AppSettings.GetConnectionString, runs its statement or statements,
' and disposes the command and connection in Finally, so calls share no connection state. Read
' methods load the reader into a DataTable. On failure, every read method except
' GetDialysisCountInhouse logs through SaveTextToFile and returns Nothing; GetDialysisCountInhouse
' logs and rethrows, and CancelDialysisSchedule returns False. Values are bound to ? placeholders,
' which OLE DB fills by position in the order the parameters are added.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.IO
Imports System.Web

Partial Public Class DialysisDAL

    ''' <summary>
    ''' Counts the patient's DIALYSISVISIT rows whose DVC_STATUS is 'C'. A Nothing patient number is
    ''' bound as an empty string instead of a null object.
    ''' </summary>
    Public Function GetDialysisCountInhouse(ByVal Patientno As String) As Integer
        Dim _AppSettings As New AppSettings
        Dim _Sql As String = ""
        Dim _dt As New DataTable
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute
            _Sql = " SELECT COUNT (*) INCOUNT "
            _Sql &= "  FROM DIALYSISVISIT "
            _Sql &= " WHERE PT_NO = ? AND DVC_STATUS = 'C' "
            CmdToExecute.CommandText = _Sql
            CmdToExecute.Parameters.AddWithValue("PT_NO", If(Patientno, ""))
            Dim _Count As Integer
            ' COUNT(*) always returns exactly one row, so ExecuteScalar never gives Nothing here.
            ' The returned numeric object is converted implicitly to Integer on assignment.
            _Count = CmdToExecute.ExecuteScalar()
            CnToExecute.Close()
            Return _Count
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rethrows after logging, with the original stack trace kept. Callers therefore get an
            ' exception, never a silent zero, when the count fails.
            Throw
        Finally
            ' Close runs again on the success path after the Close in Try. Closing a connection
            ' that is already closed has no effect, so both paths end with the connection closed
            ' before it is disposed.
            CnToExecute.Close()
            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the active rows of HEPARIZATIONTYPES (HTC_STATUS 'Y') as code and description, sorted
    ''' by code.
    ''' </summary>
    Public Function GetHeparinTypes() As DataTable

        Dim _AppSettings As New AppSettings, _Sql As String = "", dt As New DataTable
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute
            _Sql = " SELECT HTC_CODE, HTC_DECRIPTION "
            _Sql &= "    FROM HEPARIZATIONTYPES "
            _Sql &= "   WHERE HTC_STATUS = 'Y' "
            _Sql &= "ORDER BY HTC_CODE "

            CmdToExecute.CommandText = _Sql
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using

            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            CnToExecute.Close()
            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns the same booking columns as the single-appointment reader, in date and start-time
    ''' order, plus the start and end times as HHMM integers. An empty _Filter returns every
    ''' booking.
    ''' </summary>
    Public Function GetAppinmentDt(Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim dt As DataTable = New DataTable

        Dim _Sql As String = ""
        Dim _desc As String = ""
        Dim _Count As Integer = 0
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            _Sql = " SELECT DBN_SLNO,"
            _Sql &= "        DIALYSISBOOKING.EQ_CODE,"
            _Sql &= "        DIALYSISBOOKING.EQ_TYPE_CODE,"
            _Sql &= "        DBC_REFDOCODE,"
            _Sql &= "        RD_CODE,"
            _Sql &= "        PT_NO,"
            _Sql &= "        SA_CODE,"
            _Sql &= "        DBC_PTNAME,"
            _Sql &= "        DBC_PTADD1,"
            _Sql &= "        DBC_PTADD2,"
            _Sql &= "        DBC_PTMOBILE,"
            _Sql &= "        DBC_PTEMAIL,"
            _Sql &= "        DBC_PTSEX,"
            _Sql &= "        DBC_PTPREFIX,"
            _Sql &= "        DBD_PTDOB,"
            _Sql &= "        DBN_PTDAYAGE,"
            _Sql &= "        DBN_PTMONTHAGE,"
            _Sql &= "        DBN_PTYEARAGE,"
            _Sql &= "        DBC_REMARKS,"
            _Sql &= "        DBC_CONFIRM,"
            _Sql &= "        DBC_CONFIRMREMARKS,"
            _Sql &= "        DBC_RDNOTES,"
            _Sql &= "        DBD_BOOKDATE,"
            _Sql &= "        DBD_BOOKFRMTIME,"
            _Sql &= "        DBD_BOOKTOTIME,"
            ' The status column comes back under the alias BOOK_STATUS, so code reading this table
            ' must use that name, not DBC_BOOKSTATUS.
            _Sql &= "        DBC_BOOKSTATUS as BOOK_STATUS,"
            _Sql &= "        DBC_BOOKCANCEL,"
            _Sql &= "        DBC_ISDNA,"
            _Sql &= "        DBD_COMPLETEDTIME,"
            _Sql &= "        DBD_ARRIVEDTIME,"
            _Sql &= "        DV_SLNO,"
            _Sql &= "        RH_CODE,"
            _Sql &= "        DBD_ENTDATE,"
            _Sql &= "        DBD_EDITDATE,"
            _Sql &= "       DIALYSISBOOKING. US_CODE,"
            _Sql &= "        DBC_MARK,"
            _Sql &= "        IP_NO,"
            _Sql &= "        DBC_EMERGENCYMARK,"
            _Sql &= "        DBD_ADVEDDATE,"
            _Sql &= "        DBC_PROCCOMPLETEREMARKS,"
            _Sql &= "        EQ_NAME,"
            _Sql &= "        EQ_TYPE,"
            ' HH24MI turns a time into a number such as 0930, and TO_NUMBER drops the leading
            ' zero. For example, 09:30 gives 930 and 14:05 gives 1405, so slots can be compared as
            ' plain integers.
            _Sql &= "   TO_NUMBER(TO_CHAR(DBD_BOOKFRMTIME,'HH24MI')) ApBk_AppNFrom, TO_NUMBER(TO_CHAR(DBD_BOOKTOTIME,'HH24MI')) ApBk_AppNTo"
            _Sql &= "   FROM DIALYSISBOOKING,"
            _Sql &= "        equipments,"
            _Sql &= "        equipment_types"
            ' Outer joins keep bookings that have no matching machine or machine type. In the
            ' DataTable, EQ_NAME and EQ_TYPE are then DBNull, not "".
            _Sql &= "  WHERE DIALYSISBOOKING.EQ_CODE = EQUIPMENTS.EQ_CODE(+)"
            _Sql &= "        AND DIALYSISBOOKING.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE(+)"

            ' _Filter is appended after " and " as raw SQL text with no parameters, so it must be
            ' a complete predicate over these three tables. Passing Nothing throws on Trim, and
            ' the method then returns Nothing.
            If _Filter.Trim.Length > 0 Then
                _Sql &= " and " & _Filter.Trim
            End If
            _Sql &= " order by DBD_BOOKDATE ,DBD_BOOKFRMTIME "
            CmdToExecute.CommandText = _Sql
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For each visit number, sets the visit's DVC_STATUS to 'D' and DBC_BOOKCANCEL to 'Y' on every
    ''' booking that has that DV_SLNO. All updates share one transaction, so they either all commit
    ''' or are all rolled back. An update that matches no row is not an error. An empty list commits
    ''' an empty transaction and returns True.
    ''' </summary>
    Public Function CancelDialysisSchedule(ByVal DV_SlnoArry As List(Of String)) As Boolean
        Dim _AppSettings As New AppSettings
        Dim _Functions As New ClassDbFunctions
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim _Sql As String = ""
        Dim _Tran As OleDbTransaction = Nothing
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute
            ' The transaction must be assigned to the command before any ExecuteNonQuery. OLE DB
            ' rejects a command that runs on a connection with a pending transaction the command
            ' does not carry.
            _Tran = CnToExecute.BeginTransaction
            CmdToExecute.Transaction = _Tran
            If DV_SlnoArry.Count > 0 Then
                For Each DvSlno As String In DV_SlnoArry
                    _Sql = "update dialysisvisit set DVC_STATUS='D' where DV_SLNO=? "
                    CmdToExecute.CommandText = _Sql
                    ' The same command is reused for each statement. Clearing first leaves exactly
                    ' one parameter for the single ?; without it, parameters from earlier
                    ' statements would pile up.
                    CmdToExecute.Parameters.Clear()
                    CmdToExecute.Parameters.AddWithValue("DV_SLNO", DvSlno.Trim())
                    CmdToExecute.ExecuteNonQuery()

                    _Sql = "update dialysisbooking set DBC_BOOKCANCEL='Y' where DV_SLNO=? "
                    CmdToExecute.CommandText = _Sql
                    CmdToExecute.Parameters.Clear()
                    CmdToExecute.Parameters.AddWithValue("DV_SLNO", DvSlno.Trim())
                    CmdToExecute.ExecuteNonQuery()
                Next
            End If
            _Tran.Commit()
            CnToExecute.Close()
            Return True
        Catch ex As Exception
            ' _Tran is still Nothing if the failure happens before BeginTransaction, for example
            ' when Open fails. In that case there is nothing to roll back.
            If _Tran IsNot Nothing Then
                If _Tran IsNot Nothing Then _Tran.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds report rows for booked sessions that have a visit, a machine and a session
    ''' description. Inner joins drop bookings that lack any of these. DBC_BOOKCANCEL = 'N' also
    ''' excludes bookings where that flag is null.
    ''' </summary>
    Public Function GetAppinmentSheduleForReportDt(Optional ByVal _Filter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim dt As DataTable = New DataTable

        Dim _Sql As String = ""
        Dim _desc As String = ""
        Dim _Count As Integer = 0
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            _Sql &= " SELECT "
            ' 'HH:MI AM' gives 12-hour text, so 14:05 shows as "02:05 PM". The ORDER BY sorts on
            ' the stored DBD_BOOKFRMTIME value, not on this text, so afternoon rows do not sort
            ' before morning ones.
            _Sql &= "               TO_CHAR (DB.DBD_BOOKFRMTIME, 'HH:MI AM') STIME, Initcap(DB.DBC_PTNAME) PATNAME, DB.PT_NO, EQ.EQ_NAME Equipment,DS.DSC_DESC  "
            _Sql &= "      FROM dialysisvisit DV, Dialysisbooking DB, Equipments EQ, DIALYSISSESSION DS "
            _Sql &= "     WHERE     DV.DV_SLNO = DB.DV_SLNO AND DB.EQ_CODE= EQ.EQ_CODE  and DV.DS_CODE=DS.DS_CODE "
            _Sql &= "           AND DB.DBC_BOOKCANCEL = 'N'           "
            ' _Filter is appended as raw SQL, so its column references must use the aliases DV,
            ' DB, EQ and DS defined in the FROM clause.
            If _Filter.Trim.Length > 0 Then
                _Sql &= " and " & _Filter.Trim
            End If
            _Sql &= "  ORDER BY DB.DBD_BOOKFRMTIME "

            CmdToExecute.CommandText = _Sql

            ' Only when the QueryFlag app setting is exactly "1" is the full SQL text logged
            ' before it runs. A missing key or any other value skips the log.
            If Not IsNothing(System.Configuration.ConfigurationManager.AppSettings.Item("QueryFlag")) AndAlso System.Configuration.ConfigurationManager.AppSettings.Item("QueryFlag") = "1" Then
                _AppSettings.SaveTextToFile("Sql:" + _Sql, Nothing, "", "")
            End If

            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns every column of the active dialysis types (DTC_STATUS 'Y'), ordered by description
    ''' and optionally narrowed by a contains-search. Passing Nothing for Searchval throws on
    ''' Length, and the method then returns Nothing.
    ''' </summary>
    Public Function GetDialysisTypes(Optional ByVal Searchval As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim _Sql As String = ""
        Dim dt As New DataTable
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            _Sql = " SELECT * FROM DIALYSISTYPES WHERE DTC_STATUS='Y'"

            If Searchval.Length > 0 Then
                ' The wildcards are joined around the ? in SQL, so the search text binds as a
                ' single value. Searchval is upper-cased first, so "dial" matches rows containing
                ' "DIAL" as stored. Any % or _ typed by the user still act as wildcards.
                _Sql = _Sql & " AND DTC_DESCRIPTION like '%' || ? || '%'"
                CmdToExecute.Parameters.AddWithValue("DTC_DESCRIPTION", Searchval.ToUpper)
            End If
            _Sql = _Sql & " order by DTC_DESCRIPTION"

            CmdToExecute.CommandText = _Sql
009:
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the active comorbidity codes and descriptions. With no ORDER BY, rows come back in
    ''' whatever order the database returns.
    ''' </summary>
    Public Function GetCommorbidities() As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim dt As DataTable = New DataTable

        Dim _Sql As String = ""
        Dim _desc As String = ""
        Dim _Count As Integer = 0
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            _Sql = " SELECT CBC_CODE, CBC_DESCRIPTION "
            _Sql &= "  FROM COMMORBIDITIES "
            _Sql &= " WHERE CBC_STATUS = 'Y' "

            CmdToExecute.CommandText = _Sql
009:
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's active comorbidity links (PCC_STATUS 'Y') as codes only. Descriptions
    ''' come from the rows of GetCommorbidities that share the same CBC_CODE.
    ''' </summary>
    Public Function GetPatientCommorbidities(ByVal PatientNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim dt As DataTable = New DataTable

        Dim _Sql As String = ""
        Dim _desc As String = ""
        Dim _Count As Integer = 0
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            _Sql = " SELECT CBC_CODE, "
            _Sql &= "       PT_NO, "
            _Sql &= "       PCD_EDDATE, "
            _Sql &= "       PCC_STATUS "
            _Sql &= "  FROM PATIENTCOMMORBIDITIES "
            _Sql &= " WHERE PT_NO = ? AND PCC_STATUS = 'Y' "
            CmdToExecute.CommandText = _Sql
            CmdToExecute.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
009:
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active staff sorted by description. ST_CODE, when given, narrows the list to one exact
    ''' code, and SWord narrows it to rows whose code or description contains the word; both filters
    ''' can apply together. The ST_CODE parameter is added before the two SWord parameters, which
    ''' matches the order of the ? marks in the SQL.
    ''' </summary>
    Public Function GetDialysisStaff(Optional ByVal SWord As String = "", Optional ByVal ST_CODE As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim DrData As OleDb.OleDbDataReader
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim dt As DataTable = New DataTable

        Dim _Sql As String = ""
        Dim _desc As String = ""
        Dim _Count As Integer = 0
        Try
            CnToExecute.ConnectionString = _AppSettings.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute


            _Sql = " SELECT DIALYSISSTAFF.ST_CODE, DIALYSISSTAFF.STC_DESC "
            _Sql &= "  FROM DIALYSISSTAFF "
            _Sql &= " WHERE DIALYSISSTAFF.STC_STATUS = 'Y' "

            If ST_CODE.Trim.Length > 0 Then
                _Sql &= " and DIALYSISSTAFF.ST_CODE=?"
                CmdToExecute.Parameters.AddWithValue("ST_CODE", ST_CODE.Trim)
            End If


            ' The emptiness test trims SWord, but the value is bound untrimmed, so any spaces
            ' around the word become part of the pattern.
            If SWord.Trim.Length > 0 Then
                ' Both sides of the OR need the same word. Each ? consumes one positional
                ' parameter, so the value is bound twice.
                _Sql = _Sql & "       AND (ST_CODE LIKE '%' || ? || '%' OR STC_DESC LIKE '%' || ? || '%') "
                CmdToExecute.Parameters.AddWithValue("SWORD1", SWord)
                CmdToExecute.Parameters.AddWithValue("SWORD2", SWord)
            End If
            _Sql &= " ORDER BY STC_DESC ASC  "

            CmdToExecute.CommandText = _Sql
009:
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                dt.Load(dr)
            End Using


            CnToExecute.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's drug requests for the given DRC_MHCODE, skipping rows where DRC_CANCEL
    ''' is set and keeping only rows from active outlets of type 'I'. Doctor, pharmacy and outlet
    ''' names come from scalar subqueries, which give null when no row matches. Passing Nothing for
    ''' either argument throws on Trim, and the method then returns Nothing.
    ''' </summary>
    Public Function GetMedReqMasterDetailsFromDialysis(ByVal Pt_NO As String, ByVal MH_CODE As String) As DataTable
        Dim _dt As New DataTable
        Dim _AppSettings1 As New AppSettings
        Dim CmdToExecute As OleDbCommand = New OleDbCommand
        Dim CnToExecute As OleDbConnection = New OleDbConnection
        Dim _Sql As String = ""

        Dim dt As DataTable
        Try
            CnToExecute.ConnectionString = _AppSettings1.GetConnectionString()
            CnToExecute.Open()
            CmdToExecute.Connection = CnToExecute

            ' Slno numbers the rows by DR_SLNO descending, while the rows are sorted by DRD_DATE
            ' descending. Slno follows the row order only when the request numbers rise with their
            ' dates.
            _Sql = "                   SELECT ROW_NUMBER () OVER (ORDER BY DR_SLNO DESC) AS Slno,"
            _Sql &= "              DR_SLNO AS ReqNo,"
            _Sql &= "              DO_CODE AS DoctorCode,"
            _Sql &= "              (SELECT DOC_NAME"
            _Sql &= "                 FROM DOCTOR"
            _Sql &= "                WHERE DOCTOR.DO_CODE = PATDRGREQMST.DO_CODE)"
            _Sql &= "                 AS DoctorName,"
            _Sql &= "              PH_CODE AS PharmacyCode,"
            _Sql &= "              (SELECT PHC_NAME"
            _Sql &= "                 FROM PHARMACY"
            _Sql &= "                WHERE PHARMACY.PH_CODE = PATDRGREQMST.PH_CODE)"
            _Sql &= "                 AS PharmacyName,"
            ' RequestDate is returned as 12-hour text, for example "05/03/2024 02:05:00 PM", not
            ' as a date. It cannot be sorted as a date without parsing it first.
            _Sql &= "              TO_CHAR (DRD_DATE, 'dd/MM/yyyy hh:mi:ss AM') RequestDate,"
            _Sql &= "              DRC_PRIORITY AS Priority,"
            _Sql &= "              NVL (DRC_DISCHARGEADVICE, 'N') AS DisAdvice,"
            _Sql &= "       OU_CODE,"
            _Sql &= "  (SELECT OUC_DESC"
            _Sql &= "     FROM outlet "
            _Sql &= "    WHERE OUTLET.OU_CODE = PATDRGREQMST.OU_CODE)"
            _Sql &= "     AS OUC_DESC,PATDRGREQMST.BMC_SLNO "
            _Sql &= "         FROM PATDRGREQMST"
            _Sql &= "        WHERE     pt_no = ?"
            _Sql &= "              AND OU_CODE IN (SELECT OU_CODE"
            _Sql &= "                                FROM outlet"
            _Sql &= "                               WHERE OUC_TYPE = 'I' AND OUC_STATUS = 'Y')"
            _Sql &= "              AND DRC_MHCODE = ?"
            _Sql &= "              AND DRC_CANCEL IS NULL"
            _Sql &= "     ORDER BY DRD_DATE DESC"

            CmdToExecute.CommandText = _Sql
            ' These are added in the same order as the ? marks: patient number first, then
            ' DRC_MHCODE. Swapping the two lines would bind each value to the wrong column.
            CmdToExecute.Parameters.AddWithValue("PT_NO", Pt_NO.Trim())
            CmdToExecute.Parameters.AddWithValue("DRC_MHCODE", MH_CODE.Trim())
            Using dr As OleDbDataReader = CmdToExecute.ExecuteReader
                _dt.Load(dr)
            End Using

            Return _dt
        Catch ex As Exception
            _AppSettings1.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod.Name + " , Exception: " + ex.Message() + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally

            CmdToExecute.Dispose()
            CnToExecute.Dispose()
        End Try
    End Function

End Class
