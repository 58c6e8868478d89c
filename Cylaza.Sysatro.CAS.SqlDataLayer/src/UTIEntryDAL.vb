' Data access for UTI entry forms, their antibiogram rows and the per-HoCode list of mapped
' procedures, written in Oracle SQL and run through OleDb. Each public method opens its own
' connection from AppSettings, binds values by position through AddTextParameter, and disposes the
' command and connection in Finally. The two writers, InsertMappedProcedures and SaveUTIFormEntry,
' run inside a transaction and return True or False. The readers return a DataTable or a string,
' or Nothing after logging through AppSettings.SaveTextToFile. Every Catch block reads
' HttpContext.Current, and the mapping methods read the session, so these calls expect to run
' inside a web request with a session.
#Region " Imports "
Imports System
Imports System.Collections.Generic
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
#End Region

Public Class UTIEntryDAL

    ''' <summary>
    ''' Only LoadMappedProcedures assigns this field. The later load methods declare a local with
    ''' the same name, which hides it.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb ignores the parameter name and binds by position, so calls must come in the same order
    ''' as the ? markers in the final SQL text. Every value is sent as text. Convert.ToString turns
    ''' Nothing or DBNull into an empty string and formats numbers with the current culture, which
    ''' leaves type conversion to the database.
    ''' </summary>
    Private Sub AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        cmd.Parameters.AddWithValue("?", Convert.ToString(value))
    End Sub

    ''' <summary>
    ''' Adds, updates or deletes the mapping of one procedure code for the session's HoCode, inside
    ''' one transaction. If a row for (ProCode, HoCode) exists, it is deleted when CancelVal is "C"
    ''' and otherwise updated with the new description, order and user. If no row exists, one is
    ''' inserted, whatever CancelVal holds. Returns True after commit, and False after logging and
    ''' rollback.
    ''' </summary>
    Public Function InsertMappedProcedures(ByVal _procMapDto As UTIProcedureMapDTO) As Boolean
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim sSql As String
        Dim txn As OleDbTransaction
        Dim CAS As New AppSettings
        Dim objSettingsDal As New SettingsDAL
        Dim dtProc As New DataTable

        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            ' txn stays Nothing until this line, and the Catch block relies on that when opening
            ' the connection fails.
            txn = conn.BeginTransaction
            cmd.Transaction = txn

            ' The rows are loaded only to learn whether a mapping already exists. The branch below
            ' reads the row count, not any column.
            sSql = " SELECT * FROM UTIPROCEDUREMAPPING WHERE PD_CODE = ? And MH_CODE = ? "
            cmd.CommandText = sSql
            AddTextParameter(cmd, _procMapDto.ProCode)
            AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))

            ' The Using block closes the reader, which has to happen before cmd is executed again
            ' below.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtProc.Load(dr)

            End Using

            With _procMapDto
                If dtProc.Rows.Count > 0 Then
                    If _procMapDto.CancelVal = "C" Then
                        sSql = " Delete from UTIPROCEDUREMAPPING Where PD_CODE = ? And MH_CODE = ? "
                        cmd.CommandText = sSql
                        cmd.Parameters.Clear()
                        AddTextParameter(cmd, .ProCode)
                        AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))
                        cmd.ExecuteNonQuery()
                    Else
                        ' The two SELECT parameters are still attached to cmd. They are cleared,
                        ' then the update's six values are added in statement order: description,
                        ' order, user, HoCode, then the two WHERE keys.
                        cmd.Parameters.Clear()
                        sSql = " Update UTIPROCEDUREMAPPING set PDC_DESC = ?,UPN_ORDER = ?, "
                        AddTextParameter(cmd, .ProDesc)
                        AddTextParameter(cmd, .OrderNo)
                        sSql = sSql + " US_CODE = ?,MH_CODE = ?, "
                        AddTextParameter(cmd, HttpContext.Current.Session("UserCode"))
                        AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))
                        ' sysdate takes the time from the database server, so the stamp does not
                        ' depend on the web server's clock.
                        sSql = sSql + " UPD_EDDATE = sysdate Where PD_CODE = ? And MH_CODE = ? "
                        AddTextParameter(cmd, .ProCode)
                        AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))
                    End If
                Else
                    ' The insert binds five values, one for each of the first five columns.
                    ' UPD_EDDATE is filled by sysdate.
                    cmd.Parameters.Clear()
                    sSql = " INSERT INTO UTIPROCEDUREMAPPING(PD_CODE,PDC_DESC,UPN_ORDER,US_CODE,MH_CODE,UPD_EDDATE) "
                    sSql = sSql + " VALUES (?,?,?,?,"
                    AddTextParameter(cmd, .ProCode)
                    AddTextParameter(cmd, .ProDesc)
                    AddTextParameter(cmd, .OrderNo)
                    AddTextParameter(cmd, HttpContext.Current.Session("UserCode"))
                    sSql = sSql + " ?,sysdate)"
                    AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))
                End If
            End With
            ' In each branch, sSql and its parameters were built together, so this one execute
            ' runs whichever statement that branch prepared.
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()
            txn.Commit()
            Return True
        Catch ex As Exception
            ' The log line holds the class and method names, the exception message and the request
            ' URL, so HttpContext.Current is needed even on the failure path.
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            ' Rollback is attempted only when BeginTransaction was reached.
            If txn IsNot Nothing Then
                If txn IsNot Nothing Then txn.Rollback()
            End If
            Return False
        Finally
            ' Finally runs after either Return, so the command and connection are released on
            ' success and on failure.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists the procedures mapped for the session's HoCode in UPN_ORDER order, or returns Nothing
    ''' after logging on failure. The aliases ProDesc, ProCode and OrderNo match UTIProcedureMapDTO
    ''' property names. Cancelled is a constant 0 column added to every row.
    ''' </summary>
    Public Function LoadMappedProcedures() As DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            sClinicalUser = CAS.GetClinicalUser
            cmd.Connection = conn
            sSql = " SELECT PDC_DESC as ProDesc,PD_CODE as ProCode,UPN_ORDER as OrderNo,0 As Cancelled from UTIPROCEDUREMAPPING  "
            sSql = sSql + " where MH_CODE = ? ORDER BY UPN_ORDER "
            AddTextParameter(cmd, HttpContext.Current.Session("HoCode"))
            cmd.CommandText = sSql

            ' The whole result is loaded into dt, so the caller gets a detached table after the
            ' connection is disposed.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves one UTI entry form and its antibiogram items inside a single transaction. Returns True
    ''' after commit, and False after rollback and logging. A non-empty NewPageMode names the serial
    ''' of an existing form to update. An empty one creates a new form with the next serial. From
    ''' _UTIEntrylistDto, only the Antibio fields of each item are read.
    ''' </summary>
    Public Function SaveUTIFormEntry(ByVal _UTIEntryDto As UTIEntryDTO, ByVal _UTIEntrylistDto As List(Of UTIEntryDTO)) As Boolean
        Dim conn As New OleDbConnection
        Dim CAS As New AppSettings
        Dim cmd As New OleDbCommand
        Dim txn As OleDbTransaction
        Dim sSql As String = ""
        Dim sUTIEntrySlno As String = ""
        Dim nRow As Integer = 1
        Dim nCnt As Integer = 1
        Dim nCntScgTot As Integer = 1
        Dim nCntC40 As Integer = 1

        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            txn = conn.BeginTransaction
            cmd.Transaction = txn

            ' PageMode is always set here from NewPageMode, so any value the caller put there is
            ' replaced. sUTIEntrySlno holds the serial used for the antibiogram rows on both
            ' paths.
            If Not _UTIEntryDto.NewPageMode = "" Then
                _UTIEntryDto.PageMode = 1
                sUTIEntrySlno = _UTIEntryDto.NewPageMode
            Else
                _UTIEntryDto.PageMode = 0
            End If

            If _UTIEntryDto.PageMode = 0 Then 'New saving
                With _UTIEntryDto
                    ' The new serial is read inside the same transaction as the insert. An empty
                    ' table gives nvl(NULL,0)+1 = 1, and a current maximum of 41 gives 42.
                    ' The table lock is held until commit, so concurrent saves read the serial
                    ' one after another.
                    cmd.CommandText = "LOCK TABLE UTIENTRYFORM IN EXCLUSIVE MODE"
                    cmd.ExecuteNonQuery()
                    sSql = "Select nvl(MAX(UEN_SLNO),0)+1 MaxSlno from UTIENTRYFORM "
                    cmd.CommandText = sSql
                    ' ExecuteScalar returns the database number as an Object. It is stored on the
                    ' DTO and then copied to sUTIEntrySlno as text for the child rows.
                    .UTSlNo = cmd.ExecuteScalar()
                    sUTIEntrySlno = .UTSlNo

                    sSql = " INSERT INTO UTIENTRYFORM(UEN_SLNO,PT_NO,IP_NO,DO_CODE,MH_CODE,US_CODE,UEC_DIAGNOSIS,UEC_BRIEFHISTORY,"
                    ' When DeviceInsDate equals Nothing, its type's default, both the column name
                    ' here and the placeholder further down are left out. Both are guarded by the
                    ' same test, so the column and value counts stay equal.
                    If Not _UTIEntryDto.DeviceInsDate = Nothing Then
                        sSql = sSql + "UED_DEVICEDATE, "
                    End If
                    sSql = sSql + " UED_EVENTDATE,UEC_CATHETERDAYS,UEC_EVENTTYPE,UEC_PATIENTTRANSFERTO,UEC_ANYAGEFEVER,UEC_URGENCY,UEC_FREQUENCY,UEC_ANYAGEDYSURIA,"
                    sSql = sSql + " UEC_SUPRAPUBICTENDERNESS,UEC_COSTVERTEBRALANGLE,UEC_PAINORTENDERNESS,UEC_BELOWAGEFEVER,UEC_HYPOTHERMIA,UEC_APNEA,UEC_BRADYCARDIA,"
                    sSql = sSql + " UEC_VOMITING,UEC_BELOWAGEDYSURIA,UEC_BLOODCULTURE,UEC_POSITIVECULTURE,UEC_MICROORGANISM,UEC_ONEPOSITIVECULTURE,UEC_DM,"
                    sSql = sSql + " UEC_ANYOTHER,UEC_RECATHETERIZATION,UEC_PREVIOUSHISTORY,UEC_PROLONGSTAY,UED_EDDATE,UEC_PATIENTOUTCOME)"
                    cmd.Parameters.Clear()
                    ' Columns and placeholders are appended in matching groups. With a device date
                    ' there are 36 columns, filled by 35 bound values plus sysdate. Without one
                    ' there are 35 columns, filled by 34 values plus sysdate.
                    sSql = sSql + " VALUES(?,?,?,?,"
                    AddTextParameter(cmd, .UTSlNo)
                    AddTextParameter(cmd, .Ptno)
                    AddTextParameter(cmd, .Ipno)
                    AddTextParameter(cmd, .Docode)
                    sSql = sSql + " ?,?,?,"
                    AddTextParameter(cmd, .Mhcode)
                    AddTextParameter(cmd, .Uscode)
                    AddTextParameter(cmd, .Diagnosis)
                    sSql = sSql + " ?,"
                    AddTextParameter(cmd, .BriefHistory)

                    If Not _UTIEntryDto.DeviceInsDate = Nothing Then
                        ' Dates go to the database as day/month/year text with a 24-hour clock,
                        ' formatted with InvariantCulture so the server culture cannot change the
                        ' digits. The to_date mask reads the same layout: Oracle masks ignore
                        ' case, and MI means minutes.
                        sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                        AddTextParameter(cmd, .DeviceInsDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    AddTextParameter(cmd, .EventDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    sSql = sSql + " ?,?,?,?,?,?,"
                    ' From here, the bound values follow the column list one for one. Moving a
                    ' column in the list means moving its AddTextParameter call to the same
                    ' position.
                    AddTextParameter(cmd, .CathDays)
                    AddTextParameter(cmd, .EventTypes)
                    AddTextParameter(cmd, .PatTransfer)
                    AddTextParameter(cmd, .PatAnyFever)
                    AddTextParameter(cmd, .PatAnyUrgency)
                    AddTextParameter(cmd, .PatAnyFrequency)
                    sSql = sSql + " ?,?,?,?,?,"
                    AddTextParameter(cmd, .PatAnyDysuria)
                    AddTextParameter(cmd, .PatAnySuprapubic)
                    AddTextParameter(cmd, .PatAnyVertebral)
                    AddTextParameter(cmd, .PatAnyPain)
                    AddTextParameter(cmd, .PatBelowFever)
                    sSql = sSql + " ?,?,?,?,?,"
                    AddTextParameter(cmd, .PatBelowHypothermia)
                    AddTextParameter(cmd, .PatBelowApnea)
                    AddTextParameter(cmd, .PatBelowBradycardia)
                    AddTextParameter(cmd, .PatBelowVomit)
                    AddTextParameter(cmd, .PatBelowDysuria)
                    sSql = sSql + " ?,?,?,?,?,?,"
                    AddTextParameter(cmd, .LabBloodCulture)
                    AddTextParameter(cmd, .LabPositive)
                    AddTextParameter(cmd, .LabMicro)
                    AddTextParameter(cmd, .LabOnePositive)
                    AddTextParameter(cmd, .DMValue)
                    AddTextParameter(cmd, .AnyOther)
                    sSql = sSql + " ?,?,?,sysdate,?)"
                    AddTextParameter(cmd, .ReCatheter)
                    AddTextParameter(cmd, .PrevHistory)
                    AddTextParameter(cmd, .ProlongStay)
                    AddTextParameter(cmd, .PatOutcome)

                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End With

                'Save Anti Biogram 
                For Each dto As UTIEntryDTO In _UTIEntrylistDto
                    ' VB string comparison treats Nothing as equal to String.Empty. So an item is
                    ' skipped only when its name and days are both Nothing or empty.
                    If dto.AntibioName <> String.Empty Or dto.AntibioDays <> String.Empty Then
                        sSql = " INSERT INTO UTIANTIBIOGRAM(UEN_SLNO,UAN_CNT,UAC_NAME,"
                        ' Each optional date adds its column here and its placeholder below under
                        ' the same test, as with the device date.
                        If Not dto.AntibioStart = Nothing Then
                            sSql = sSql + " UAD_STARTDATE,"
                        End If
                        If Not dto.AntibioStop = Nothing Then
                            sSql = sSql + " UAD_STOPDATE,"
                        End If
                        sSql = sSql + " UAC_DAYS)"
                        cmd.Parameters.Clear()
                        sSql = sSql + " VALUES(?,?,?,"
                        AddTextParameter(cmd, sUTIEntrySlno)
                        ' nCnt counts only saved items, so UAN_CNT runs 1, 2, 3 with no gaps. For
                        ' example, items [A, blank, B] are stored as 1 and 2.
                        AddTextParameter(cmd, nCnt)
                        AddTextParameter(cmd, Trim(dto.AntibioName))
                        If Not dto.AntibioStart = Nothing Then
                            sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            AddTextParameter(cmd, dto.AntibioStart.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        If Not dto.AntibioStop = Nothing Then
                            sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            AddTextParameter(cmd, dto.AntibioStop.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        sSql = sSql + " ?)"
                        AddTextParameter(cmd, Trim(dto.AntibioDays))

                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()
                        nCnt = nCnt + 1
                    End If
                Next

            Else
                ' Edit path: the form row whose UEN_SLNO equals NewPageMode is rewritten. PT_NO
                ' and IP_NO keep their stored values. When DeviceInsDate is unset, the stored
                ' device date is kept.
                With _UTIEntryDto
                    cmd.Parameters.Clear()
                    sSql = " UPDATE UTIENTRYFORM SET DO_CODE = ?,MH_CODE = ?,US_CODE = ?,UEC_DIAGNOSIS = ?,"
                    AddTextParameter(cmd, .Docode)
                    AddTextParameter(cmd, .Mhcode)
                    AddTextParameter(cmd, .Uscode)
                    AddTextParameter(cmd, .Diagnosis)
                    sSql = sSql + " UEC_BRIEFHISTORY = ?,"
                    AddTextParameter(cmd, .BriefHistory)
                    If Not _UTIEntryDto.DeviceInsDate = Nothing Then
                        sSql = sSql + " UED_DEVICEDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                        AddTextParameter(cmd, .DeviceInsDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    sSql = sSql + " UED_EVENTDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    AddTextParameter(cmd, .EventDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    sSql = sSql + " UEC_CATHETERDAYS = ?,UEC_EVENTTYPE = ?,UEC_PATIENTTRANSFERTO = ?,UEC_ANYAGEFEVER = ?,"
                    AddTextParameter(cmd, .CathDays)
                    AddTextParameter(cmd, .EventTypes)
                    AddTextParameter(cmd, .PatTransfer)
                    AddTextParameter(cmd, .PatAnyFever)
                    sSql = sSql + " UEC_URGENCY = ?,UEC_FREQUENCY = ?,UEC_ANYAGEDYSURIA = ?,UEC_SUPRAPUBICTENDERNESS = ?,"
                    AddTextParameter(cmd, .PatAnyUrgency)
                    AddTextParameter(cmd, .PatAnyFrequency)
                    AddTextParameter(cmd, .PatAnyDysuria)
                    AddTextParameter(cmd, .PatAnySuprapubic)
                    sSql = sSql + " UEC_COSTVERTEBRALANGLE = ?,UEC_PAINORTENDERNESS = ?,UEC_BELOWAGEFEVER = ?,"
                    AddTextParameter(cmd, .PatAnyVertebral)
                    AddTextParameter(cmd, .PatAnyPain)
                    AddTextParameter(cmd, .PatBelowFever)
                    sSql = sSql + " UEC_HYPOTHERMIA = ?,UEC_APNEA = ?,UEC_BRADYCARDIA = ?,"
                    AddTextParameter(cmd, .PatBelowHypothermia)
                    AddTextParameter(cmd, .PatBelowApnea)
                    AddTextParameter(cmd, .PatBelowBradycardia)
                    sSql = sSql + " UEC_VOMITING = ?,UEC_BELOWAGEDYSURIA = ?,UEC_BLOODCULTURE = ?,"
                    AddTextParameter(cmd, .PatBelowVomit)
                    AddTextParameter(cmd, .PatBelowDysuria)
                    AddTextParameter(cmd, .LabBloodCulture)
                    sSql = sSql + " UEC_POSITIVECULTURE = ?,UEC_MICROORGANISM = ?,UEC_ONEPOSITIVECULTURE = ?,"
                    AddTextParameter(cmd, .LabPositive)
                    AddTextParameter(cmd, .LabMicro)
                    AddTextParameter(cmd, .LabOnePositive)
                    sSql = sSql + " UEC_DM = ?,UEC_ANYOTHER = ?,UEC_RECATHETERIZATION = ?,UEC_PREVIOUSHISTORY = ?,"
                    AddTextParameter(cmd, .DMValue)
                    AddTextParameter(cmd, .AnyOther)
                    AddTextParameter(cmd, .ReCatheter)
                    AddTextParameter(cmd, .PrevHistory)
                    sSql = sSql + " UEC_PROLONGSTAY = ?,UED_EDDATE = sysdate,UEC_PATIENTOUTCOME = ? Where UEN_SLNO = ?"
                    AddTextParameter(cmd, .ProlongStay)
                    AddTextParameter(cmd, .PatOutcome)
                    ' The WHERE key is bound last, matching its place after all the SET values. A
                    ' serial that matches no row updates nothing and raises no error.
                    AddTextParameter(cmd, .NewPageMode)
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End With

                'Save Anti Biogram 
                For Each dto As UTIEntryDTO In _UTIEntrylistDto
                    ' Rows with both name and days empty are skipped, as in the insert above.
                    If dto.AntibioName <> String.Empty Or dto.AntibioDays <> String.Empty Then
                        ' Parameters from the previous statement are cleared. A start or stop date
                        ' left at Nothing is not in the SET list, so the stored date remains.
                        cmd.Parameters.Clear()
                        sSql = "UPDATE UTIANTIBIOGRAM SET UAC_NAME = ?,"
                        AddTextParameter(cmd, Trim(dto.AntibioName))
                        If Not dto.AntibioStart = Nothing Then
                            sSql = sSql + " UAD_STARTDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
                            AddTextParameter(cmd, dto.AntibioStart.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        If Not dto.AntibioStop = Nothing Then
                            sSql = sSql + " UAD_STOPDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'), "
                            AddTextParameter(cmd, dto.AntibioStop.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                        End If
                        sSql = sSql + " UAC_DAYS = ? Where UEN_SLNO = ? And UAN_CNT = ?"
                        AddTextParameter(cmd, Trim(dto.AntibioDays))
                        AddTextParameter(cmd, sUTIEntrySlno)
                        ' The nth non-empty item updates the row whose UAN_CNT is n. When no such
                        ' row exists, the item is inserted under that UAN_CNT.
                        AddTextParameter(cmd, nCntC40)

                        cmd.CommandText = sSql
                        If cmd.ExecuteNonQuery() = 0 Then
                            ' The fallback insert follows the same optional-column rule as the
                            ' new-form path, under the UAN_CNT this item was matched against.
                            cmd.Parameters.Clear()
                            sSql = " INSERT INTO UTIANTIBIOGRAM(UEN_SLNO,UAN_CNT,UAC_NAME,"
                            If Not dto.AntibioStart = Nothing Then
                                sSql = sSql + " UAD_STARTDATE,"
                            End If
                            If Not dto.AntibioStop = Nothing Then
                                sSql = sSql + " UAD_STOPDATE,"
                            End If
                            sSql = sSql + " UAC_DAYS)"
                            sSql = sSql + " VALUES(?,?,?,"
                            AddTextParameter(cmd, sUTIEntrySlno)
                            AddTextParameter(cmd, nCntC40)
                            AddTextParameter(cmd, Trim(dto.AntibioName))
                            If Not dto.AntibioStart = Nothing Then
                                sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddTextParameter(cmd, dto.AntibioStart.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            If Not dto.AntibioStop = Nothing Then
                                sSql = sSql + " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddTextParameter(cmd, dto.AntibioStop.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            sSql = sSql + " ?)"
                            AddTextParameter(cmd, Trim(dto.AntibioDays))

                            cmd.CommandText = sSql
                            cmd.ExecuteNonQuery()
                        End If
                        ' The counter advances only for non-empty items, which mirrors how the
                        ' new-form path numbered them. Stored rows numbered above the last
                        ' non-empty item are left unchanged.
                        nCntC40 = nCntC40 + 1
                    End If
                Next
            End If
            ' Commit makes the form and all its antibiogram rows visible together. For a new form,
            ' it also releases the table lock.
            txn.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes any partial writes and ends the transaction. txn is Nothing if the
            ' failure came before BeginTransaction.
            If txn IsNot Nothing Then
                If txn IsNot Nothing Then txn.Rollback()
            End If
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns, as text, the highest UEN_SLNO stored for a patient, IP number and doctor code, or
    ''' Nothing after logging on failure. New forms are numbered with the table's highest serial
    ''' plus one in SaveUTIFormEntry. The result is the kind of value the other methods take as
    ''' NewPageMode.
    ''' </summary>
    Public Function LoadUTIMaxSlno(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String) As String
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim FrmSlNo As String

        Try
            Dim sNewSlNo As String = ""
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Three values are bound in the same order as the three markers: patient, IP number,
            ' doctor code.
            sSql = "Select Max(UEN_SLNO) NxtSlno from UTIENTRYFORM where PT_NO=? AND IP_NO = ? And DO_CODE=?"
            AddTextParameter(cmd, PtNo)
            AddTextParameter(cmd, IpNo)
            AddTextParameter(cmd, DoCode)
            cmd.CommandText = sSql
            sNewSlNo = cmd.ExecuteScalar()
            FrmSlNo = sNewSlNo

            Return FrmSlNo

        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the antibiogram rows for every form matching the patient, IP number and doctor code.
    ''' When NewPageMode is given, only the rows of that one form are returned. Returns Nothing
    ''' after logging on failure. The join to UTIENTRYFORM only filters, so only UTIANTIBIOGRAM
    ''' columns come back. There is no ORDER BY, so rows arrive in whatever order the database
    ''' returns.
    ''' </summary>
    Public Function LoadPrevUTIAntibioEntry(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional ByVal NewPageMode As String = "") As DataTable
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""

        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sClinicalUser As String = ""


        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()

            cmd.Connection = conn
            sClinicalUser = CAS.GetClinicalUser()

            sSql = " Select distinct UTIANTIBIOGRAM.* from UTIENTRYFORM,UTIANTIBIOGRAM "
            sSql = sSql + " Where UTIENTRYFORM.UEN_SLNO = UTIANTIBIOGRAM.UEN_SLNO "
            sSql = sSql + " AND UTIENTRYFORM.PT_NO = ? "
            AddTextParameter(cmd, PtNo)
            sSql = sSql + " AND UTIENTRYFORM.IP_NO = ? AND UTIENTRYFORM.DO_CODE = ? "
            AddTextParameter(cmd, IpNo)
            AddTextParameter(cmd, DoCode)
            ' An empty NewPageMode drops the serial filter and its parameter together, so the
            ' marker count still equals the bound values.
            If Not NewPageMode = "" Then
                sSql = sSql + " And UTIENTRYFORM.UEN_SLNO = ? "
                AddTextParameter(cmd, NewPageMode)
            End If
            cmd.CommandText = sSql
            Using dr1 As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr1)
            End Using

            Return dt

        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the form rows for the patient, IP number and doctor code, newest event date first.
    ''' When NewPageMode is given, only that serial is returned. Returns Nothing after logging on
    ''' failure.
    ''' </summary>
    Public Function LoadPrevUTIEntryView(ByVal PtNo As String, ByVal IpNo As String, ByVal DoCode As String, Optional ByVal NewPageMode As String = "") As DataTable
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sClinicalUser As String = ""


        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()

            cmd.Connection = conn
            sClinicalUser = CAS.GetClinicalUser()

            sSql = " Select distinct UTIENTRYFORM.* from UTIENTRYFORM "
            sSql = sSql + " Where "
            sSql = sSql + " UTIENTRYFORM.PT_NO = ? "
            AddTextParameter(cmd, PtNo)
            sSql = sSql + " AND UTIENTRYFORM.IP_NO = ? AND UTIENTRYFORM.DO_CODE = ? "
            AddTextParameter(cmd, IpNo)
            AddTextParameter(cmd, DoCode)
            ' The filter and its value are added together, after the doctor code, so binding order
            ' matches marker order.
            If Not NewPageMode = "" Then
                sSql = sSql + " And UTIENTRYFORM.UEN_SLNO = ? "
                AddTextParameter(cmd, NewPageMode)
            End If
            sSql = sSql + " ORDER BY UTIENTRYFORM.UED_EVENTDATE DESC"

            cmd.CommandText = sSql
            Using dr1 As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr1)
            End Using

            Return dt

        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the diagnosis rows for a patient and visit, each with ICC_DESC from ICDSCODES, or
    ''' Nothing after logging on failure. IpNo is matched against VSC_SLNO.
    ''' </summary>
    Public Function LoadPreviousDiagnosis(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sClinicalUser As String = ""

        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = CAS.GetClinicalUser()
            ' The clinical user from AppSettings is joined onto the table name in the SQL text
            ' rather than bound, because a ? marker can stand only for a value, not for a table
            ' name. Any separator the name needs must already be part of that setting.
            sSql = "SELECT A.*,B.ICC_DESC from " & sClinicalUser & "IPDIAGNOSIS A,ICDSCODES B Where A.PT_NO= ?"
            AddTextParameter(cmd, PtNo)
            ' (+) is Oracle's outer-join marker, here placed on B's version column.
            sSql = sSql + " AND A.VSC_SLNO = ? AND A.ICD_CODE = B.IC_CODE AND A.ICD_VERSION = B.ICC_VERSION(+) "
            AddTextParameter(cmd, IpNo)

            cmd.CommandText = sSql
            Using dr1 As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr1)
            End Using
            Return dt
        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to ten checked test results for a patient and IP number, or Nothing after logging
    ''' on failure. Only procedures that appear in UTIPROCEDUREMAPPING and whose Prodescription
    ''' report type is I, N or X are included. Rows are ordered by mapping order, then entry date.
    ''' </summary>
    Public Function LoadMappedProcedureResults(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim CAS As New AppSettings
        Dim sSql As String = ""
        Dim sWhere As String = ""
        Dim dt As New DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sClinicalUser As String = ""

        Try
            conn.ConnectionString = CAS.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sClinicalUser = CAS.GetClinicalUser()

            sSql = "SELECT * FROM (SELECT A.PD_CODE, A.PDC_DESC,B.TSD_ENTDATE,B.TSC_RESULT,B.TSN_RESULT,B.TSC_UNITS "
            sSql = sSql + " FROM UTIPROCEDUREMAPPING A,testresult B,Prodescription C "

            ' B and C are joined to A on PD_CODE, so a result appears once for each matching
            ' mapping row and Prodescription row.
            sSql = sSql + " Where B.PD_CODE = A.PD_CODE AND C.PD_CODE = A.PD_CODE AND B.PT_NO= ? AND B.IP_NO =? "
            AddTextParameter(cmd, PtNo)
            AddTextParameter(cmd, IpNo)
            ' Oracle applies ROWNUM before ORDER BY, so the rows are sorted in an inner query and
            ' the outer ROWNUM keeps the first ten by UPN_ORDER and entry date.
            sSql = sSql + " AND B.TSC_CHECKED = 'Y' AND C.PDC_REPTYPE in ('I','N','X') ORDER BY A.UPN_ORDER,B.TSD_ENTDATE) WHERE ROWNUM <= 10 "

            ' Only PT_NO and IP_NO are bound. The report types and the row limit are fixed in the
            ' SQL text.
            cmd.CommandText = sSql
            Using dr1 As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr1)
            End Using
            Return dt
        Catch ex As Exception
            With CAS
                .SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                      MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & _
                                      MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
