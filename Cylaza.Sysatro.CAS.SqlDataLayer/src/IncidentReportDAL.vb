' Reads and writes incident reports and their lookup data in an Oracle database for a web
' application. It covers the lookup lists (incident types, incidents, locations, people), the
' report entry, the head-of-department approval, the root-cause analysis with its preventive
' actions and team, summary counts, head-of-department mapping, and the cancel and hold flags.
' Each public method opens its own connection from AppSettings, builds its SQL text step by step,
' runs it and returns a DataTable or a Boolean; on an exception it logs a line through
' SaveTextToFile and returns Nothing or False instead of throwing. A report moves through
' IRC_INCDSTATUS 'E' on entry, 'H' after approval and 'C' after the analysis, while IRC_CANCEL
' separately holds 'N', 'H' or 'C'; LoadInidEntry filters on both and GraphIncidentSummary counts
' by status. Several methods read hoCode or USERCODE from the current HTTP session, so they need a
' current web request.
Imports System
Imports System.Collections.Generic
Imports System.Linq
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Keeps no fields: every method creates, uses and disposes its own connection, command and
''' AppSettings instance, so calls share no state. No transaction is opened anywhere in the class,
''' so each statement takes effect as soon as it runs.
''' </summary>
Public Class IncidentReportDAL

    ''' <summary>
    ''' Maps Nothing to DBNull.Value so a parameter built from an unset DTO property is sent as SQL
    ''' NULL; any other value, an empty string included, passes through unchanged.
    ''' </summary>
    Private Shared Function DbValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

#Region "Masters"

    ''' <summary>
    ''' Returns active incident types (IMC_STATUS 'Y') with IM_CODE, the description in initcap form
    ''' and the alias. A non-empty _Desc adds a case-insensitive substring filter: "fall" becomes
    ''' the parameter "%FALL%" and is compared with UPPER(IMC_DESC), so "Patient Fall" matches. On a
    ''' database error the result is Nothing rather than an empty table, so callers must test for
    ''' Nothing.
    ''' </summary>
    Public Function LoadIncidentTypes(Optional ByVal _Desc As String = "") As DataTable
        Dim dtLoadTypes As New DataTable
        Dim sqlCmd As New OleDbCommand()
        Dim sqlCon As New OleDbConnection()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            ' OleDb placeholders are positional: each "?" is bound to the parameter added in the
            ' same order, so the OleDb methods here always add a parameter in the order its "?"
            ' appears in the final text.
            sqlCmd.Connection = sqlCon

            strQuery = "Select IM_CODE,initcap(IMC_DESC) IMC_DESC ,IMC_ALIAS  "
            strQuery += " from INCIDENTMAST where IMC_STATUS='Y' "
            If _Desc <> "" Then
                strQuery += " and upper(IMC_DESC) LIKE ?"
                sqlCmd.Parameters.AddWithValue("?", "%" & _Desc.ToUpper & "%")
            End If
            strQuery += " Order by IMC_DESC,IMC_ALIAS"

            sqlCmd.CommandText = strQuery
            Using sdrIncidentTypes As OleDbDataReader = sqlCmd.ExecuteReader()
                dtLoadTypes.Load(sdrIncidentTypes)
            End Using
            Return dtLoadTypes
        Catch ex As Exception
            ' The log line carries the method name taken by reflection plus the exception message
            ' and source; the exception itself is swallowed, the same pattern every database
            ' method in this class follows.
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return inside Try, so the command and connection are
            ' disposed on success and on failure; the returned DataTable already holds its rows
            ' and stays usable.
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active incidents (IDC_STATUS 'Y') joined to their type description. They can be
    ''' narrowed by type code, by the incident codes stored on one report and by a description
    ''' substring. The filters combine with AND; with no arguments every active incident of every
    ''' type is returned.
    ''' </summary>
    Public Function LoadIncidents(Optional ByVal _typeCode As String = "", Optional ByVal _Desc As String = "", Optional ByVal IndSlno As String = "") As DataTable
        Dim dtLoadInds As New DataTable
        Dim sqlCmd As New OleDbCommand()
        Dim sqlCon As New OleDbConnection()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Dim IncdNames As String = ""
        Dim dtQuery As String = ""
        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            ' When a report serial number is given, its stored IRC_INCIDENTCODES list is fetched
            ' first and turned into an IN filter below, so only the incidents recorded on that
            ' report are returned.
            If IndSlno <> "" Then
                ' The stored list is pipe-separated; REPLACE turns each '|' into the three
                ' characters ',' so "A1|B2|C3" comes back as "A1','B2','C3", which the Split below
                ' breaks apart again.
                dtQuery = "select replace(IRC_INCIDENTCODES,'|',''',''') from INCIDENTREPORT where irc_slno=?"
                sqlCmd.CommandText = dtQuery
                sqlCmd.Parameters.AddWithValue("?", IndSlno)
                ' Concatenating with "" turns a Nothing result, such as no report with that serial
                ' number, into an empty string; no code filter is then applied.
                IncdNames = sqlCmd.ExecuteScalar() & ""
                ' The serial-number parameter must go because the same command is reused for the
                ' main query, whose first "?" would otherwise bind to this leftover value.
                sqlCmd.Parameters.Clear()
            End If

            dtQuery = "Select ID_CODE ,initcap(IDC_DESC) IDC_DESC ,IDC_ALIAS,initcap(IMC_DESC) IMC_DESC,INCIDENTDETL.IM_CODE  "
            dtQuery += " from INCIDENTDETL,INCIDENTMAST where IDC_STATUS='Y' and INCIDENTDETL.IM_CODE=INCIDENTMAST.IM_CODE "
            ' Parameters are added in the order the clauses are appended (type code, then incident
            ' codes, then description), which is the left-to-right order of the "?" marks in the
            ' final text.
            If _typeCode <> "" Then
                dtQuery += " and INCIDENTDETL.IM_CODE=?  "
                sqlCmd.Parameters.AddWithValue("?", _typeCode)
            End If
            If IncdNames <> "" Then
                ' Continuing the example, splitting "A1','B2','C3" on "','" gives three codes, so
                ' the clause becomes "ID_CODE in (?,?,?)" with one parameter per code; a single
                ' stored code gives "in (?)".
                Dim codes() As String = Split(IncdNames, "','")
                dtQuery += " and ID_CODE in (" & String.Join(",", Enumerable.Repeat("?", codes.Length)) & " ) "
                For Each code As String In codes
                    sqlCmd.Parameters.AddWithValue("?", code)
                Next
            End If
            If _Desc <> "" Then
                dtQuery += " and upper(IDC_DESC) LIKE ?"
                sqlCmd.Parameters.AddWithValue("?", "%" & _Desc.ToUpper & "%")
            End If
            ' Sorting by the initcap type description keeps incidents of one type together; the
            ' order inside a type is left to the database.
            dtQuery += " Order by initcap(IMC_DESC)"
            sqlCmd.CommandText = dtQuery
            Using sdrIncidentTypes As OleDbDataReader = sqlCmd.ExecuteReader()
                dtLoadInds.Load(sdrIncidentTypes)
            End Using
            Return dtLoadInds
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up one person, either a patient by number or an employee by alias. Both branches
    ''' return the same five columns (Code, Name, Alias, DS_CODE, DSC_DESC), so callers read either
    ''' result the same way.
    ''' </summary>
    Public Function IncidentPersonDetl(Optional ByVal _ptno As String = "", Optional ByVal _emcode As String = "") As DataTable
        Dim dtPerson As New DataTable
        Dim sqlCmd As New OleDbCommand()
        Dim sqlCon As New OleDbConnection()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Try
            ' _ptno takes precedence when both arguments are given; the employee branch runs only
            ' when _ptno is empty.
            If (_ptno <> "") Then
                sqlCon.ConnectionString = objAppSettings.GetConnectionString()
                sqlCon.Open()
                sqlCmd.Connection = sqlCon
                ' The patient row has no alias or designation, so those three columns are empty
                ' literals that keep the column set equal to the employee branch.
                strQuery = "Select pt_no Code,ptc_ptname Name,'' Alias ,'' DS_CODE,'' DSC_DESC from patient where pt_no=? "
                sqlCmd.Parameters.AddWithValue("?", _ptno)
            ElseIf (_emcode <> "") Then
                ' Employee data is read through the payroll connection string, not the main one,
                ' so EMPLOYMAST and DESIGMAST here are the tables that connection reaches.
                sqlCon.ConnectionString = objAppSettings.GetPayrollConnectionString()
                sqlCon.Open()
                sqlCmd.Connection = sqlCon
                ' The argument is matched against EMC_ALIAS, while the returned Code column
                ' carries EM_CODE.
                strQuery = " SELECT EM_CODE Code,EMC_NAME Name, EMC_ALIAS ALIAS,employmast.DS_CODE DS_CODE,DSC_DESC FROM employmast,DesigMAST where   EMC_ALIAS =?"
                sqlCmd.Parameters.AddWithValue("?", _emcode)
                ' This clause has no placeholder, so appending it after the parameter keeps the
                ' positional order intact. NVL treats a null EML_ACTIVE as 'F', so employees with
                ' no active flag are excluded along with inactive ones.
                strQuery += " AND employmast.DS_CODE=DesigMAST.DS_CODE AND NVL(EMPLOYMAST.EML_ACTIVE,'F') <> 'F'"
            End If
            ' If both arguments are empty, no connection is opened and the text stays empty.
            ' ExecuteReader then throws, the catch logs it and the method returns Nothing.
            sqlCmd.CommandText = strQuery
            Using sdrPReason As OleDbDataReader = sqlCmd.ExecuteReader()
                dtPerson.Load(sdrPReason)
            End Using
            Return dtPerson
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active locations (HLC_STATUS 'Y') with HL_CODE and the initcap name, sorted by name,
    ''' optionally narrowed by a case-insensitive substring of the name; the result is Nothing on
    ''' error.
    ''' </summary>
    Public Function LoadIncidLocations(Optional ByVal _Desc As String = "") As DataTable
        Dim DtLoadLocations As New DataTable
        Dim sqlCmd As New OleDbCommand()
        Dim sqlCon As New OleDbConnection()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            strQuery = "SELECT HL_CODE,initcap(HLC_LOCATION) HLC_LOCATION from HK_LOCATIONS WHERE HLC_STATUS='Y' "
            If (_Desc <> "") Then
                strQuery += " AND UPPER(HLC_LOCATION) LIKE ?"
                ' The filter is upper-cased here, as in the other lookups, so _Desc in any
                ' case can match UPPER(HLC_LOCATION).
                sqlCmd.Parameters.AddWithValue("?", "%" & _Desc.ToUpper & "%")
            End If
            strQuery += " Order by HLC_LOCATION"
            sqlCmd.CommandText = strQuery
            Using sdrCreator As OleDbDataReader = sqlCmd.ExecuteReader()
                DtLoadLocations.Load(sdrCreator)
            End Using
            Return DtLoadLocations
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "IncidentEntry"

    ''' <summary>
    ''' Saves the report a user entered. PageMode "N" inserts a new row; any other value, including
    ''' the default empty string, updates the row whose IRC_SLNO the DTO already carries. In insert
    ''' mode the DTO is changed in place with the generated IRC_SLNO and IRC_INCIDNO, so the caller
    ''' can read them after a True result.
    ''' </summary>
    Public Function IncidentEntry(ByVal _QaIncdDto As IncidentReportDto, Optional ByVal PageMode As String = "") As Boolean
        Dim strQuery As String = ""
        Dim dtIncident As New DataTable
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Dim objAppSettings As New AppSettings()
        Dim Errormessage As String = ""

        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            With _QaIncdDto
                If PageMode = "N" Then

                    ' The serial number comes from FN_INCIDENTREPORT_SLNO, called with the year of
                    ' IRD_DATE as text and the session's hoCode. It must be read before the INSERT
                    ' text is built because IRC_SLNO is the first INSERT parameter.
                    strQuery = " SELECT FN_INCIDENTREPORT_SLNO(?, ?) FROM DUAL"
                    sqlCmd.CommandText = strQuery
                    sqlCmd.Parameters.AddWithValue("?", CStr(Year(.IRD_DATE)))
                    sqlCmd.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("hoCode")))
                    .IRC_SLNO = sqlCmd.ExecuteScalar() & ""
                    ' Cleared so the two function arguments do not stay at the front of the list
                    ' and shift every INSERT parameter by two positions.
                    sqlCmd.Parameters.Clear()
                    ' GetInicdNo runs on a second connection and passes the current database year
                    ' from sysdate, so the incident number is based on the current year while the
                    ' serial number above uses the year of IRD_DATE.
                    .IRC_INCIDNO = GetInicdNo()
                    strQuery = "   INSERT INTO INCIDENTREPORT("
                    strQuery += " IRC_SLNO,"
                    strQuery += "IRC_INCIDNO,"
                    strQuery += "IRD_DATE,"
                    strQuery += "HL_CODE,"
                    strQuery += "HLC_LOCATION,"
                    strQuery += "IRC_PERINVOLVED,"
                    strQuery += "PT_NO,"
                    strQuery += "EM_CODE,"
                    strQuery += "IRC_PERSONDETAILS,"
                    strQuery += "IRC_EMPNAME,IRC_EMPALIAS,IRC_EMPDESIG,IRC_OTHRDETAIL,"
                    strQuery += "IRC_INCIDENTCODES,"
                    strQuery += "IRC_INCIDENTDESC,"
                    strQuery += "IRC_REPORTEMCODE,"
                    strQuery += "IRC_REPORTEMPNAME,"
                    strQuery += "IRC_REPORTHLCODE,"
                    strQuery += "IRC_REPORTHLLOCATION,"
                    strQuery += "IRC_REPEMPDESIG,"
                    strQuery += "IRD_REPORTEDDATE,"
                    strQuery += "IRC_REPORTUSCODE,"
                    strQuery += "US_CODE,"
                    strQuery += "IRD_EDDATE,"
                    strQuery += "IRC_INCDSTATUS,"
                    strQuery += "MH_CODE )VALUES"
                    strQuery += "                ( ? ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_SLNO))
                    strQuery += "? ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCIDNO))
                    ' Dates are written into the text as to_date literals instead of being bound,
                    ' so they take no AddWithValue call. The invariant culture and the pattern
                    ' dd/MM/yyyy HH:mm:ss keep the literal matching the Oracle mask whatever the
                    ' server's culture is.
                    strQuery += "to_date('" & .IRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    strQuery += "?  ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.HL_CODE))
                    strQuery += "?  ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.HLC_LOCATION))
                    strQuery += "?  ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_PERINVOLVED))
                    strQuery += "?   ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.PT_NO))
                    strQuery += "? ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.EM_CODE))
                    strQuery += "? ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_PERSONDETAILS))
                    ' The four placeholders take employee name, alias, designation and other
                    ' detail, the same order as those four columns in the list above.
                    strQuery += "?,?,? ,?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPNAME))
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPALIAS))
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPDESIG))
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_OTHRDETAIL))
                    strQuery += "?       ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCIDENTCODES))
                    strQuery += "?       ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCIDENTDESC))
                    strQuery += "?      ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTEMCODE))
                    strQuery += "?     ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTEMPNAME))
                    strQuery += "?     ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTHLCODE))
                    strQuery += "?       ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTHLLOCATION))
                    strQuery += "?    ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPEMPDESIG))
                    ' A Date that was never set equals Nothing, the default date value, so such a
                    ' reported date is stored as null instead of that default.
                    If (.IRD_REPORTEDDATE <> Nothing) Then
                        strQuery += "to_date('" & .IRD_REPORTEDDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    Else
                        strQuery += "null,"
                    End If
                    strQuery += "?    ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTUSCODE))
                    strQuery += "?         ,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.US_CODE))
                    ' The entry time comes from the database clock, a new report always starts at
                    ' status 'E', and MH_CODE takes the session's hoCode, the same value used to
                    ' generate the serial number.
                    strQuery += "sysdate,"
                    strQuery += "'E',"
                    strQuery += "? )       "
                    sqlCmd.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("hoCode")))
                Else

                    ' Rewrites the editable columns from the DTO and records the editor in the
                    ' IRC_EDIT columns. IRC_SLNO, IRC_INCIDNO, MH_CODE and the reporter's code,
                    ' name, designation and user code keep their inserted values.
                    strQuery = "UPDATE INCIDENTREPORT SET "
                    strQuery += "IRD_DATE=to_date('" & .IRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    strQuery += "HL_CODE=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.HL_CODE))
                    strQuery += "HLC_LOCATION=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.HLC_LOCATION))
                    strQuery += "IRC_PERINVOLVED=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_PERINVOLVED))
                    strQuery += "PT_NO=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.PT_NO))
                    strQuery += "EM_CODE=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.EM_CODE))
                    strQuery += "IRC_PERSONDETAILS=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_PERSONDETAILS))
                    strQuery += "IRC_EMPDESIG=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPDESIG))
                    strQuery += "IRC_EMPNAME=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPNAME))
                    strQuery += "IRC_EMPALIAS=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EMPALIAS))
                    strQuery += "IRC_OTHRDETAIL=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_OTHRDETAIL))
                    strQuery += "IRC_INCIDENTCODES=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCIDENTCODES))
                    strQuery += "IRC_INCIDENTDESC=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCIDENTDESC))
                    strQuery += "IRC_REPORTHLCODE=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTHLCODE))
                    strQuery += "IRC_REPORTHLLOCATION=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_REPORTHLLOCATION))
                    ' Unlike the insert, an unset reported date adds no clause here, so the stored
                    ' date is kept rather than cleared.
                    If (.IRD_REPORTEDDATE <> Nothing) Then
                        strQuery += "IRD_REPORTEDDATE=to_date('" & .IRD_REPORTEDDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    End If
                    strQuery += "US_CODE=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.US_CODE))
                    strQuery += "IRD_EDDATE=sysdate,"
                    ' On update the status is taken from the DTO, so the caller must pass the
                    ' current status or the column is overwritten with whatever the DTO holds,
                    ' null included.
                    strQuery += "IRC_INCDSTATUS=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_INCDSTATUS))
                    strQuery += "IRC_EDITEMCODE=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EDITEMPCODE))
                    strQuery += "IRC_EDITEMPNAME=?,"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EDITEMPNAME))
                    ' The last SET item has no trailing comma because the WHERE clause follows
                    ' directly.
                    strQuery += "IRC_EDITEMPDESIG=?"
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_EDITEMPDESIG))
                    strQuery += " WHERE IRC_SLNO=?"
                    ' The serial number is added last to match the only "?" in the WHERE clause at
                    ' the end of the text.
                    sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_SLNO))
                End If
            End With

            sqlCmd.CommandText = strQuery
            sqlCmd.ExecuteNonQuery()
            ' The row count is not checked, so an update whose IRC_SLNO matches no row still
            ' returns True.
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the next incident number from FN_INCIDENTREPORT_NO for the current year and the
    ''' session's hoCode, on a connection of its own; returns Nothing if the call fails.
    ''' </summary>
    Public Function GetInicdNo() As String
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Dim sqNo As String = ""
        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            ' EXTRACT(Year FROM sysdate) takes the year from the database clock, not from the
            ' application server or any date on the report.
            strQuery = " SELECT FN_INCIDENTREPORT_NO(EXTRACT(Year FROM sysdate), ?) FROM DUAL"
            sqlCmd.CommandText = strQuery
            sqlCmd.Parameters.AddWithValue("?", DbValue(HttpContext.Current.Session("hoCode")))
            sqNo = sqlCmd.ExecuteScalar() & ""
            Return sqNo
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists reports newest first, filtered by serial number, incident number, a date range,
    ''' status, reporter, unassigned state and the hold or cancel flag. The WHERE text is joined by
    ''' hand. Pass at least one of _IrcSlno, IncidentNo, both dates or Status, because the UserCode,
    ''' SEARCH and cancel clauses always begin with AND and need a condition before them.
    ''' </summary>
    Public Function LoadInidEntry(ByVal _IrcSlno As String, _
                                Optional ByVal _fromdate As Date = Nothing, _
                                Optional ByVal _todate As Date = Nothing, _
                                  Optional ByVal Status As String = "", Optional IncidentNo As String = "", _
                                  Optional ByVal UserCode As String = "", Optional ByVal callfrom As String = "", Optional ByVal IsHolded As Boolean = False) As DataTable

        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Dim objAppSettings As New AppSettings()
        Dim strQuery As String = ""
        Dim dtIncd As New DataTable
        Dim Flg As Boolean = False
        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            strQuery = "   Select "
            strQuery += " IRC_SLNO,"
            strQuery += "IRC_INCIDNO,"
            strQuery += "IRD_DATE,"
            strQuery += "HL_CODE,"
            strQuery += "HLC_LOCATION,"
            strQuery += "IRC_PERINVOLVED,"
            strQuery += "PT_NO,"
            strQuery += "EM_CODE,"
            strQuery += "IRC_PERSONDETAILS,"
            strQuery += "IRC_EMPNAME,IRC_EMPDESIG,IRC_EMPALIAS,IRC_OTHRDETAIL,"
            strQuery += "IRC_INCIDENTCODES,"
            strQuery += "IRC_INCIDENTDESC,"
            strQuery += "IRC_REPORTEMCODE,"
            strQuery += "IRC_REPORTEMPNAME,"
            strQuery += "IRC_REPORTHLCODE,"
            strQuery += "IRC_REPORTHLLOCATION,"
            strQuery += "IRC_REPEMPDESIG,"
            strQuery += "IRD_REPORTEDDATE,"
            strQuery += "IRC_REPORTUSCODE,"
            strQuery += "IRC_IMMEDIATECORRECTION,"
            strQuery += "IRC_HODEMCODE,"
            strQuery += "IRC_HODNAME,"
            strQuery += "IRC_HODHLCODE,"
            strQuery += "IRC_HODHLLOCATION,"
            strQuery += "IRC_HODDESIG,"
            strQuery += "IRD_HODDATE,"
            strQuery += "IRC_HODUSCODE,"
            strQuery += "US_CODE,"
            strQuery += "IRD_EDDATE,"
            ' NVL reports a null status as 'E', and a null cancel flag as 'N' in the ISCANCEL
            ' column below; these are the values a new entry and a released hold carry.
            strQuery += "MH_CODE,NVL(IRC_INCDSTATUS,'E') INDSTATUS ,"
            'Verification / Analysis
            strQuery += "  IRC_RECEIVEDEMCODE,"
            strQuery += "  IRC_RECEIVEDEMPNAME,"
            strQuery += "  IRC_RECVDEMPDESIG,"
            strQuery += "  IRD_RECVDDATETIME,"
            strQuery += "  IRC_ADVERSEEVENT,"
            strQuery += "  IRC_NEARMISS,"
            strQuery += "  IRC_SENTIENIELEVENT,"
            strQuery += "  IRC_NOHARMERROR,"
            strQuery += "  IRC_MEDICATIONERROR,"
            strQuery += "  IRC_INCCLASSIFOTHER,"
            strQuery += "  IRC_INCIDENTCLASSFOTHERS,"
            strQuery += "  IRC_INCIDENTCLASSFREMARKS,"
            strQuery += "  IRD_EVENTDATE,"
            strQuery += "  IRC_REFERENCE,"
            strQuery += "  IRD_RCADATE,"
            strQuery += "  IRC_EVENTDETAIL,"
            strQuery += "  IRC_SEQUENCEOFEVENT,"
            strQuery += "  IRC_ISDEVIATION,"
            strQuery += "  IRC_DEVIATION,"
            strQuery += "  IRC_CAUSEEFFECTDIA,"
            strQuery += "  IRC_VERIFIEDBY,"
            strQuery += "  IRD_VERIFIEDDATE,"
            strQuery += "  IRC_VERIFIEDREMARKS,"
            strQuery += "  IRC_VERIFIEDBYEMPCODE ,"
            strQuery += "  IRC_VERIFIEDEMPDESIG,IRC_CONCERNEDHOD,NVL(IRC_CANCEL,'N') ISCANCEL,"
            strQuery += "  IRC_EDITEMCODE ,"
            strQuery += "  IRC_EDITEMPNAME ,"
            strQuery += "  IRC_EDITEMPDESIG"
            ' The WHERE clause is assembled piece by piece; Flg records whether a condition has
            ' been written yet so the status filter knows whether it needs a leading AND.
            strQuery += " from  INCIDENTREPORT where "
            If (_IrcSlno <> String.Empty) Then
                strQuery += " IRC_SLNO=?"
                sqlCmd.Parameters.AddWithValue("?", _IrcSlno)
                Flg = True
            End If

            ' This clause has no leading AND, so give either _IrcSlno or IncidentNo, not both.
            If (IncidentNo <> "") Then
                strQuery += "   IRC_INCIDNO=?  "
                sqlCmd.Parameters.AddWithValue("?", IncidentNo)
                Flg = True
            End If

            ' The range covers whole days: the from date starts at 00:00:00 and the to date ends
            ' at 23:59:59, so a report at 18:30 on the last day is included. A range applies only
            ' when both dates are set; one date alone is ignored. The first branch adds AND
            ' because a serial or incident number clause precedes it.
            If (_IrcSlno <> String.Empty Or IncidentNo <> "") And (_fromdate <> Nothing) AndAlso (_todate <> Nothing) Then
                strQuery += "  AND  IRD_DATE BETWEEN to_date('" & Format(_fromdate, "dd/MM/yyyy") & " 00:00:00', 'dd/mm/yyyy hh24:mi:ss')" &
                             " AND to_date('" & Format(_todate, "dd/MM/yyyy") & " 23:59:59', 'dd/mm/yyyy hh24:mi:ss') "
                Flg = True
            ElseIf (_fromdate <> Nothing) AndAlso (_todate <> Nothing) Then
                strQuery += "   IRD_DATE BETWEEN to_date('" & Format(_fromdate, "dd/MM/yyyy") & " 00:00:00', 'dd/mm/yyyy hh24:mi:ss')" &
                           " AND to_date('" & Format(_todate, "dd/MM/yyyy") & " 23:59:59', 'dd/mm/yyyy hh24:mi:ss') "
                Flg = True
            End If

            ' After an earlier condition the status is joined with AND; with none it opens the
            ' WHERE clause itself. The filter tests the raw column, so a row with a null status
            ' does not match "E" even though the select shows it as 'E'.
            If Flg = True And Status <> "" Then
                strQuery += " AND IRC_INCDSTATUS=?"
                sqlCmd.Parameters.AddWithValue("?", Status)
            ElseIf Flg = False And Status <> "" Then
                strQuery += " IRC_INCDSTATUS=?"
                sqlCmd.Parameters.AddWithValue("?", Status)
            End If

            ' Limits the list to reports whose IRC_REPORTEMCODE, the reporter code stored on
            ' entry, equals UserCode.
            If UserCode <> "" Then
                strQuery += " AND IRC_REPORTEMCODE=?"
                sqlCmd.Parameters.AddWithValue("?", UserCode)
            End If

            If callfrom <> "" Then
                ' SEARCH keeps only reports that HOPMapping has not yet assigned to a head of
                ' department and that are not on hold; any other callfrom value adds nothing.
                If callfrom = "SEARCH" Then
                    strQuery += " AND IRC_CONCERNEDHOD IS NULL "
                    strQuery += " AND NVL(IRC_CANCEL,'N') <> 'H'"
                End If
            End If
            ' True lists only held reports. False drops cancelled ones but keeps held ones unless
            ' SEARCH has already removed them. CancelIncident writes 'C' and HoldIncident writes
            ' 'H' or 'N'.
            If IsHolded = True Then
                strQuery += " AND NVL(IRC_CANCEL,'N')='H'"
            Else
                strQuery += " AND NVL(IRC_CANCEL,'N') <> 'C'"
            End If

            strQuery += " ORDER BY IRD_DATE DESC"

            sqlCmd.CommandText = strQuery
            Using sdrQa As OleDbDataReader = sqlCmd.ExecuteReader()
                dtIncd.Load(sdrQa)
            End Using
            Return dtIncd
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a reduced column set of one report, found by serial number, including the reporter
    ''' and head-of-department approval details; the table is empty when no row matches and Nothing
    ''' on error.
    ''' </summary>
    Public Function GetIncidentReport(ByVal SerailNo As String) As DataTable
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim objAppsettings As New AppSettings()
        Dim strQuery As String = ""
        Dim dtrReport As New DataTable
        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            strQuery = "select IRC_INCIDNO,IRD_DATE,HLC_LOCATION,PT_NO,IRC_PERSONDETAILS,EM_CODE,"
            strQuery += "   IRC_EMPDESIG, IRC_INCIDENTDESC, IRC_REPORTEMPNAME, IRC_REPEMPDESIG, IRC_REPORTHLLOCATION,"
            strQuery += "      IRC_REPORTEMCODE, IRD_REPORTEDDATE, IRC_IMMEDIATECORRECTION, IRC_HODNAME, IRC_HODDESIG, IRC_HODHLLOCATION,"
            strQuery += "      IRC_HODEMCODE,IRD_HODDATE"
            strQuery += "          from INCIDENTREPORT WHERE IRC_SLNO=?"
            sqlCmd.Parameters.AddWithValue("?", DbValue(SerailNo))
            sqlCmd.CommandText = strQuery
            Using sdrPtcm As OleDbDataReader = sqlCmd.ExecuteReader
                dtrReport.Load(sdrPtcm)
            End Using
            Return dtrReport
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Verification and Analysis"

#Region "Hod Incident Approval"

    ''' <summary>
    ''' Records the head-of-department approval on a report: immediate correction, approver details,
    ''' approval date and user. It also moves the status to 'H' and stamps IRD_EDDATE with the
    ''' database time.
    ''' </summary>
    Public Function HodIncidentApproval(ByVal _QaIncdDto As IncidentReportDto) As Boolean
        Dim strQuery As String = ""
        Dim dtIncident As New DataTable
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Dim objAppSettings As New AppSettings()
        Dim Errormessage As String = ""

        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            With _QaIncdDto

                strQuery = "update INCIDENTREPORT set "
                strQuery += "IRC_IMMEDIATECORRECTION =? ,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_IMMEDIATECORRECTION))
                strQuery += "IRC_HODEMCODE =?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODEMCODE))
                strQuery += "IRC_HODNAME =?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODNAME))
                strQuery += "IRC_HODHLCODE=?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODHLCODE))
                strQuery += "IRC_HODHLLOCATION=?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODHLLOCATION))
                strQuery += "IRC_HODDESIG=?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODDESIG))

                ' An unset approval date writes null and clears any earlier value.
                If (.IRD_HODDATE <> Nothing) Then
                    strQuery += "IRD_HODDATE = to_date('" & .IRD_HODDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                Else
                    strQuery += "IRD_HODDATE =null,"
                End If
                strQuery += "IRD_EDDATE=sysdate,"
                strQuery += "IRC_HODUSCODE=?,"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_HODUSCODE))
                ' The status is a literal with no parameter, so the next "?" after IRC_HODUSCODE
                ' is the serial number in the WHERE clause.
                strQuery += "IRC_INCDSTATUS='H' "
                strQuery += " where IRC_SLNO=?"
                sqlCmd.Parameters.AddWithValue("?", DbValue(.IRC_SLNO))

            End With
            sqlCmd.CommandText = strQuery
            Dim rowsAffected As Integer = sqlCmd.ExecuteNonQuery()
            ' Unlike IncidentEntry, success needs exactly one changed row, so an unknown serial
            ' number returns False without any logging.
            If rowsAffected = 1 Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Route cause Analysis"

    ''' <summary>
    ''' Saves the verification and root-cause analysis of a report and moves its status to 'C'. It
    ''' then replaces the preventive actions and RCA team rows when the DTO carries any. It uses
    ''' System.Data.OracleClient with named ":" placeholders and the connection string from
    ''' GetConnectionStringForFunc, unlike the OleDb methods.
    ''' </summary>
    Public Function SaveRouteCauseAnalysis(ByVal _QaIncdDto As IncidentReportDto) As Boolean
        Dim strQuery As String = ""
        Dim dtIncident As New DataTable
        Dim sqlCon As New OracleClient.OracleConnection()
        Dim sqlCmd As New OracleClient.OracleCommand()
        Dim objAppSettings As New AppSettings()
        Dim Errormessage As String = ""

        Try
            sqlCon.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon

            With _QaIncdDto
                strQuery = "update INCIDENTREPORT set "
                ' Named placeholders are matched to parameters by name, so the AddWithValue calls
                ' below can come in any order as long as every name in the text has a parameter
                ' with the same name.
                strQuery += "  IRC_RECEIVEDEMCODE =:pRecvEmCode,"
                strQuery += "  IRC_RECEIVEDEMPNAME =:pRecvEmpName,"
                strQuery += "  IRC_RECVDEMPDESIG =:pRecvEmpDesig,"

                ' Each date is either inlined as a to_date literal or set to null; an unset date
                ' clears the stored value.
                If (.IRD_RECVDDATETIME <> Nothing) Then
                    strQuery += "IRD_RECVDDATETIME = to_date('" & .IRD_RECVDDATETIME.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                Else
                    strQuery += "IRD_RECVDDATETIME =null,"
                End If
                strQuery += "  IRC_ADVERSEEVENT =:pAdverseEvent,"
                strQuery += "  IRC_NEARMISS =:pNearMiss,"
                strQuery += "  IRC_SENTIENIELEVENT =:pSentinelEvent,"
                strQuery += "  IRC_NOHARMERROR  =:pNoHarmError,"
                strQuery += "  IRC_MEDICATIONERROR =:pMedicationError,"
                strQuery += "  IRC_INCCLASSIFOTHER =:pClassifOther,"
                strQuery += "  IRC_INCIDENTCLASSFOTHERS =:pClassfOthers,"
                strQuery += "  IRC_INCIDENTCLASSFREMARKS =:pClassfRemarks,"

                If (.IRD_EVENTDATE <> Nothing) Then
                    strQuery += "IRD_EVENTDATE = to_date('" & .IRD_EVENTDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                Else
                    strQuery += "IRD_EVENTDATE =null,"
                End If

                strQuery += "  IRC_REFERENCE=:pReference,"
                If (.IRD_RCADATE <> Nothing) Then
                    strQuery += "IRD_RCADATE = to_date('" & .IRD_RCADATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                Else
                    strQuery += "IRD_RCADATE =null,"
                End If
                strQuery += "  IRC_EVENTDETAIL =:pEventDetail,  "

                strQuery += "  IRC_SEQUENCEOFEVENT=:pSequenceOfEvent,"
                strQuery += "  IRC_ISDEVIATION =:pIsDeviation,"
                strQuery += "  IRC_DEVIATION =:pDeviation, "
                strQuery += "  IRC_VERIFIEDBY= :pVerifiedBy,"
                strQuery += "  IRC_VERIFIEDBYEMPCODE =:pVerifiedByEmpCode,"
                If (.IRD_VERIFIEDDATE <> Nothing) Then
                    strQuery += "IRD_VERIFIEDDATE = to_date('" & .IRD_VERIFIEDDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                Else
                    strQuery += "IRD_VERIFIEDDATE =null,"
                End If
                strQuery += "  IRC_VERIFIEDREMARKS =:pVerifiedRemarks, "
                strQuery += " IRC_CAUSEEFFECTDIA=:CauseEffect ,"
                ' 'C' marks the analysis as done; GraphIncidentSummary counts these rows as
                ' Completed.
                strQuery += " IRC_INCDSTATUS='C' ,IRC_VERIFIEDEMPDESIG=:pVerifiedEmpDesig"
                strQuery += " where IRC_SLNO=:pSlno"

            End With
            sqlCmd.CommandText = strQuery
            ' Cleared first so the command holds exactly the parameters this statement names.
            sqlCmd.Parameters.Clear()
            sqlCmd.Parameters.AddWithValue(":pRecvEmCode", DbValue(_QaIncdDto.IRC_RECEIVEDEMCODE))
            sqlCmd.Parameters.AddWithValue(":pRecvEmpName", DbValue(_QaIncdDto.IRC_RECEIVEDEMPNAME))
            sqlCmd.Parameters.AddWithValue(":pRecvEmpDesig", DbValue(_QaIncdDto.IRC_RECVDEMPDESIG))
            sqlCmd.Parameters.AddWithValue(":pAdverseEvent", DbValue(_QaIncdDto.IRC_ADVERSEEVENT))
            sqlCmd.Parameters.AddWithValue(":pNearMiss", DbValue(_QaIncdDto.IRC_NEARMISS))
            sqlCmd.Parameters.AddWithValue(":pSentinelEvent", DbValue(_QaIncdDto.IRC_SENTIENIELEVENT))
            sqlCmd.Parameters.AddWithValue(":pNoHarmError", DbValue(_QaIncdDto.IRC_NOHARMERROR))
            sqlCmd.Parameters.AddWithValue(":pMedicationError", DbValue(_QaIncdDto.IRC_MEDICATIONERROR))
            sqlCmd.Parameters.AddWithValue(":pClassifOther", DbValue(_QaIncdDto.IRC_INCCLASSIFOTHER))
            sqlCmd.Parameters.AddWithValue(":pClassfOthers", DbValue(_QaIncdDto.IRC_INCIDENTCLASSFOTHERS))
            sqlCmd.Parameters.AddWithValue(":pClassfRemarks", DbValue(_QaIncdDto.IRC_INCIDENTCLASSFREMARKS))
            sqlCmd.Parameters.AddWithValue(":pReference", DbValue(_QaIncdDto.IRC_REFERENCE))
            sqlCmd.Parameters.AddWithValue(":pEventDetail", DbValue(_QaIncdDto.IRC_EVENTDETAIL))
            sqlCmd.Parameters.AddWithValue(":pSequenceOfEvent", DbValue(_QaIncdDto.IRC_SEQUENCEOFEVENT))
            sqlCmd.Parameters.AddWithValue(":pIsDeviation", DbValue(_QaIncdDto.IRC_ISDEVIATION))
            sqlCmd.Parameters.AddWithValue(":pDeviation", DbValue(_QaIncdDto.IRC_DEVIATION))
            sqlCmd.Parameters.AddWithValue(":pVerifiedBy", DbValue(_QaIncdDto.IRC_VERIFIEDBY))
            sqlCmd.Parameters.AddWithValue(":pVerifiedByEmpCode", DbValue(_QaIncdDto.IRC_VERIFIEDBYEMPCODE))
            sqlCmd.Parameters.AddWithValue(":pVerifiedRemarks", DbValue(_QaIncdDto.IRC_VERIFIEDREMARKS))
            sqlCmd.Parameters.AddWithValue(":CauseEffect", _QaIncdDto.IRC_CAUSEEFFECTDIA)
            sqlCmd.Parameters.AddWithValue(":pVerifiedEmpDesig", DbValue(_QaIncdDto.IRC_VERIFIEDEMPDESIG))
            sqlCmd.Parameters.AddWithValue(":pSlno", DbValue(_QaIncdDto.IRC_SLNO))
            sqlCmd.ExecuteNonQuery()
            sqlCmd.Parameters.Clear()

            'Insert Preventive Actions
            If _QaIncdDto.lstPrevActions.Count > 0 Then
                ' An empty list leaves the stored preventive actions untouched; a non-empty one
                ' replaces them all.
                Dim SlnoPa As Integer = 1
                ' Every existing action of the report is deleted before re-inserting, so entries
                ' left out of the list disappear. The rest are renumbered from 1 in list order:
                ' three actions are stored with IPN_SLNO 1, 2 and 3 whatever numbers they had
                ' before.
                strQuery = "DELETE FROM INCPREVENTIVEACTIONS WHERE IRC_SLNO=:pSlno"
                sqlCmd.CommandText = strQuery
                sqlCmd.Parameters.AddWithValue(":pSlno", DbValue(_QaIncdDto.IRC_SLNO))
                sqlCmd.ExecuteNonQuery()
                For i As Integer = 0 To _QaIncdDto.lstPrevActions.Count - 1
                    strQuery = "INSERT INTO INCPREVENTIVEACTIONS("
                    strQuery += "IRC_SLNO,"
                    strQuery += "IPN_SLNO,"
                    strQuery += "IPC_ACTIONS,"
                    strQuery += "IPC_RESPONSIBILITY,"
                    strQuery += "IPD_DUEDATE,"
                    strQuery += "IPC_REMARKS,"
                    strQuery += "IPC_STATUS)"
                    strQuery += " VALUES("
                    ' The sequence number is written into the text as a number, so only the ':'
                    ' names need parameters.
                    strQuery += " :pSlno," & SlnoPa & ","
                    strQuery += " :pActions,"
                    strQuery += " :pResponsibility,"
                    ' An unset due date is stored as null.
                    If (_QaIncdDto.lstPrevActions(i).IPD_DUEDATE <> Nothing) Then
                        strQuery += " to_date('" & _QaIncdDto.lstPrevActions(i).IPD_DUEDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    Else
                        strQuery += " null,"
                    End If
                    strQuery += " :pRemarks,"
                    strQuery += " :pStatus"
                    strQuery += ")"
                    sqlCmd.CommandText = strQuery
                    ' Cleared on each pass because each INSERT is a new text bound to the current
                    ' item's values.
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue(":pSlno", DbValue(_QaIncdDto.IRC_SLNO))
                    sqlCmd.Parameters.AddWithValue(":pActions", DbValue(_QaIncdDto.lstPrevActions(i).IPC_ACTIONS))
                    sqlCmd.Parameters.AddWithValue(":pResponsibility", DbValue(_QaIncdDto.lstPrevActions(i).IPC_RESPONSIBILITY))
                    sqlCmd.Parameters.AddWithValue(":pRemarks", DbValue(_QaIncdDto.lstPrevActions(i).IPC_REMARKS))
                    sqlCmd.Parameters.AddWithValue(":pStatus", DbValue(_QaIncdDto.lstPrevActions(i).IPC_STATUS))
                    sqlCmd.ExecuteNonQuery()
                    SlnoPa += 1
                Next
                sqlCmd.Parameters.Clear()
            End If

            'Insert Team Members
            If _QaIncdDto.lstTeamMembers.Count > 0 Then
                ' The team follows the same replace-all rule: an empty list keeps the stored
                ' members; otherwise all are deleted and re-inserted with IRN_ORDER 1, 2, 3 in
                ' list order.
                Dim Slnom As Integer = 1
                strQuery = "DELETE FROM INCIDENTRCATEAM WHERE IRC_SLNO=:pSlno"
                sqlCmd.CommandText = strQuery
                sqlCmd.Parameters.AddWithValue(":pSlno", DbValue(_QaIncdDto.IRC_SLNO))
                sqlCmd.ExecuteNonQuery()
                For i As Integer = 0 To _QaIncdDto.lstTeamMembers.Count - 1
                    strQuery = "INSERT INTO INCIDENTRCATEAM ("
                    strQuery += " IRC_SLNO,"
                    strQuery += " IRN_ORDER, "
                    strQuery += " IRC_TEAMMEMBERCODE, "
                    strQuery += " IRC_TEAMMEMBERNAME,"
                    strQuery += " IRC_MEMBERDESG"
                    strQuery += ")"
                    strQuery += " VALUES(:pSlno," & Slnom & ",:pMemberCode,"
                    strQuery += " :pMemberName,:pMemberDesg"
                    strQuery += ")"
                    sqlCmd.CommandText = strQuery
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue(":pSlno", DbValue(_QaIncdDto.IRC_SLNO))
                    sqlCmd.Parameters.AddWithValue(":pMemberCode", DbValue(_QaIncdDto.lstTeamMembers(i).IRC_TEAMMEMBERCODE))
                    sqlCmd.Parameters.AddWithValue(":pMemberName", DbValue(_QaIncdDto.lstTeamMembers(i).IRC_TEAMMEMBERNAME))
                    sqlCmd.Parameters.AddWithValue(":pMemberDesg", DbValue(_QaIncdDto.lstTeamMembers(i).IRC_MEMBERDESG))
                    sqlCmd.ExecuteNonQuery()
                    Slnom += 1
                Next
                sqlCmd.Parameters.Clear()
            End If
            Return True
        Catch ex As Exception
            ' No transaction spans the statements, so if an insert fails, the status update and
            ' the deletes that already ran stay in the database while the method returns False.
            objAppSettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the preventive actions of one report in IPN_SLNO order as slno, ActionRecm,
    ''' Responsibility, DueDate, Remarks and Status, with a constant IsRemoved of 'N' on each row;
    ''' these are the rows SaveRouteCauseAnalysis deletes and rewrites.
    ''' </summary>
    Public Function GetPreventiveActions(ByVal IncidentSlno As String) As DataTable
        Dim dtrReport As New DataTable
        Dim strQuery As String = ""
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim objAppsettings As New AppSettings()

        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            strQuery = "SELECT "
            strQuery += "    IPN_SLNO slno,"
            strQuery += "    IPC_ACTIONS ActionRecm,"
            strQuery += "    IPC_RESPONSIBILITY Responsibility,"
            strQuery += "    IPD_DUEDATE DueDate,"
            strQuery += "    IPC_REMARKS Remarks,"
            strQuery += "    IPC_STATUS Status, 'N' IsRemoved"
            strQuery += "    FROM INCPREVENTIVEACTIONS WHERE IRC_SLNO=?"
            sqlCmd.Parameters.AddWithValue("?", DbValue(IncidentSlno))
            strQuery += " ORDER BY IPN_SLNO"
            sqlCmd.CommandText = strQuery
            Using sdrQaP As OleDbDataReader = sqlCmd.ExecuteReader
                dtrReport.Load(sdrQaP)
            End Using
            Return dtrReport
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the RCA team of one report in IRN_ORDER order as Slno, RcaMemberId, RcaMembers and
    ''' Designation, with IsRemoved fixed at 'N', matching the rows SaveRouteCauseAnalysis writes.
    ''' </summary>
    Public Function GetRCAteamMembers(ByVal IncidentSlno As String) As DataTable
        Dim dtrReport As New DataTable
        Dim strQuery As String = ""
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim objAppsettings As New AppSettings()

        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            strQuery = "SELECT "
            strQuery += "    IRN_ORDER Slno,"
            strQuery += "    IRC_TEAMMEMBERCODE RcaMemberId,"
            strQuery += "    IRC_TEAMMEMBERNAME RcaMembers,"
            strQuery += "    IRC_MEMBERDESG Designation, 'N' IsRemoved"
            strQuery += "    FROM INCIDENTRCATEAM WHERE IRC_SLNO=?"
            sqlCmd.Parameters.AddWithValue("?", DbValue(IncidentSlno))
            strQuery += " ORDER BY IRN_ORDER"
            sqlCmd.CommandText = strQuery
            Using sdrQaP As OleDbDataReader = sqlCmd.ExecuteReader
                dtrReport.Load(sdrQaP)
            End Using
            Return dtrReport
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Counts reports in a date window as Total, HodApproved (status 'H') and Completed (status
    ''' 'C'). "TODAY" covers today only, "WEEKLY" today and the 7 days before (8 calendar days), and
    ''' "MONTHLY" today and the 30 days before (31 days), all by the application server's local
    ''' date.
    ''' </summary>
    Public Function GraphIncidentSummary(ByVal Type As String) As DataTable
        Dim dtrReport As New DataTable
        Dim strQuery As String = ""
        Dim sqlCon As New OleDbConnection
        Dim sqlCmd As New OleDbCommand
        Dim objAppsettings As New AppSettings()

        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            strQuery = "select count(*) Total,"
            ' count skips nulls and decode yields null unless the status matches, so each column
            ' tallies one status. Statuses E, H, H, C and null give Total 5, HodApproved 2 and
            ' Completed 1. A completed report counts only as Completed, since its status has moved
            ' on from 'H'.
            strQuery += "   count(decode(irc_incdStatus,'H','H')) HodApproved,"
            strQuery += "    count(decode(irc_incdStatus,'C','C')) Completed "
            strQuery += "    from INCIDENTREPORT Where "
            If (Type = "TODAY") Then
                ' Trunc drops the time of day from ird_date so it can be compared with a date-only
                ' literal.
                strQuery += "  Trunc(ird_date) =to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf (Type = "WEEKLY") Then
                strQuery += "  Trunc(ird_date) >=to_date('" & Date.Today.AddDays(-7).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                strQuery += " and Trunc(ird_date) <=to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            ElseIf (Type = "MONTHLY") Then
                strQuery += "  Trunc(ird_date) >=to_date('" & Date.Today.AddDays(-30).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                strQuery += " and Trunc(ird_date) <=to_date('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            ' Type must be one of the three values; any other leaves the text ending in "Where ",
            ' the query fails and the method returns Nothing. Cancelled and held reports are
            ' counted too, since IRC_CANCEL is not tested.
            sqlCmd.CommandText = strQuery
            Using sdrQaP As OleDbDataReader = sqlCmd.ExecuteReader
                dtrReport.Load(sdrQaP)
            End Using
            Return dtrReport
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "HOD Mapping"

    ''' <summary>
    ''' Returns the application user whose USERS.US_CODE equals EmCode, joined to the employee with
    ''' the same alias and that employee's designation, optionally narrowed by user name.
    ''' </summary>
    Public Function GetUserDetails(Optional ByVal Filter As String = "", Optional ByVal EmCode As String = "") As DataTable
        Dim objAppsetting As New AppSettings
        Dim dtUsers As DataTable
        Dim sqlCmd As OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim strQuery As String
        Dim payrollPostfix As String
        sqlCmd = New OleDbCommand()
        dtUsers = New DataTable()
        payrollPostfix = ""

        Try
            sqlCon.ConnectionString = objAppsetting.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            ' The value from GetPayrollUser is placed directly in front of the payroll table
            ' names, so it must already carry whatever separator a qualified table name needs.
            payrollPostfix = objAppsetting.GetPayrollUser()
            strQuery = " SELECT USERS.US_CODE, "
            strQuery = strQuery & "  USERS.USC_NAME, "
            strQuery = strQuery & "  USERS.USC_ALIAS, "
            strQuery = strQuery & "  EMPLOYMAST.EM_CODE, "
            strQuery = strQuery & "  EMPLOYMAST.EMC_NAME, "
            strQuery = strQuery & "  EMPLOYMAST.EMC_ALIAS, "
            strQuery = strQuery & "  EMPLOYMAST.DS_CODE, "
            strQuery = strQuery & "  DESIGMAST.DSC_DESC "
            strQuery = strQuery & " FROM USERS, "
            strQuery = strQuery & "  " & payrollPostfix & "EMPLOYMAST, "
            strQuery = strQuery & "  " & payrollPostfix & "DESIGMAST "
            strQuery = strQuery & " WHERE USERS.EMC_ALIAS =EMPLOYMAST.EMC_ALIAS "
            ' The (+) outer join keeps an employee with no designation row; DSC_DESC is then null.
            strQuery = strQuery & " AND EMPLOYMAST.DS_CODE=DESIGMAST.DS_CODE(+) "
            strQuery = strQuery & " AND USERS.US_CODE     =?"
            sqlCmd.Parameters.AddWithValue("?", DbValue(EmCode))
            If (Filter <> "") Then
                ' The filter is upper-cased but USC_NAME is compared as stored, so it matches only
                ' where the name is stored in capitals; it narrows the single US_CODE match
                ' further.
                strQuery = strQuery & " and USERS.USC_NAME LIKE ?"
                sqlCmd.Parameters.AddWithValue("?", "%" & Filter.ToUpper & "%")
            End If
            sqlCmd.CommandText = strQuery
            Using objReader As OleDbDataReader = sqlCmd.ExecuteReader
                dtUsers.Load(objReader)
            End Using
            Return dtUsers
        Catch ex As Exception
            objAppsetting.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            ' Close comes before Dispose; closing a connection that never opened, for example when
            ' Open failed, does not throw.
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Assigns a head of department to each listed report by writing IRC_CONCERNEDHOD, one UPDATE
    ''' per DTO on the same connection. Once set, the report drops out of LoadInidEntry calls made
    ''' with callfrom "SEARCH".
    ''' </summary>
    Public Function HOPMapping(ByVal _lstIncidentHOD As List(Of IncidentReportDto)) As Boolean
        Dim objAppsettings As New AppSettings()
        Dim dtb As New DataTable
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            Dim sqlQuery As String
            If (_lstIncidentHOD.Count > 0) Then
                For index = 0 To _lstIncidentHOD.Count - 1 Step 1
                    sqlQuery = "UPDATE INCIDENTREPORT SET IRC_CONCERNEDHOD =?"
                    sqlQuery = sqlQuery & " WHERE IRC_SLNO=?"
                    sqlCmd.CommandText = sqlQuery
                    ' Cleared on each pass so the command holds exactly two parameters, HOD then
                    ' serial number, in the order of the two "?" marks.
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("?", DbValue(_lstIncidentHOD(index).IRC_CONCERNEDHOD))
                    sqlCmd.Parameters.AddWithValue("?", DbValue(_lstIncidentHOD(index).IRC_SLNO))
                    sqlCmd.ExecuteNonQuery()
                Next
                ' True means every update ran without an exception; updates that matched no row
                ' are not detected, and an exception part-way leaves the earlier rows updated.
                Return True
            End If
            ' Reached only with an empty list; Nothing returned from a Boolean function becomes
            ' False.
            Return Nothing
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active registered employees (Reg_User status 'Y', positive USID) who have AP_RIGHTS
    ''' rows, with their designation and any application user sharing their alias, sorted by
    ''' employee name.
    ''' </summary>
    Public Function GetHODlist() As DataTable
        Dim objAppsetting As New AppSettings
        Dim dtUsers As DataTable
        Dim sqlCmd As OleDbCommand
        Dim sqlCon As New OleDbConnection
        Dim strQuery As String
        Dim payrollPostfix As String

        sqlCmd = New OleDbCommand()
        dtUsers = New DataTable()
        payrollPostfix = ""

        Try
            sqlCon.ConnectionString = objAppsetting.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            payrollPostfix = objAppsetting.GetPayrollUser()
            ' DISTINCT collapses rows that the AP_RIGHTS join repeats with identical selected
            ' values for the same user.
            strQuery = "SELECT DISTINCT Employmast.em_code, "
            strQuery = strQuery & "  emc_name, "
            strQuery = strQuery & "  Employmast.emc_alias , "
            strQuery = strQuery & "  Employmast.DS_CODE, "
            strQuery = strQuery & "  DESIGMAST.DSC_DESC, "
            strQuery = strQuery & "  AP_RIGHTS.USID, "
            strQuery = strQuery & "  USERS.US_CODE, "
            strQuery = strQuery & "  USERS.USC_NAME, "
            strQuery = strQuery & "  USERS.USC_ALIAS "
            ' Reg_User, Employmast, AP_RIGHTS and DESIGMAST take the payroll prefix, while USERS
            ' is read without one.
            strQuery = strQuery & " FROM " & payrollPostfix & "Reg_User , "
            strQuery = strQuery & "  " & payrollPostfix & "Employmast , "
            strQuery = strQuery & "  " & payrollPostfix & "AP_RIGHTS, "
            strQuery = strQuery & "  " & payrollPostfix & "DESIGMAST, "
            strQuery = strQuery & "  USERS "
            strQuery = strQuery & " WHERE Reg_User.Status             = 'Y' "
            strQuery = strQuery & " AND Reg_User.Usid                 > 0 "
            strQuery = strQuery & " AND Reg_User.Em_Code              = Employmast.Em_Code "
            ' Eml_Active is compared without NVL, and a null never satisfies <> 'F', so employees
            ' with no active flag are left out, as in IncidentPersonDetl.
            strQuery = strQuery & " AND Employmast.Eml_Active <> 'F' "
            strQuery = strQuery & " AND AP_RIGHTS.USID         =Reg_User.USID "
            strQuery = strQuery & " AND Employmast.DS_CODE     =DESIGMAST.DS_CODE(+) "
            ' These (+) outer joins keep employees with no designation or no USERS row; those
            ' columns come back null.
            strQuery = strQuery & " AND Employmast.EMC_ALIAS   =USERS.EMC_ALIAS(+) "
            strQuery = strQuery & " ORDER BY Employmast.EMC_NAME"

            sqlCmd.CommandText = strQuery
            Using objReader As OleDbDataReader = sqlCmd.ExecuteReader
                dtUsers.Load(objReader)
            End Using
            Return dtUsers
        Catch ex As Exception
            objAppsetting.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

#Region "Cancel Incidents"

    ''' <summary>
    ''' Marks a report cancelled by setting IRC_CANCEL to 'C' with the reason, the session's
    ''' USERCODE and the database time. LoadInidEntry then leaves it out in every mode. Returns True
    ''' even when no row matched the serial number.
    ''' </summary>
    Public Function CancelIncident(ByVal IrcSlno As String, Optional ByVal Reason As String = "") As Boolean
        Dim objAppsettings As New AppSettings()
        Dim dtb As New DataTable
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            Dim sqlQuery As String
            ' The three parameters follow the "?" order: reason, user code, serial number.
            sqlQuery = "UPDATE INCIDENTREPORT SET IRC_CANCEL='C',IRC_CANCELREASON=?,IRC_CANCELUSCODE=?,IRD_CANCELDATE=sysdate WHERE IRC_SLNO=?   "
            sqlCmd.Parameters.AddWithValue("?", DbValue(Reason))
            sqlCmd.Parameters.AddWithValue("?", DbValue(Web.HttpContext.Current.Session("USERCODE")))
            sqlCmd.Parameters.AddWithValue("?", DbValue(IrcSlno))
            sqlCmd.CommandText = sqlQuery
            sqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Puts a report on hold or releases it. Status "Hold", matched exactly and case-sensitively,
    ''' sets IRC_CANCEL to 'H' and records the session user; any other value sets 'N' and clears the
    ''' hold user. A held report appears in LoadInidEntry when IsHolded is True, or with IsHolded
    ''' False outside SEARCH.
    ''' </summary>
    Public Function HoldIncident(ByVal IrcSlno As String, Status As String) As Boolean
        Dim objAppsettings As New AppSettings()
        Dim dtb As New DataTable
        Dim sqlCon As New OleDbConnection()
        Dim sqlCmd As New OleDbCommand()
        Try
            sqlCon.ConnectionString = objAppsettings.GetConnectionString()
            sqlCon.Open()
            sqlCmd.Connection = sqlCon
            Dim sqlQuery As String
            If Status = "Hold" Then
                sqlQuery = "UPDATE INCIDENTREPORT SET IRC_CANCEL='H',IRC_HOLDUSCODE=? WHERE IRC_SLNO=?   "
                sqlCmd.Parameters.AddWithValue("?", DbValue(Web.HttpContext.Current.Session("USERCODE")))
                sqlCmd.Parameters.AddWithValue("?", DbValue(IrcSlno))
            Else
                ' This branch does not check the current flag, so it also turns a cancelled 'C'
                ' report back to 'N'; the NVL filters in LoadInidEntry treat 'N' and null alike.
                sqlQuery = "UPDATE INCIDENTREPORT SET IRC_CANCEL='N',IRC_HOLDUSCODE=NULL WHERE IRC_SLNO=?   "
                sqlCmd.Parameters.AddWithValue("?", DbValue(IrcSlno))
            End If

            sqlCmd.CommandText = sqlQuery
            sqlCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            objAppsettings.SaveTextToFile("QaIncidentReportDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlCon.Close()
            sqlCmd.Dispose()
            sqlCon.Dispose()
        End Try
    End Function

#End Region

End Class
