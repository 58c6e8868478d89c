' Reads and maintains discharge-summary template settings: a master list of template fields, plus
' per-department report rows that override each field's caption, sort order and flags. Each method
' opens its own connection from AppSettings, builds its SQL, loads rows into a DataTable or runs
' statements, and disposes the command and connection in Finally. Most methods prefix table names
' with the clinical-user value read just before the SQL is built, and bind their inputs as
' parameters. Failures are logged through SaveTextToFile together with the request URL; the reads
' then return Nothing, the delete returns False and the column check rethrows. GetDischargeTemp
' alone uses the Oracle client, with a separate connection string and named parameters.
Imports Cylaza.Sysatro.CAS.CoreSystem.Base
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.IO
Imports System.Web.Mail
Imports System.Security.Cryptography
Imports System.Math
Imports System.Web.UI.WebControls
Imports System.Web.HttpContext

Partial Public Class DischargeSummaryDAL

    ''' <summary>
    ''' Prefix for table names; every method that uses it reassigns it from GetClinicalUser before
    ''' building SQL, so no method depends on a value left by another call.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Returns every active master field for a department, with that department's report settings
    ''' merged in where they exist. The (+) on both the slno join and the DTC_DPCODE test makes the
    ''' department condition part of the outer join rather than a filter. Fields the department has
    ''' not configured therefore still appear, with null report columns and DataExist 'N'. Rows come
    ''' back ordered by slno, not by the merged sort order.
    ''' </summary>
    Public Function GetDischargeTemplate(ByVal Dpcode As String, Optional ByVal SlNo As Int32 = 0) As DataTable

        Dim _AppSettings As New AppSettings
        Dim dtDischargeTemplate As DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""

        dtDischargeTemplate = New DataTable

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sClinicalUser = _AppSettings.GetClinicalUser()

            '1-DisSummTemplate
            ''--'2-DISSUMMREPORTTEMPLATE

            strSQL = "  "
            strSQL += "  SELECT DisSummTemplate.DTN_SLNO AS SlNo, "
            strSQL += "         DisSummTemplate.DTC_DESC, "
            strSQL += "         DisSummTemplate.DTC_STATUS, "
            strSQL += "         DisSummTemplate.DTC_DBCOLUMNNAME, "
            strSQL += "         DisSummTemplate.DTD_EDDATE, "
            strSQL += "         DisSummTemplate.DTC_DISPLAYDESC, "
            strSQL += "         DisSummTemplate.DTC_USCODE, "
            ' A report sort order that is null or 0 falls back to the master one: a report row
            ' with no sort order over a master order of 5 gives 5, while a report value of 3 gives
            ' 3.
            strSQL += "         DECODE(NVL(DISSUMMREPORTTEMPLATE.DTN_SORTORDER,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDER) DTN_SORTORDER,"
            strSQL += "         DisSummTemplate.DTC_CUSTOM, "
            strSQL += "         nvl(DISSUMMREPORTTEMPLATE.DTC_TEMPLATE,'N') As DTC_TEMPLATE, "
            ' NVL turns a missing report caption into 'X', which DECODE maps to the master
            ' DTC_DISPLAYDESC; a caption actually stored as 'X' takes the same fallback.
            strSQL += "         decode(nvl(DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT,'X'),'X', DisSummTemplate.DTC_DISPLAYDESC,DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT) DTC_DISPLAYDESCRPT, "
            strSQL += "         decode(nvl(DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT) DTN_SORTORDERRPT, "
            strSQL += "         DISSUMMREPORTTEMPLATE.DTC_TYPE, "
            ' DataExist carries the report row's DTC_DESC, or 'N' when the department has no
            ' report row for the field; MAINTYPE defaults to 'E' and DTC_DEATHSUM to 'N'.
            strSQL += "         nvl( DISSUMMREPORTTEMPLATE.DTC_DESC,'N') DataExist,nvl(DisSummTemplate.DTC_TYPE,'E') MAINTYPE,NVL(DISSUMMREPORTTEMPLATE.DTC_DEATHSUM,'N') DTC_DEATHSUM   "
            strSQL += "    FROM " + sClinicalUser + "DisSummTemplate," + sClinicalUser + "DISSUMMREPORTTEMPLATE "
            strSQL += "   WHERE DisSummTemplate.DTN_SLNO=DISSUMMREPORTTEMPLATE.DTN_SLNO(+) and     DisSummTemplate.DTC_STATUS = 'Y' AND DISSUMMREPORTTEMPLATE.DTC_DPCODE(+) = ? "
            ' The default SlNo of 0 leaves the result unfiltered; a positive value restricts it to
            ' that one master field.
            If SlNo > 0 Then
                strSQL += " And DisSummTemplate.DTN_SLNO = '" & SlNo & " ' "
            End If

            strSQL += " order by DisSummTemplate.DTN_SLNO"

            cmd.CommandText = strSQL
            ' OleDb binds by position, so this single parameter fills the one ? in the DTC_DPCODE
            ' test; a null department code is sent as an empty string.
            cmd.Parameters.AddWithValue("DPCODE", If(Dpcode, ""))

            ' DataTable.Load takes its columns from the reader, so the aliases in the SELECT
            ' (SlNo, DataExist, MAINTYPE) become the column names callers read.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtDischargeTemplate.Load(dr)
            End Using
            conn.Close()

            Return dtDischargeTemplate
        Catch ex As Exception
            ' After logging, the method returns Nothing rather than an empty table, so callers
            ' must test for Nothing before using the result.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns only the department's own active report rows, ordered by slno, without consulting
    ''' the master table. Unlike GetDischargeTemplate, fields the department has not configured are
    ''' absent. A positive SlNo restricts the result to that field.
    ''' </summary>
    Public Function GetDischargeReport(ByVal Dpcode As String, Optional ByVal SlNo As Int32 = 0) As DataTable

        Dim _AppSettings As New AppSettings
        Dim dtDischargeTemplate As DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""

        dtDischargeTemplate = New DataTable

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sClinicalUser = _AppSettings.GetClinicalUser()
            strSQL = " SELECT DTN_SLNO AS SlNo, "
            strSQL += "       DTC_DESC,  DTC_STATUS,"
            strSQL += "       DTD_EDDATE,"
            strSQL += "       DTC_DISPLAYDESC, "
            strSQL += "       DTC_USCODE, "
            strSQL += "       DTN_SORTORDER,"
            strSQL += "       DTC_TEMPLATE"
            strSQL += "  FROM " + sClinicalUser + "DISSUMMREPORTTEMPLATE "
            strSQL += " WHERE DTC_STATUS = 'Y' and DTC_DPCODE=? "
            If SlNo > 0 Then
                strSQL += " And DTN_SLNO = '" & SlNo & " ' "
            End If
            strSQL += " order by DTN_SLNO"

            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("DPCODE", If(Dpcode, ""))

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtDischargeTemplate.Load(dr)
            End Using
            conn.Close()

            Return dtDischargeTemplate
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reports whether the dischargesummary table has a column with the given name. It loads the
    ''' table through a reader and checks the DataTable's column set. Load builds the columns from
    ''' the reader's schema, so the check also works when the table has no rows. Unlike the other
    ''' methods here, it logs and rethrows on failure instead of returning a default.
    ''' </summary>
    Public Function SearchDisSumColumn(_ColumnName As String) As Boolean

        Dim _AppSettings As New AppSettings
        Dim dtDischargeDetails As DataTable
        Dim i As Integer
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""

        dtDischargeDetails = New DataTable
        i = 0

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sClinicalUser = _AppSettings.GetClinicalUser()

            strSQL = " SELECT *"
            strSQL += "  FROM " + sClinicalUser + " dischargesummary "
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            Dim collection As DataColumnCollection
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtDischargeDetails.Load(dr)
            End Using
            collection = dtDischargeDetails.Columns
            If collection.Contains(_ColumnName) Then
                Return True
            End If
            Return False


        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Deletes one master template field and that field's report row for one department, inside a
    ''' single transaction, and returns True only after commit. The master row is removed outright,
    ''' while the report row is removed only for dpcode. The DTN_SLNO parameter is never cleared, so
    ''' it fills the single ? of the first two statements and the first ? of the third; DTC_DPCODE,
    ''' added last, fills the second.
    ''' </summary>
    Public Function DeleteDischargeTemp(Dvslno As String, dpcode As String) As Boolean

        Dim _AppSettings As New AppSettings
        Dim dtRMTDetails As DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim transaction As OleDbTransaction
        Dim sColumnName As String
        Dim strSQL As String = ""

        dtRMTDetails = New DataTable
        sColumnName = ""

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            transaction = conn.BeginTransaction()
            sClinicalUser = _AppSettings.GetClinicalUser()

            ' OleDb requires commands on a connection with a pending transaction to be enlisted in
            ' it, so this must be set before the first statement runs.
            cmd.Transaction = transaction


            strSQL = " SELECT DTC_DBCOLUMNNAME"
            strSQL += "  FROM " + sClinicalUser + " DisSummTemplate "
            strSQL += "  where  DTN_SLNO=?"
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("DTN_SLNO", If(Dvslno, ""))
            sColumnName = CStr(cmd.ExecuteScalar())


            strSQL = " delete from"
            strSQL += "   " + sClinicalUser + "DisSummTemplate "
            strSQL += "  where DTN_SLNO=?"
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()

            strSQL = " delete from"
            strSQL += "   " + sClinicalUser + "DISSUMMREPORTTEMPLATE "
            strSQL += "  where DTN_SLNO=? and DTC_DPCODE=?"
            cmd.CommandText = strSQL
            cmd.Parameters.AddWithValue("DTC_DPCODE", If(dpcode, ""))
            cmd.ExecuteNonQuery()

            ' Commit is reached only if the select and both deletes succeed; any exception skips
            ' it, and the method logs and returns False.
            transaction.Commit()
            conn.Close()

            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the department's configured template fields for display or editing, each joined to
    ''' any saved HTML content for one IP number and summary serial. The template-to-report join has
    ''' no (+), so only fields with a report row for DpCode appear. dischargesummaryhtml is
    ''' outer-joined, so a field without saved content still returns, with DSC_DESCRIPTION and
    ''' ExistSlno null. The optional arguments each add a condition or choose the ordering.
    ''' </summary>
    Public Function GetDischargeTemp(DpCode As String, Optional _sFilter As String = "", Optional type As String = "", Optional Predesc As String = "", Optional _DeatSumOnly As Boolean = False, Optional sIpNo As String = "", Optional nDtnSlno As Integer = 0) As DataTable

        Dim _AppSettings As New AppSettings
        Dim dtDischargeTemplate As DataTable
        Dim cmd As New OracleClient.OracleCommand
        Dim conn As New OracleClient.OracleConnection
        Dim strSQL As String = ""

        dtDischargeTemplate = New DataTable

        Try
            conn.ConnectionString = _AppSettings.GetConnectionStringForFunc()
            conn.Open()
            cmd.Connection = conn

            sClinicalUser = _AppSettings.GetClinicalUser()

            '1-DisSummTemplate
            '--'2-DISSUMMREPORTTEMPLATE-

            strSQL = " SELECT DisSummTemplate.DTN_SLNO AS SlNo, "
            strSQL += "         DisSummTemplate.DTC_DESC, "
            strSQL += "         DisSummTemplate.DTC_STATUS, "
            strSQL += "         DisSummTemplate.DTC_DBCOLUMNNAME, "
            strSQL += "         DisSummTemplate.DTD_EDDATE, "
            strSQL += "         DisSummTemplate.DTC_DISPLAYDESC, "
            strSQL += "         DisSummTemplate.DTC_USCODE, "
            strSQL += "         DECODE(NVL(DISSUMMREPORTTEMPLATE.DTN_SORTORDER,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDER) DTN_SORTORDER,"
            strSQL += "         DisSummTemplate.DTC_TEXTTYPE,"
            strSQL += "         DisSummTemplate.DTC_CTRLTYPE,"
            strSQL += "         DisSummTemplate.DTC_CUSTOM, "
            strSQL += "         nvl(DISSUMMREPORTTEMPLATE.DTC_TEMPLATE,'N') As DTC_TEMPLATE, "
            ' Unlike GetDischargeTemplate, a missing report caption falls back to the master
            ' DTC_DESC, and MAINTYPE below defaults to 'R' instead of 'E'.
            strSQL += "         decode(nvl(DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT,'X'),'X', DisSummTemplate.DTC_DESC,DISSUMMREPORTTEMPLATE.DTC_DISPLAYDESCRPT) DTC_DISPLAYDESCRPT, "
            strSQL += "         decode(nvl(DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT,0),0, DisSummTemplate.DTN_SORTORDER,DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT) DTN_SORTORDERRPT, "
            strSQL += "         DISSUMMREPORTTEMPLATE.DTC_TYPE, "
            strSQL += "         nvl( DISSUMMREPORTTEMPLATE.DTC_DESC,'N') DataExist,nvl(DisSummTemplate.DTC_TYPE,'R') MAINTYPE,nvl(DTC_SOURCE,'N') DTC_SOURCE, "
            strSQL += "        nvl(DisSummTemplate.DTC_NEW,'N') DTC_NEW,DTC_PREDISDBCOULMNNAME,NVL(DISSUMMREPORTTEMPLATE.DTC_DEATHSUM,'N') DTC_DEATHSUM,dischargesummaryhtml.DSC_DESCRIPTION,dischargesummaryhtml.ds_slno ExistSlno "
            strSQL += "    FROM " + sClinicalUser + "DisSummTemplate," + sClinicalUser + "DISSUMMREPORTTEMPLATE," + sClinicalUser + "dischargesummaryhtml "

            strSQL += "   WHERE  "
            strSQL += "  DisSummTemplate.DTN_SLNO=DISSUMMREPORTTEMPLATE.DTN_SLNO  AND "
            strSQL += "  DISSUMMREPORTTEMPLATE.DTC_DPCODE = :DPCODE "

            ' Type 'E' keeps only active master fields whose report row is of type 'E'; any other
            ' type adds no status or type filter and only affects the ordering below.
            If type = "E" Then
                strSQL += " and DisSummTemplate.DTC_STATUS = 'Y' "
                strSQL += " AND DISSUMMREPORTTEMPLATE.DTC_TYPE = '" + type + "' "

            End If

            ' All three dischargesummaryhtml conditions carry (+), so they limit which saved row
            ' is attached rather than which fields are returned; with the default nDtnSlno of 0,
            ' only saved rows with ds_slno 0 can match.
            strSQL += " and DisSummTemplate.dtn_slno = dischargesummaryhtml.DTN_SLNO(+) and dischargesummaryhtml.ip_no(+)=:IPNO  and dischargesummaryhtml.ds_slno(+)=" & nDtnSlno & " "
            ' The caller's filter text is appended verbatim after AND, so it must be a complete
            ' condition written against the three joined tables.
            If _sFilter.Length > 0 Then
                strSQL = strSQL + " AND  " + _sFilter + ""
            End If
            ' Predesc 'P' keeps only fields that name a pre-discharge column.
            If Predesc = "P" Then
                strSQL += " AND DTC_PREDISDBCOULMNNAME is not null "
            End If

            ' This tests the stored DTC_DEATHSUM column, not the NVL alias in the select list, so
            ' rows where it is null are excluded.
            If _DeatSumOnly = True Then
                strSQL += " AND DTC_DEATHSUM ='Y' "
            End If

            ' Type 'O' sorts by the report-specific order as stored; 'E' sorts by the report sort
            ' order, falling back to the master order where that is null; any other value sorts by
            ' the master order.
            If type = "O" Then
                strSQL += " order by DISSUMMREPORTTEMPLATE.DTN_SORTORDERRPT"
            ElseIf type = "E" Then
                strSQL += " order by nvl(DISSUMMREPORTTEMPLATE.DTN_SORTORDER,DisSummTemplate.DTN_SORTORDER)"
            Else
                strSQL += " order by DisSummTemplate.DTN_SORTORDER"
            End If

            cmd.CommandText = strSQL
            ' The Oracle client binds :DPCODE and :IPNO by name, so the order of these two calls
            ' does not matter; null inputs are sent as empty strings.
            cmd.Parameters.AddWithValue("DPCODE", If(DpCode, ""))
            cmd.Parameters.AddWithValue("IPNO", If(sIpNo, ""))

            Using dr As OracleClient.OracleDataReader = cmd.ExecuteReader()
                dtDischargeTemplate.Load(dr)
            End Using
            conn.Close()

            Return dtDischargeTemplate
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active departments with their codes, sorted by description; unlike the other methods,
    ''' it reads DEPARTMENT without the clinical-user prefix.
    ''' </summary>
    Public Function GetDepartment() As DataTable

        Dim _AppSettings As New AppSettings
        Dim dtDepartment As DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""

        dtDepartment = New DataTable

        Try
            conn.ConnectionString = _AppSettings.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            strSQL = " SELECT DPC_DESC,DP_Code "
            strSQL += "  FROM DEPARTMENT "
            strSQL += " WHERE DPC_STATUS = 'Y' "
            strSQL += " order by DPC_DESC"

            cmd.CommandText = strSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dtDepartment.Load(dr)
            End Using
            conn.Close()

            Return dtDepartment
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
