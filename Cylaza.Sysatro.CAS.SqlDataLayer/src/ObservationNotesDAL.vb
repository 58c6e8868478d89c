' Reads and writes observation note rows through SQL built on each call, scoped to the session's
' "hoCode" and, for some reads, to "UserCode". Each public method creates its own AppSettings,
' takes the schema prefix and connection string from it, and opens a fresh connection. It binds
' positional "?" parameters in the same order the placeholders appear in the SQL text, and loads
' results into a DataTable. Failures are logged through SaveTextToFile and reported as Nothing or
' False rather than thrown. Saves run in one transaction, and new rows get the next serial number
' from the table maximum read under an exclusive lock.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection.MethodBase
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

Public Class ObservationNotesDAL
    ''' <summary>
    ''' Prefix placed directly before the table name in every query. Each method reassigns it from
    ''' GetClinicalUser before building SQL, so no value carries over between calls.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' OLE DB binds "?" placeholders by position, not by name, so callers must add values in the
    ''' exact order their placeholders appear in the SQL. Convert.ToString turns Nothing or a
    ''' missing session value into an empty string rather than a null parameter.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Lists active doctors (DOC_STATUS 'Y') for the session's hoCode, sorted by name. An empty
    ''' DoCode adds no filter, and a non-empty one narrows the list to that doctor. GROUP BY over
    ''' both selected columns collapses duplicate code/name pairs returned by the view.
    ''' </summary>
    Public Function GetDoctorList(Optional ByVal DoCode As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim oConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ds As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = _AppSetting.GetClinicalUser
            oConn.ConnectionString = _AppSetting.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn

            sSQL = " Select DO_CODE,DOC_NAME from VW_DOCTOR where DOC_STATUS='Y' AND  MH_CODE=? "
            ' Added before the optional DoCode value because MH_CODE's placeholder comes first in
            ' the text.
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            If DoCode <> "" Then
                sSQL = sSQL & " AND DO_CODE =?"
                AddParameter(cmd, DoCode)
            End If
            sSQL = sSQL & " GROUP BY DO_CODE,DOC_NAME ORDER BY DOC_NAME "
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            oConn.Close()
            Return ds
        Catch ex As Exception
            ' On failure the caller gets Nothing rather than an empty table, so it must check for
            ' Nothing before reading rows.
            _AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches one note by serial number, but only if its ONC_MHCODE matches the session's hoCode
    ''' and its US_CODE matches the session user. Saves set US_CODE to whoever saved last, so a note
    ''' last saved by someone else comes back as an empty table.
    ''' </summary>
    Public Function LoadObservationNotes(ByVal ONNSLNO As String) As DataTable
        Dim _AppSetting As New AppSettings
        Dim oConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim ds As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = _AppSetting.GetClinicalUser
            oConn.ConnectionString = _AppSetting.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn
            sSQL = "Select ONN_SLNO,PT_NO,VSC_SLNO,ONC_OBSERNOTES,OND_TIME from " & sClinicalUser & " OBSERVATIONNOTES "
            sSQL = sSQL & "where ONN_SLNO=?"
            AddParameter(cmd, ONNSLNO)
            sSQL = sSQL & " AND ONC_MHCODE= ? AND US_CODE=?  "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            AddParameter(cmd, HttpContext.Current.Session("UserCode"))
            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            oConn.Close()
            Return ds
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Returns every note for a patient visit within the session's hoCode, newest first. ONCDOCODE
    ''' and DoCode each add a filter only when non-empty. OND_TIME comes back as 12-hour text with
    ''' an AM/PM marker.
    ''' </summary>
    Public Function LoadObservationTime(ByVal Pt_No As String, ByVal VisitNo As String, Optional ByVal ONCDOCODE As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim ds As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = _AppSetting.GetClinicalUser

            oConn.ConnectionString = _AppSetting.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn
            sSQL = "SELECT ONN_SLNO,PT_NO,VSC_SLNO,DO_CODE,ONC_DOCODE,ONC_OBSERNOTES, to_char(OBSERVATIONNOTES.OND_TIME,'dd/mm/yyyy hh:mi:ss AM') AS OND_TIME from " & sClinicalUser & " OBSERVATIONNOTES "
            sSQL = sSQL & " where PT_NO =? AND VSC_SLNO=? "
            AddParameter(cmd, Pt_No)
            AddParameter(cmd, VisitNo)
            ' Optional filters are appended between the visit and hoCode placeholders, and their
            ' values are added at the same points, which keeps text and parameter order aligned.
            If ONCDOCODE <> "" Then
                sSQL = sSQL & " AND ONC_DOCODE=? "
                AddParameter(cmd, ONCDOCODE)
            End If
            If DoCode <> "" Then
                sSQL = sSQL & " AND DO_CODE=? "
                AddParameter(cmd, DoCode)
            End If
            sSQL = sSQL & " AND ONC_MHCODE= ? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            ' Qualified with the table name, so this sorts by the stored date column rather than
            ' the OND_TIME text alias, which keeps the order chronological.
            sSQL = sSQL & " ORDER BY OBSERVATIONNOTES.OND_TIME DESC "
            cmd.CommandText = sSQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            oConn.Close()
            Return ds
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oConn.Close()
        End Try
    End Function
    ''' <summary>
    ''' Mode "E" updates an existing row identified by patient, visit and serial number, and any
    ''' other mode inserts a new row. Returns True only after commit; on failure it rolls back, logs
    ''' and returns False.
    ''' </summary>
    Public Function SaveObservationNotes(ByVal _ObserNotesDto As ObservationNotesDto, ByVal mode As String) As Boolean
        Dim _AppSetting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim sSQL As String = ""
        Dim oConn As New OleDbConnection
        Dim oTrx As OleDbTransaction = Nothing
        Dim MaxSLNO As String = ""
        Dim retVal As Boolean = False
        Try

            sClinicalUser = _AppSetting.GetClinicalUser
            oConn.ConnectionString = _AppSetting.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn
            oTrx = oConn.BeginTransaction()
            cmd.Transaction = oTrx


            ' The edit rewrites notes, time, EDT_DATE, US_CODE and ONC_MHCODE but leaves both
            ' doctor codes untouched. It also reassigns the row to the editing user and hoCode,
            ' which changes who can load or print it afterwards.
            If mode = "E" Then
                With _ObserNotesDto
                    sSQL = " Update " & sClinicalUser & " OBSERVATIONNOTES set "
                    sSQL = sSQL & " ONC_OBSERNOTES=?,"
                    AddParameter(cmd, .ObservationNotes)
                    sSQL = sSQL & " OND_TIME=to_date(?,'dd/MM/yyyy HH:MI:SS AM'),"
                    ' Invariant culture with "hh" and "tt" gives 12-hour text such as "02:05:09
                    ' PM", matching the HH:MI:SS AM mask. The database reads that back as
                    ' 14:05:09.
                    AddParameter(cmd, .ObserTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    sSQL = sSQL & "  EDT_DATE=sysdate, "
                    sSQL = sSQL & "   US_CODE=?,"
                    AddParameter(cmd, HttpContext.Current.Session("UserCode"))
                    sSQL = sSQL & "   ONC_MHCODE=?"
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                    sSQL = sSQL & " where PT_NO=? AND VSC_SLNO=? AND ONN_SLNO=?"
                    AddParameter(cmd, .Pt_NO)
                    AddParameter(cmd, .VisitNo)
                    AddParameter(cmd, .ONNSLNO)
                End With

            Else

                With _ObserNotesDto

                    ' Holds the table until commit or rollback so that concurrent saves
                    ' cannot read the same maximum.
                    cmd.CommandText = "LOCK TABLE " & sClinicalUser & " OBSERVATIONNOTES IN EXCLUSIVE MODE"
                    cmd.ExecuteNonQuery()
                    ' NVL turns the empty-table maximum into 0, so the first note gets serial 1.
                    ' No parameters have been added yet, so both the LOCK and this SELECT run with
                    ' an empty parameter collection.
                    sSQL = "Select nvl(max(ONN_SLNO),0) ONN_SLNO from " & sClinicalUser & " OBSERVATIONNOTES "

                    cmd.CommandText = sSQL
                    ' ExecuteScalar returns an Object, and the late-bound + 1 is stored as text.
                    ' For example, a maximum of 41 yields "42", which becomes the first insert
                    ' parameter.
                    MaxSLNO = cmd.ExecuteScalar + 1
                    sSQL = " Insert into " & sClinicalUser & " OBSERVATIONNOTES(ONN_SLNO,PT_NO,VSC_SLNO,DO_CODE,ONC_DOCODE,ONC_OBSERNOTES,ENT_DATE,OND_TIME,US_CODE,ONC_MHCODE) "
                    sSQL = sSQL & "values ("
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, MaxSLNO)
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, .Pt_NO)
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, .VisitNo)
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, .DoCode)
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, .ONCDoCode)
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, .ObservationNotes)
                    sSQL = sSQL & " sysdate,"
                    sSQL = sSQL & " TO_DATE (?, 'dd/MM/yyyy HH:MI:SS AM'),"
                    AddParameter(cmd, .ObserTime.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture))
                    sSQL = sSQL & "?,"
                    AddParameter(cmd, HttpContext.Current.Session("UserCode"))
                    sSQL = sSQL & "?)"
                    AddParameter(cmd, HttpContext.Current.Session("hoCode"))
                End With
            End If
            ' Both branches end here, with the command text replaced by the built UPDATE or
            ' INSERT. The commit ends the transaction and releases the table lock taken for an
            ' insert.
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()
            oTrx.Commit()

            oConn.Close()
            Return True

        Catch ex As Exception
            ' oTrx is still Nothing if opening the connection or starting the transaction failed,
            ' and then there is nothing to roll back.
            If oTrx IsNot Nothing Then
                If oTrx IsNot Nothing Then oTrx.Rollback()
            End If


            _AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oConn.Close()
        End Try

    End Function


    ''' <summary>
    ''' Lists a visit's notes oldest first, joining each to VW_DOCTOR for a name. It uses ONC_DOCODE
    ''' when set and falls back to DO_CODE through NVL. Results are limited to the session's hoCode
    ''' and to notes whose US_CODE is the session user.
    ''' </summary>
    Public Function LoadObservationNotesForPrint(ByVal Pt_No As String, ByVal VisitNo As String, Optional ByVal ONCDOCODE As String = "") As DataTable
        Dim _AppSetting As New AppSettings
        Dim cmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim ds As New DataTable
        Dim sSQL As String = ""
        Try
            sClinicalUser = _AppSetting.GetClinicalUser
            oConn.ConnectionString = _AppSetting.GetConnectionString()
            oConn.Open()
            cmd.Connection = oConn
            sSQL = "SELECT ONN_SLNO,PT_NO,VSC_SLNO,OBSERVATIONNOTES.DO_CODE,ONC_DOCODE,ONC_OBSERNOTES,VW_DOCTOR.DOC_NAME, to_char(OBSERVATIONNOTES.OND_TIME,'dd/mm/yyyy hh:mi:ss AM') AS OND_TIME from " & sClinicalUser & " OBSERVATIONNOTES,VW_DOCTOR "
            sSQL = sSQL & " where PT_NO=? AND VSC_SLNO=?"
            AddParameter(cmd, Pt_No)
            AddParameter(cmd, VisitNo)
            sSQL = sSQL & " AND VW_DOCTOR.DO_CODE = NVL(OBSERVATIONNOTES.ONC_DOCODE,OBSERVATIONNOTES.DO_CODE) "
            sSQL = sSQL & " AND OBSERVATIONNOTES.ONC_MHCODE= ? AND OBSERVATIONNOTES.US_CODE=? "
            AddParameter(cmd, HttpContext.Current.Session("hoCode"))
            AddParameter(cmd, HttpContext.Current.Session("UserCode"))
            ' Grouping on every selected column collapses identical rows, such as those produced
            ' when a doctor code appears more than once in the view.
            sSQL = sSQL & " GROUP BY ONN_SLNO,PT_NO,VSC_SLNO,OBSERVATIONNOTES.DO_CODE,ONC_DOCODE,ONC_OBSERNOTES,DOC_NAME,OND_TIME "
            sSQL = sSQL & " ORDER BY OBSERVATIONNOTES.OND_TIME"
            cmd.CommandText = sSQL
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                ds.Load(dr)
            End Using
            oConn.Close()
            Return ds
        Catch ex As Exception
            _AppSetting.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl() & " - " & GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            oConn.Close()
        End Try
    End Function
End Class
