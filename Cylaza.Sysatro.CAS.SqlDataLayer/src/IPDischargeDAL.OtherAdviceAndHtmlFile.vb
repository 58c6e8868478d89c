' Reads and writes discharge-summary data through OleDb using Oracle SQL, with outer joins marked
' by (+), DECODE and NVL. Each method opens its own connection from AppSettings and builds its SQL
' as a string. It binds values to positional "?" placeholders, where OleDb matches parameters by
' the order they were added, not by name. The class-level sClinicalUser is refreshed from
' App.GetClinicalUser before a query and placed straight in front of some table names. On any
' exception a method logs the error with the request URL and returns Nothing (or False), and the
' Finally block always disposes the command and connection.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Reflection

Partial Public Class IPDischargeDAL

    ''' <summary>
    ''' Returns the other-advice items for one admission and discharge serial number, sorted by item
    ''' number, with frequency and route descriptions looked up from their master tables.
    ''' </summary>
    Public Function LoadOtherAdvice(ByVal IPNo As String, ByVal DSSLNO As Long) As DataTable
        Dim App As New AppSettings
        Dim dt As New DataTable
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sql As String = ""
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            ' The value is pasted directly before DOSAGEMAST with no separator added, so it must
            ' already end with any schema qualifier the database needs; MEDROUTE and DSOTHERADVICE
            ' get no prefix.
            sClinicalUser = App.GetClinicalUser

            sql = "SELECT DS_SLNO,"
            sql += "DON_ITEMNO OthItemSlno,"
            sql += "PT_NO,"
            sql += "IP_NO,"
            sql += "DO_CODE,"
            sql += "DOC_MEDICINE OthMedName,"
            sql += "DON_DOSAGE OthDosage,"
            sql += "DON_FREQCODE OthFreqCode,"
            sql += "DSC_DESC OthFreq,"
            sql += "DSOTHERADVICE.MR_CODE OthRouteCode,"
            sql += "MR_DESC OthRoute,"
            sql += "DOC_REMARKS OthRemark,"
            sql += "DON_PERIOD OthPeriod,"
            sql += "DOC_PERIODTYPE OthPeriodType, "
            ' NVL turns a null period type into 'N', which matches none of the listed codes, so
            ' DECODE falls through to ''. For example 'W' gives 'Weeks' and null gives ''.
            sql += "DECODE(NVL(DOC_PERIODTYPE,'N'),'D','Days','H','Hours','W','Weeks','M','Months','') OthPeriodTypeDesc "
            sql += " FROM DSOTHERADVICE," & sClinicalUser & "DOSAGEMAST,"
            sql += "MEDROUTE"
            ' The (+) outer joins keep advice rows whose frequency or route code has no master
            ' entry; OthFreq and OthRoute are then null instead of the row being dropped.
            sql += " WHERE DSOTHERADVICE.DON_FREQCODE=DOSAGEMAST.DS_CODE(+) "
            sql += " AND DSOTHERADVICE.MR_CODE       = MEDROUTE.MR_CODE(+) "
            sql += " AND IP_No=?"
            ' This is the only bound parameter in the query, so it pairs with the single "?". A
            ' Nothing IPNo is sent as an empty string.
            _oleDbCmd.Parameters.AddWithValue("?", If(IPNo, ""))
            ' DSSLNO is a Long, so it is written into the text as a numeric literal instead of
            ' being bound.
            sql += " AND DS_SLNO=" & DSSLNO & ""
            sql += " Order by DON_ITEMNO ASC"


            _oleDbCmd.CommandText = sql
            Using _dr As OleDb.OleDbDataReader = _oleDbCmd.ExecuteReader()
                dt.Load(_dr)
            End Using
            Return dt
        Catch ex As Exception
            ' Building the log message reads HttpContext.Current.Request, so this handler relies
            ' on running inside a web request.
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists departments with their specialities and any configured report and HTML file names,
    ''' sorted by department description. An empty argument leaves out that filter.
    ''' </summary>
    Public Function GetDepHtmlfilename(Optional ByVal _Dpcode As String = "", Optional ByVal _SpCode As String = "") As DataTable
        Dim App As New AppSettings
        Dim dt As DataTable
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            sClinicalUser = App.GetClinicalUser
            sql = "   select department.DP_CODE,"
            sql += "  speciality.sp_code, dpc_desc, spc_desc, DDC_HTMLFILENAME,"
            sql += "  DDC_RPTFILENAME "
            sql += "  from department, speciality, " & sClinicalUser & "DeptDisSummReports "
            ' The outer joins keep departments with no speciality and specialities with no report
            ' settings. Filtering on DDC_DPCODE or DeptDisSummReports.SP_CODE, though, drops rows
            ' where those outer-joined columns are null.
            sql += "  where   department.dp_code     =speciality.dp_code(+) "
            sql += "  and speciality.sp_code=DeptDisSummReports.sp_code(+)"
            If _Dpcode <> "" Then
                sql += "  and DDC_DPCODE=?"
                ' Parameters are added in the same order as their placeholders are appended. When
                ' both codes are given, the department code binds first and the speciality code
                ' second.
                _oleDbCmd.Parameters.AddWithValue("?", _Dpcode)
            End If
            If _SpCode <> "" Then
                sql += "  and DeptDisSummReports.SP_CODE=?"
                _oleDbCmd.Parameters.AddWithValue("?", _SpCode)
            End If
            sql += "  ORDER BY dpc_Desc"
            _oleDbCmd.CommandText = sql
            Using _dr As OleDb.OleDbDataReader = _oleDbCmd.ExecuteReader()
                dt.Load(_dr)
            End Using
            Return dt
        Catch ex As Exception
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Replaces the entire DeptDisSummReports table with the given list inside one transaction.
    ''' Returns True after the commit and False on failure.
    ''' </summary>
    Public Function SaveDepHtmlfile(_DepFleList As List(Of DepWiseRptSettingsDto)) As Boolean
        Dim App As New AppSettings
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sbInsStmt As String
        Dim _oleTrans As OleDbTransaction = Nothing
        Dim _result As Boolean
        Dim sbSql As String = ""
        Dim Cnt As Integer
        sbInsStmt = ""
        Cnt = 0
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            sClinicalUser = App.GetClinicalUser

            _oleTrans = _oleDbConn.BeginTransaction()
            _oleDbCmd.Transaction = _oleTrans
            ' When the list is Nothing, nothing is deleted or inserted and the method returns
            ' False. An empty list deletes every row, commits and returns True.
            If Not IsNothing(_DepFleList) Then
                sbSql = "Delete from  " & sClinicalUser & "DeptDisSummReports"
                _oleDbCmd.CommandText = sbSql
                _oleDbCmd.ExecuteNonQuery()
                For Each item As DepWiseRptSettingsDto In _DepFleList
                    Dim row = item
                    ' Cnt becomes DDN_SLNO, so rows are numbered from 1 in list order; a
                    ' three-item list produces 1, 2 and 3.
                    Cnt = Cnt + 1
                    sbInsStmt = "INSERT INTO  " & sClinicalUser & "DeptDisSummReports(DDN_SLNO,DDC_DPCODE,DDC_RPTFILENAME,DDC_HTMLFILENAME,SP_CODE) "
                    sbInsStmt += "VALUES(" & Cnt & ",?,?,?,?)"
                    ' The same command object is reused for every row, so the previous row's four
                    ' parameters must be cleared or they would pile up ahead of the new ones.
                    _oleDbCmd.Parameters.Clear()
                    ' Nothing values are stored as empty strings.
                    _oleDbCmd.Parameters.AddWithValue("?", If(row.Dpcode, ""))
                    _oleDbCmd.Parameters.AddWithValue("?", If(row.CrstlRptname, ""))
                    _oleDbCmd.Parameters.AddWithValue("?", If(row.HtmlRptName, ""))
                    _oleDbCmd.Parameters.AddWithValue("?", If(row.SpCode, ""))
                    _oleDbCmd.CommandText = sbInsStmt
                    _oleDbCmd.ExecuteNonQuery()
                Next
                ' The commit comes only after the delete and all inserts succeed; an error in any
                ' insert rolls back the delete as well.
                _oleTrans.Commit()
                _result = True
                Return _result
            End If
        Catch ex As Exception
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            If _oleTrans IsNot Nothing Then
                If _oleTrans IsNot Nothing Then _oleTrans.Rollback()
            End If
            _result = False
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try
        Return _result
    End Function

    ''' <summary>
    ''' Returns the surgery dates recorded for one discharge serial number, taken from both surgery
    ''' tables and sorted ascending.
    ''' </summary>
    Public Function GetSurgeryDate(ByVal Dsslno As String) As DataTable
        Dim App As New AppSettings
        Dim dt As DataTable
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            sClinicalUser = App.GetClinicalUser

            ' UNION merges the two DISTINCT result sets and removes dates that appear in both
            ' tables. "order by 1" sorts by the single SURGDATE column.
            sql = "SELECT Distinct SURGDATE FROM " & sClinicalUser & "DISCHARGESURGERY where ds_slno=?   union "
            sql += "SELECT Distinct SURGDATE FROM " & sClinicalUser & "DISCHARGESURGICALDET where ds_slno=? order by 1 "
            ' The same serial number is bound twice because the query has two "?" placeholders,
            ' one in each half of the UNION.
            _oleDbCmd.Parameters.AddWithValue("?", If(Dsslno, ""))
            _oleDbCmd.Parameters.AddWithValue("?", If(Dsslno, ""))
            _oleDbCmd.CommandText = sql
            Using _dr As OleDb.OleDbDataReader = _oleDbCmd.ExecuteReader()
                dt.Load(_dr)
            End Using
            Return dt
        Catch ex As Exception
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the cv_slno rows for a patient number and admission number pair; an empty table
    ''' means no DISCHARGEUSER row matches.
    ''' </summary>
    Public Function CheckCVno(ByVal Pt_no As String, ByVal IPNo As String) As DataTable
        Dim App As New AppSettings
        Dim dt As DataTable
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            sClinicalUser = App.GetClinicalUser

            sql = "SELECT cv_slno FROM " & sClinicalUser & "DISCHARGEUSER where pt_no=?   AND "
            sql += "ip_no = ?"
            _oleDbCmd.Parameters.AddWithValue("?", If(Pt_no, ""))
            _oleDbCmd.Parameters.AddWithValue("?", If(IPNo, ""))
            _oleDbCmd.CommandText = sql
            Using _dr As OleDb.OleDbDataReader = _oleDbCmd.ExecuteReader()
                dt.Load(_dr)
            End Using
            Return dt
        Catch ex As Exception
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the status and discharge date of one admission, limited to the hospital code held in
    ''' the session. Unlike the other methods, it does not refresh sClinicalUser, and IPADMISS is
    ''' queried without a prefix.
    ''' </summary>
    Public Function CheckPatientDischarge(ByVal IPNO As String) As DataTable
        Dim App As New AppSettings
        Dim dt As DataTable
        Dim _oleDbCmd As New OleDb.OleDbCommand
        Dim _oleDbConn As New OleDbConnection
        Dim sql As String = ""
        dt = New DataTable
        Try
            _oleDbConn.ConnectionString = App.GetConnectionString()
            _oleDbConn.Open()
            _oleDbCmd.Connection = _oleDbConn
            sql = "SELECT IPC_STATUS IPC_STATUS,IPD_DISC from IPADMISS WHERE IP_NO=?" & " AND IPC_MHCODE=?"
            _oleDbCmd.Parameters.AddWithValue("?", If(IPNO, ""))
            ' The hospital code comes from the session item "HoCode"; when that item is missing,
            ' CStr yields Nothing and an empty string is bound instead.
            _oleDbCmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
            _oleDbCmd.CommandText = sql
            Using _dr As OleDb.OleDbDataReader = _oleDbCmd.ExecuteReader()
                dt.Load(_dr)
            End Using
            Return dt
        Catch ex As Exception
            App.SaveTextToFile(("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name), ex, "", "")
            Return Nothing
        Finally
            _oleDbCmd.Dispose()
            _oleDbConn.Dispose()
        End Try
    End Function

End Class
