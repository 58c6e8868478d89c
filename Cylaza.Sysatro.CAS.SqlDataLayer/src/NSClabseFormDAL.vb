' Reads and writes one kind of form kept in three Oracle tables through OleDb: a header row in
' CLABSIFORM keyed by CFN_SLNO, plus child rows in CLABSIFORMDETL and CLABSIABHISTORY that repeat
' that CFN_SLNO beside a per-form count. Every public method opens its own connection from
' AppSettings.GetConnectionString. Each one builds SQL with positional "?" markers, fills them in
' order through AddParameter, and disposes the command and connection in Finally. Read methods
' return a DataTable, or Nothing on error. Write methods run all their statements in one
' transaction and return True or False. Errors are logged through AppSettings.SaveTextToFile
' together with the current request's URL and are not rethrown, so callers see a failure only as
' Nothing or False.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Public Class NSClabseFormDAL

    Private _appSetting As AppSettings
    Private _oleDbTrans As OleDbTransaction

    ''' <summary>
    ''' Each method below builds its own AppSettings and connection, so an instance keeps no
    ''' connection or transaction open between calls.
    ''' </summary>
    Public Sub New()
        _appSetting = New AppSettings
    End Sub

    ''' <summary>
    ''' OleDb binds parameters by position, not by name, so calls here must come in the same order
    ''' as the "?" markers in the SQL text; the name "?" is only a placeholder. A Nothing value
    ''' becomes an empty string, which Oracle stores and compares as NULL. Example:
    ''' AddParameter(cmd, Nothing) puts "" into the next slot.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then
            value = ""
        End If
        cmd.Parameters.AddWithValue("?", value)
    End Sub

    ''' <summary>
    ''' Returns the form rows for one PT_NO and IP_NO pair, highest CFN_SLNO first, optionally
    ''' narrowed to a single CFN_SLNO. Returns Nothing on any error, so callers must tell Nothing
    ''' apart from an empty table, which means no matching rows.
    ''' </summary>
    Public Function LoadCLABSEFormDetails(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim clabsiDTTable As DataTable
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim strSQL As String = ""
        clabsiDTTable = New DataTable
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn

            ' The to_char mask uses a 12-hour clock with a meridian marker, so a stored 14:07:09
            ' reads back as 02:07:09 PM. Code that parses these strings must use the same pattern.
            strSQL = "SELECT A.CFN_SLNO,A.CFC_DIAGNOSIS,to_char(A.CFD_DEVICEDATE,'dd/mm/yyyy hh:mi:ss AM') AS DEVICEDATE,"
            strSQL += "A.CFC_DEVICEPLACE,A.CFN_CENTRALLINEDAYS,to_char(A.CFD_EVENTDATE,'dd/mm/yyyy hh:mi:ss AM') AS EVENTDATE,"
            strSQL += " A.CFC_PATIENTHISTORY From CLABSIFORM A  Where  PT_NO=? AND IP_NO=?    "
            ' PtNo and IpNo are bound first because their markers come first. The optional
            ' CFN_SLNO marker is appended after them, which keeps the text and the parameter order
            ' aligned.
            AddParameter(oracmd, PtNo)
            AddParameter(oracmd, IpNo)
            If slno <> "" Then
                strSQL = strSQL + "  AND CFN_SLNO =? "
                AddParameter(oracmd, slno)
            End If
            strSQL += "order by CFN_SLNO desc"
            oracmd.CommandText = strSQL

            ' Load copies every row into the table before Using closes the reader. The Return that
            ' follows still passes through Finally, which disposes the command and connection.
            Using oradatareader As OleDbDataReader = oracmd.ExecuteReader()
                clabsiDTTable.Load(oradatareader)
            End Using
            Return clabsiDTTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Saves one form together with its detail list and its history list inside one transaction.
    ''' Mode "S" inserts a new form under a fresh CFN_SLNO, then inserts the list items. Mode "E"
    ''' updates the form identified by _NSClabsiDto.CFNSLNO, then inserts, updates or deletes list
    ''' items according to their IsSaved, IsEdited and IsRemoved flags. Any other mode, including
    ''' the default "", runs no statement, commits the empty transaction and returns True. On an
    ''' exception, everything done so far is rolled back and False is returned.
    ''' </summary>
    Public Function SaveCLABSEFormDetails(ByVal _NSClabsiDto As NSClabseFormDto, ByVal _NSClabsiListDto As List(Of NSClabseFormDto), ByVal _NSClabsiABHListDto As List(Of NSClabseFormDto), Optional ByVal mode As String = "") As Boolean

        Dim objAppSettings As New AppSettings
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim oraTrans As OleDb.OleDbTransaction = Nothing
        Dim sql As String = ""
        Dim slno As String = ""
        ' These counters number the child rows of a new form. They advance only when a row is
        ' actually inserted, so the counts run consecutively from 1.
        Dim clabsiSerialNo = 1
        Dim ABHSerialNo = 1
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn
            ' The transaction is attached to the command before any statement runs, because OleDb
            ' rejects a command on a connection with a pending transaction unless the command
            ' carries that transaction.
            oraTrans = oraconn.BeginTransaction()
            oracmd.Transaction = oraTrans
            If mode = "S" Then
                With _NSClabsiDto
                    ' The new key is the table-wide maximum CFN_SLNO plus one; nvl turns an empty
                    ' table's NULL into 0. Example: an empty table gives 0 + 1 = 1, and a maximum
                    ' of 41 gives 42. That value is stored in slno as the string "42" and reused
                    ' for every child row below.
                    sql = "Select nvl(max(CFN_SLNO),0) CFN_SLNO from CLABSIFORM "
                    oracmd.CommandText = sql
                    slno = (oracmd.ExecuteScalar() + 1)
                    oracmd.Parameters.Clear()
                    sql = " INSERT INTO CLABSIFORM ( "
                    sql += " CFN_SLNO,CFC_DIAGNOSIS,CFC_PATIENTHISTORY,CFD_DEVICEDATE,CFC_DEVICEPLACE,CFN_CENTRALLINEDAYS,"
                    ' The optional CFD_EVENTDATE column is added here, and its to_date marker is
                    ' added under the same test further down. Changing one condition without the
                    ' other would misalign the columns and the values.
                    If (.Dateofevent <> Nothing) Then
                        sql += "CFD_EVENTDATE,"
                    End If
                    sql += " PT_NO, IP_NO,DO_CODE,MH_CODE,US_CODE,CFD_EDDATE "
                    sql += " ) VALUES ( "
                    sql = sql & " ? ,"
                    AddParameter(oracmd, slno)
                    sql = sql & " ?,"
                    AddParameter(oracmd, .Diagnosis)
                    sql = sql & " ?,"
                    AddParameter(oracmd, .HistoryofPatient)
                    ' The date travels as text and Oracle's to_date parses it. The .NET pattern HH
                    ' gives a 24-hour hour and the invariant culture fixes the separators, which
                    ' matches the hh24 mask. So a time of 2:07:09 in the afternoon is sent as
                    ' 14:07:09.
                    sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    AddParameter(oracmd, .DeviceInsertionDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    sql = sql & " ?,?,"
                    AddParameter(oracmd, .DeviceInsertionPlace)
                    AddParameter(oracmd, .CentralLineDays)
                    If (.Dateofevent <> Nothing) Then
                        sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                        AddParameter(oracmd, .Dateofevent.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    sql = sql & " ?,"
                    AddParameter(oracmd, .PT_NO)
                    sql = sql & " ?,"
                    AddParameter(oracmd, .IP_NO)
                    sql = sql & " ?,"
                    AddParameter(oracmd, .DoCode)
                    sql = sql & " ?, "
                    ' MH_CODE and US_CODE come from the ASP.NET session keys "hoCode" and
                    ' "UserCode". A missing key yields Nothing, which AddParameter turns into an
                    ' empty string.
                    AddParameter(oracmd, HttpContext.Current.Session("hoCode"))
                    sql = sql & " ?, "
                    AddParameter(oracmd, HttpContext.Current.Session("UserCode"))
                    ' CFD_EDDATE takes the database server's clock through sysdate, not the web
                    ' server's clock.
                    sql = sql & " sysdate"
                    sql = sql & ")"
                    oracmd.CommandText = sql
                    oracmd.ExecuteNonQuery()

                End With
                ' Items without a ClabsiDate are skipped and use up no count. Example: with three
                ' items where the second has no date, the inserted rows get CDN_CNT 1 and 2.
                For Each item In _NSClabsiListDto
                    With item
                        If Not (item.ClabsiDate = Nothing) Then
                            ' The previous statement's parameters must be cleared first; otherwise
                            ' its values would fill the first markers of the new statement.
                            oracmd.Parameters.Clear()
                            sql = " INSERT INTO CLABSIFORMDETL(CFN_SLNO,CDN_CNT,"
                            If (item.ClabsiDate <> Nothing) Then
                                sql += "CDD_DATE , "
                            End If
                            sql += " CDN_TLC,CDC_FEVER,CDC_SPECIMEN,CDC_CULTUREREPORT)"
                            sql = sql + " VALUES(?,?,"
                            AddParameter(oracmd, slno)
                            AddParameter(oracmd, CStr(clabsiSerialNo))
                            If (item.ClabsiDate <> Nothing) Then
                                sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.ClabsiDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            sql = sql & " ?,?,?,?)"
                            ' Text values are trimmed of surrounding spaces before binding.
                            AddParameter(oracmd, Trim(item.TLC))
                            AddParameter(oracmd, Trim(item.Fever))
                            AddParameter(oracmd, Trim(item.Specimen))
                            AddParameter(oracmd, Trim(item.CulutreReport))
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                            clabsiSerialNo = clabsiSerialNo + 1
                        End If
                    End With
                Next


                ' AHDate is required for a history row, while the start and stop dates are
                ' optional. Each optional date adds its column and its to_date marker under the
                ' same test and in the same order, so the value list lines up with the column
                ' list. Example: a row with only a start date writes CHD_DATE, CHD_STARTDATE and
                ' CHN_DAYS, with three markers after the two key markers.
                For Each item In _NSClabsiABHListDto
                    With item
                        If Not (item.AHDate = Nothing) Then
                            oracmd.Parameters.Clear()
                            sql = " INSERT INTO CLABSIABHISTORY(CFN_SLNO,CHN_CNT,CHD_DATE,"
                            If (item.AHStartedon <> Nothing) Then
                                sql += "CHD_STARTDATE,"
                            End If
                            If (item.AHStoppedon <> Nothing) Then
                                sql += "CHD_STOPDATE,"
                            End If
                            sql += "CHN_DAYS)"
                            sql = sql + " VALUES(?,?,"
                            AddParameter(oracmd, slno)
                            AddParameter(oracmd, CStr(ABHSerialNo))
                            sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            AddParameter(oracmd, item.AHDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            If Not (item.AHStartedon = Nothing) Then
                                sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.AHStartedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            If Not (item.AHStoppedon = Nothing) Then
                                sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.AHStoppedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            sql = sql & "?)"
                            AddParameter(oracmd, item.noofdays)
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                            ABHSerialNo = ABHSerialNo + 1
                        End If
                    End With
                Next
            ElseIf mode = "E" Then
                With _NSClabsiDto
                    oracmd.Parameters.Clear()
                    ' The update targets the existing form by CFNSLNO. It refreshes DO_CODE, the
                    ' two session codes, the entered fields and CFD_EDDATE.
                    sql = " UPDATE CLABSIFORM SET DO_CODE = ?,"
                    AddParameter(oracmd, .DoCode)
                    sql = sql & "MH_CODE = ?,"
                    AddParameter(oracmd, HttpContext.Current.Session("hoCode"))
                    sql = sql & "US_CODE = ?,"
                    AddParameter(oracmd, HttpContext.Current.Session("UserCode"))
                    sql = sql & "CFC_DIAGNOSIS = ?,"
                    AddParameter(oracmd, .Diagnosis)
                    sql = sql & " CFD_DEVICEDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    AddParameter(oracmd, .DeviceInsertionDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    sql = sql & " CFC_DEVICEPLACE = ?,"
                    AddParameter(oracmd, .DeviceInsertionPlace)
                    sql = sql & "CFN_CENTRALLINEDAYS = ?,"
                    AddParameter(oracmd, .CentralLineDays)
                    ' An unset event date leaves the stored CFD_EVENTDATE as it is, because the
                    ' column is simply left out of the SET list.
                    If Not (.Dateofevent = Nothing) Then
                        sql = sql & " CFD_EVENTDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                        AddParameter(oracmd, .Dateofevent.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    End If
                    sql = sql & " CFC_PATIENTHISTORY = ?,"
                    AddParameter(oracmd, .HistoryofPatient)
                    sql = sql & " CFD_EDDATE = sysdate Where CFN_SLNO = ?"
                    AddParameter(oracmd, .CFNSLNO)
                    oracmd.CommandText = sql
                    oracmd.ExecuteNonQuery()
                End With


                ' Each item goes through three separate checks in order. It is inserted if it is
                ' unsaved and has a date, updated if it is saved and edited, and deleted if it is
                ' removed. One item can trigger more than one of these. For example, a new dated
                ' item that is also marked removed is inserted and then deleted in the same
                ' transaction, leaving no row.
                For Each item In _NSClabsiListDto

                    With item
                        ' Rows that are already stored are not inserted again; the empty branch
                        ' only prevents the insert test below from running.
                        If (item.IsSaved = True) Then

                        ElseIf Not (item.ClabsiDate = Nothing) Then
                            oracmd.Parameters.Clear()
                            sql = " INSERT INTO CLABSIFORMDETL(CFN_SLNO,CDN_CNT,CDD_DATE,CDN_TLC,CDC_FEVER,CDC_SPECIMEN,CDC_CULTUREREPORT)"
                            sql = sql + " VALUES(?,?,"
                            ' In edit mode the count comes from the item's SerialNo, not from a
                            ' local counter, so new rows get whatever count the caller assigned.
                            AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                            AddParameter(oracmd, item.SerialNo)
                            sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            AddParameter(oracmd, item.ClabsiDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            sql = sql & " ?,?,?,?)"
                            AddParameter(oracmd, Trim(item.TLC))
                            AddParameter(oracmd, Trim(item.Fever))
                            AddParameter(oracmd, Trim(item.Specimen))
                            AddParameter(oracmd, Trim(item.CulutreReport))
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()

                        End If
                        ' And evaluates both flags. The update is matched on the form key plus
                        ' CDN_CNT, so it touches only rows with this form and this count.
                        If (item.IsEdited And item.IsSaved) Then
                            oracmd.Parameters.Clear()
                            sql = " UPDATE CLABSIFORMDETL SET "
                            ' When there is no date, the CDD_DATE assignment is left out and the
                            ' stored date is kept.
                            If Not (item.ClabsiDate = Nothing) Then
                                sql = sql & " CDD_DATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.ClabsiDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If

                            sql = sql & " CDN_TLC = ?,CDC_FEVER = ?,"
                            AddParameter(oracmd, item.TLC)
                            AddParameter(oracmd, Trim(item.Fever))
                            sql = sql & " CDC_SPECIMEN = ?,CDC_CULTUREREPORT = ?"
                            AddParameter(oracmd, item.Specimen)
                            AddParameter(oracmd, item.CulutreReport)
                            sql = sql & "  Where CFN_SLNO = ? and CDN_CNT=?"
                            AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                            AddParameter(oracmd, item.SerialNo)
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                        End If
                        ' The delete runs after any insert or update for the same item, so a
                        ' removed item ends with no row whatever its other flags are.
                        If (item.IsRemoved = True) Then
                            oracmd.Parameters.Clear()
                            sql = "DELETE FROM  CLABSIFORMDETL "
                            sql = sql & " where CFN_SLNO = ? and CDN_CNT=? "
                            AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                            AddParameter(oracmd, item.SerialNo)
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                        End If
                    End With
                Next


                ' The history list follows the same order of insert, update and delete as the
                ' detail list, with AHDate as the required date.
                For Each item In _NSClabsiABHListDto
                    With item
                        If (item.IsSaved = True) Then

                        ElseIf Not (item.AHDate = Nothing) Then
                            oracmd.Parameters.Clear()
                            sql = " INSERT INTO CLABSIABHISTORY(CFN_SLNO,CHN_CNT,CHD_DATE,"
                            If (item.AHStartedon <> Nothing) Then
                                sql += "CHD_STARTDATE,"
                            End If
                            If (item.AHStoppedon <> Nothing) Then
                                sql += "CHD_STOPDATE,"
                            End If
                            sql += "CHN_DAYS)"
                            sql = sql + " VALUES(?,?,"
                            AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                            AddParameter(oracmd, item.SerialNo)
                            sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                            AddParameter(oracmd, item.AHDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            If Not (item.AHStartedon = Nothing) Then
                                sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.AHStartedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            If Not (item.AHStoppedon = Nothing) Then
                                sql = sql & " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.AHStoppedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                            End If
                            sql = sql & "?)"
                            AddParameter(oracmd, item.noofdays)
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                        End If
                        If (item.IsEdited And item.IsSaved) Then
                            ' An edited history row with no AHDate is not updated, because this
                            ' statement always writes CHD_DATE.
                            If Not (item.AHDate = Nothing) Then
                                oracmd.Parameters.Clear()
                                sql = " UPDATE CLABSIABHISTORY SET "
                                sql = sql & " CHD_DATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                AddParameter(oracmd, item.AHDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                                If Not (item.AHStartedon = Nothing) Then
                                    sql = sql & " CHD_STARTDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                    AddParameter(oracmd, item.AHStartedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                                End If
                                If Not (item.AHStoppedon = Nothing) Then
                                    sql = sql & " CHD_STOPDATE = to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                                    AddParameter(oracmd, item.AHStoppedon.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                                End If
                                sql = sql & " CHN_DAYS = ?"
                                AddParameter(oracmd, item.noofdays)
                                sql = sql & " Where CFN_SLNO = ? and CHN_CNT=?"
                                AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                                AddParameter(oracmd, item.SerialNo)
                                oracmd.CommandText = sql
                                oracmd.ExecuteNonQuery()
                            End If

                        End If
                        If (item.IsRemoved = True) Then
                            oracmd.Parameters.Clear()
                            sql = "DELETE FROM  CLABSIABHISTORY "
                            sql = sql & " where  CFN_SLNO = ? and CHN_CNT=? "
                            AddParameter(oracmd, _NSClabsiDto.CFNSLNO)
                            AddParameter(oracmd, item.SerialNo)
                            oracmd.CommandText = sql
                            oracmd.ExecuteNonQuery()
                        End If
                    End With
                Next
            End If

            ' The commit happens only after every statement has succeeded. The explicit Close here
            ' is followed by Dispose in Finally.
            oraTrans.Commit()
            oraconn.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure came before BeginTransaction, for
            ' example a failed Open; in that case there is nothing to roll back.
            If oraTrans IsNot Nothing Then
                If oraTrans IsNot Nothing Then oraTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the raw CLABSIFORM columns for printing. With slno, it returns that form for the
    ''' PT_NO and IP_NO pair. Without slno, the subquery picks the highest CFN_SLNO for the pair. If
    ''' the pair has no forms, MAX yields NULL, the equality matches nothing, and an empty table
    ''' comes back.
    ''' </summary>
    Public Function LoadCLABSEFormDetailsPrint(ByVal PtNo As String, ByVal IpNo As String, Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim clabsiDTTable As DataTable
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim strSQL As String = ""
        clabsiDTTable = New DataTable
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn
            ' Both branches bind PtNo and then IpNo in marker order; only the first branch adds a
            ' third marker.
            If Not slno = "" Then
                strSQL = "SELECT * From CLABSIFORM Where   "
                strSQL = strSQL & " PT_NO=? "
                AddParameter(oracmd, PtNo)
                strSQL = strSQL & " AND IP_NO=? "
                AddParameter(oracmd, IpNo)
                strSQL = strSQL & " AND CFN_SLNO =? "
                AddParameter(oracmd, slno)
            Else
                strSQL = "SELECT * From CLABSIFORM Where CFN_SLNO =(SELECT MAX(CFN_SLNO) slno from CLABSIFORM where  "
                strSQL = strSQL & " PT_NO=? "
                AddParameter(oracmd, PtNo)
                strSQL = strSQL & " AND IP_NO=?"
                AddParameter(oracmd, IpNo)
                strSQL = strSQL & ")"
            End If

            oracmd.CommandText = strSQL

            Using oradatareader As OleDbDataReader = oracmd.ExecuteReader()
                clabsiDTTable.Load(oradatareader)
            End Using
            Return clabsiDTTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the detail rows of one form, numbered by ROW_NUMBER in CDN_CNT order. ItemSlno runs
    ''' 1..n even when the counts have gaps: counts 1, 3, 4 give ItemSlno 1, 2, 3, while Count keeps
    ''' 1, 3, 4. The constant columns Saved 1, Removed 0 and Edited 0 give each loaded row the state
    ''' of a stored, unchanged row. With the default empty slno, the filter compares against an
    ''' empty string, which Oracle treats as NULL, so no rows are returned.
    ''' </summary>
    Public Function LoadClabsiDetails(Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim clabsiDTTable As DataTable
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim strSQL As String = ""
        clabsiDTTable = New DataTable
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn
            strSQL = "SELECT ROW_NUMBER() OVER(ORDER BY A.CDN_CNT ASC) AS ItemSlno, " &
                       " A.CFN_SLNO,A.CDN_CNT Count,to_char(A.CDD_DATE,'dd/mm/yyyy hh:mi:ss AM') AS clabsidetldate,"
            strSQL += "A.CDN_TLC TLC,A.CDC_SPECIMEN Specimen,A.CDC_FEVER Fever,A.CDC_CULTUREREPORT CultureReport,1 Saved,0 Removed,0 Edited"
            strSQL += " From CLABSIFORMDETL A   "
            strSQL = strSQL & " Where  A.CFN_SLNO =? "
            AddParameter(oracmd, slno)
            oracmd.CommandText = strSQL

            Using oradatareader As OleDbDataReader = oracmd.ExecuteReader()
                clabsiDTTable.Load(oradatareader)
            End Using
            Return clabsiDTTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Works the same way for history rows. ItemSlno renumbers CHN_CNT from 1, and the three dates
    ''' come back as 12-hour text with AM or PM. A NULL start or stop date stays NULL. The Saved,
    ''' Removed and Edited constants mark every row as stored and unchanged.
    ''' </summary>
    Public Function LoadAntibioticDetails(Optional ByVal slno As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim clabsiDTTable As DataTable
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim strSQL As String = ""
        clabsiDTTable = New DataTable
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn
            strSQL = " SELECT ROW_NUMBER() OVER(ORDER BY A.CHN_CNT ASC) AS ItemSlno,A.CFN_SLNO,A.CHN_CNT Count,to_char(A.CHD_DATE,'dd/mm/yyyy hh:mi:ss AM') AS ABDate,"
            strSQL += "to_char(A.CHD_STARTDATE,'dd/mm/yyyy hh:mi:ss AM') AS ABStartedon,to_char(A.CHD_STOPDATE,'dd/mm/yyyy hh:mi:ss AM') AS ABStoppedon,A.CHN_DAYS Noofdays,1 Saved,0 Removed,0 Edited"
            strSQL += " From CLABSIABHISTORY A   "
            strSQL = strSQL & " Where A.CFN_SLNO =? "
            AddParameter(oracmd, slno)
            oracmd.CommandText = strSQL

            Using oradatareader As OleDbDataReader = oracmd.ExecuteReader()
                clabsiDTTable.Load(oradatareader)
            End Using
            Return clabsiDTTable

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes one form and all its child rows in a single transaction: history first, then
    ''' details, then the form row, so no child row is left under a missing form. If any delete
    ''' fails, all three are rolled back and False is returned. ExecuteScalar runs each DELETE and
    ''' its result is not used. A CFN_SLNO with no rows deletes nothing and still returns True.
    ''' </summary>
    Public Function DeleteCabsiEntry(ByVal slno As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim oraconn As OleDbConnection
        Dim oracmd As New OleDbCommand()
        oraconn = New OleDbConnection()
        Dim oraTrans As OleDb.OleDbTransaction = Nothing
        Dim sql As String = ""
        Try
            oraconn.ConnectionString = objAppSettings.GetConnectionString()
            oraconn.Open()
            oracmd.Connection = oraconn
            oraTrans = oraconn.BeginTransaction()
            oracmd.Transaction = oraTrans
            sql = " DELETE FROM CLABSIABHISTORY  WHERE CFN_SLNO =? "
            oracmd.Parameters.Clear()
            AddParameter(oracmd, slno)
            oracmd.CommandText = sql
            oracmd.ExecuteScalar()
            sql = " DELETE FROM CLABSIFORMDETL  WHERE CFN_SLNO =? "
            oracmd.Parameters.Clear()
            AddParameter(oracmd, slno)
            oracmd.CommandText = sql
            oracmd.ExecuteScalar()


            sql = " DELETE FROM CLABSIFORM  WHERE CFN_SLNO =? "
            oracmd.Parameters.Clear()
            AddParameter(oracmd, slno)
            oracmd.CommandText = sql
            oracmd.ExecuteScalar()
            oraTrans.Commit()
            oraconn.Close()
            Return True
        Catch ex As Exception
            If oraTrans IsNot Nothing Then
                If oraTrans IsNot Nothing Then oraTrans.Rollback()
            End If
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oracmd.Dispose()
            oraconn.Dispose()
        End Try
    End Function

End Class
