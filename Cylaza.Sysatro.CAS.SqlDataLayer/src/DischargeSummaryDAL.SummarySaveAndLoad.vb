' Data-access routines that save, edit and read discharge summaries and the admission, department
' and unit data around them, mostly through OleDb with positional "?" parameters.
' SaveEditDischargeSummary first calls GetIPadmissDischarge to get the admission and discharge
' dates and the patient and doctor codes for the admission. It then either inserts a new summary
' row and fills one column per DTO, or edits an existing row by its serial number. Every method
' reads the schema prefix into the shared sClinicalUser field before building SQL, and several
' read the user and hospital codes from the ASP.NET session, so they must run inside a request
' that has session state. The read methods log failures and return Nothing instead of throwing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Data.Odbc
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.Xml.Serialization
Imports System.IO
Imports System.Web

Partial Public Class DischargeSummaryDAL

#Region "Discharge Summary Method"


#Region "Update Discharge Summary - DTN- 2015/07/13 - 001"
    ''' <summary>
    ''' Rewrites the stored text of one section of the HTML summary table, found by the DTO's
    ''' ColumnCode, the admission number and the summary serial. It loads the matching row into a
    ''' DataTable, edits the row, and lets a data adapter write the change back, all inside one
    ''' transaction. Returns True after a commit and False when no row matches. Errors are logged,
    ''' rolled back and rethrown wrapped.
    ''' </summary>
    Public Function UpdateItem(ByVal _dischargeDto As DischargeSummaryTransDto, ByVal ip_no As String, ByVal Dsslno As String) As Boolean

        Dim objAppSettings As New AppSettings
        Dim objClsDbFunctions As ClassDbFunctions
        Dim DataTable As DataTable
        Dim OleDbDataAdapter As OleDbDataAdapter
        Dim OleDbCommand As OleDbCommand
        Dim OleDbTransaction As OleDbTransaction
        Dim con As New OleDbConnection
        OleDbCommand = New OleDbCommand
        objClsDbFunctions = New ClassDbFunctions
        OleDbDataAdapter = New OleDbDataAdapter
        Dim row As DataRow

        Dim sSQL As String = ""
        DataTable = New DataTable
        ' The prefix is concatenated straight in front of each table name, so the value it returns
        ' must already form a valid qualifier.
        sClinicalUser = objAppSettings.GetClinicalUser()
        con.ConnectionString = objAppSettings.GetConnectionString()
        con.Open()
        OleDbCommand.Connection = con
        ' The transaction is attached to the command before the SELECT runs, because OleDb
        ' requires every command on a connection with a pending local transaction to carry that
        ' transaction.
        OleDbTransaction = con.BeginTransaction()
        OleDbCommand.Transaction = OleDbTransaction
        Try

            ' Add DB Parameters
            sSQL = "Select * from " & sClinicalUser & "dischargesummaryhtml WHERE DTN_SLNO = ? and IP_NO=? and ds_slno=?"

            OleDbCommand.CommandText = sSQL
            ' OleDb binds "?" placeholders by position, not by name, so these three values must be
            ' added in the same order as the WHERE clause. A Nothing argument is sent as an empty
            ' string.
            OleDbCommand.Parameters.AddWithValue("DTN_SLNO", If(_dischargeDto.ColumnCode, ""))
            OleDbCommand.Parameters.AddWithValue("IP_NO", If(ip_no, ""))
            OleDbCommand.Parameters.AddWithValue("ds_slno", If(Dsslno, ""))
            Using Reader As OleDbDataReader = OleDbCommand.ExecuteReader()
                DataTable.Load(Reader)
            End Using

            ' A row count above zero means the section exists. The first loaded row is then
            ' updated; any further rows that match the same keys are left unchanged.
            If DataTable.Rows.Count > 0 Then
                sSQL = " Update " & sClinicalUser & "dischargesummaryhtml Set DSC_DESCRIPTION=? "

                sSQL = sSQL & " ,DSD_EDTDATE=?,US_CODE=? "

                sSQL = sSQL & "  WHERE DTN_SLNO = ? and IP_NO=? and ds_slno=?"
                OleDbCommand.CommandText = sSQL
                OleDbCommand.Parameters.Clear()

                ' These three parameters take their values from the named source columns of the
                ' modified DataRow when the adapter runs. The first three "?" marks in the UPDATE
                ' therefore bind to the edited row's values.
                OleDbCommand.Parameters.Add(New OleDbParameter("DSC_DESCRIPTION", OleDbType.LongVarChar, Int32.MaxValue, "DSC_DESCRIPTION"))

                OleDbCommand.Parameters.Add(New OleDbParameter("DSD_EDTDATE", OleDbType.Date, 30, "DSD_EDTDATE"))
                OleDbCommand.Parameters.Add(New OleDbParameter("US_CODE", OleDbType.Char, 4, "US_CODE"))
                ' The WHERE keys are fixed values rather than source-column bindings, so the
                ' adapter updates by the method's arguments whatever the loaded row holds. Their
                ' order must follow the three SET placeholders.
                OleDbCommand.Parameters.AddWithValue("W_DTN_SLNO", If(_dischargeDto.ColumnCode, ""))
                OleDbCommand.Parameters.AddWithValue("W_IP_NO", If(ip_no, ""))
                OleDbCommand.Parameters.AddWithValue("W_ds_slno", If(Dsslno, ""))

                ' The adapter only issues the UpdateCommand for rows whose state is Modified,
                ' which the edits below produce.
                OleDbDataAdapter.UpdateCommand = OleDbCommand

                ' Now Update DataTable
                row = DataTable.Select()(0)
                ' Textmode "D" marks date content. The text is converted with Convert.ToDateTime,
                ' which uses the current culture and throws on text it cannot parse; that sends
                ' control to the rollback below.
                With row
                    If _dischargeDto.textmode = "D" Then
                        .Item("DSC_DESCRIPTION") = Convert.ToDateTime(_dischargeDto.DischargeText.ToString())
                    Else
                        .Item("DSC_DESCRIPTION") = _dischargeDto.DischargeText
                    End If
                    .Item("DSD_EDTDATE") = System.DateTime.Now
                    ' The user code comes from the session, so this fails outside a request with
                    ' session state.
                    .Item("US_CODE") = System.Web.HttpContext.Current.Session("UserCode")
                End With

                ' Update Database Table
                OleDbDataAdapter.Update(DataTable)

                ' The commit follows the adapter's Update, so the SELECT and the UPDATE succeed or
                ' fail together.
                OleDbTransaction.Commit()

                Return True
            Else
                ' When no row matches, nothing is written and the caller gets False rather than an
                ' exception.
                Return False
            End If

        Catch _Exp As Exception
            ' The rollback runs before logging so the row edit is undone even if writing the log
            ' throws.
            OleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _Exp, "", "")
            Throw New Exception("Failed to Save UpdateItem.", _Exp)
        Finally
            OleDbCommand.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region


#Region "Save Edit Discharge Summary - DTN- 2015/04/04 - 001"
    ''' <summary>
    ''' With an empty Mode it creates a new summary row and writes each DTO's text into the column
    ''' named by its ColumnName. With any other Mode it updates the row whose serial is Dsslno.
    ''' Every statement shares one transaction. Returns True on commit; on any error it rolls back,
    ''' logs and returns False.
    ''' </summary>
    Public Function SaveEditDischargeSummary(ByVal _dischargeListDto As List(Of DischargeSummaryTransDto), ByVal ip_no As String, Optional ByVal Mode As String = "", Optional ByVal CvSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Dsslno As Long = 0) As Boolean
        Dim objAppSettings As New AppSettings
        Dim NewDsSlNo As Long
        Dim OleDbData As DataTable
        Dim cmd As New OleDbCommand
        Dim OleDbTransaction As OleDbTransaction
        Dim con As New OleDbConnection
        Dim sSQL As String = ""
        OleDbData = New DataTable

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            sClinicalUser = objAppSettings.GetClinicalUser()
            OleDbTransaction = con.BeginTransaction()
            cmd.Transaction = OleDbTransaction
            Dim AdmitDate, DiscDate As DateTime
            ' The admission row supplies the dates and codes used below. This call opens its own
            ' connection, outside this method's transaction.
            OleDbData = GetIPadmissDischarge(ip_no)
            Dim strdatetime As DateTime
            strdatetime = System.DateTime.Now
            ' The discharge date defaults to the current time. It is replaced by the recorded
            ' discharge date only when the admission row has both a status and a discharge date.
            DiscDate = CDate(strdatetime.ToString())
            If OleDbData.Rows.Count > 0 Then
                If Not IsDBNull(OleDbData.Rows(0).Item("IPC_STATUS")) Then
                    If Not IsDBNull(OleDbData.Rows(0).Item("IPD_DISC")) Then
                        DiscDate = Date.Parse(OleDbData.Rows(0).Item("IPD_DISC"))
                    End If
                End If
                ' Admitdate is the alias GetIPadmissDischarge gives to IPD_DATE. Without an
                ' admission row the admit date falls back to now.
                AdmitDate = OleDbData.Rows(0).Item("Admitdate")

            Else
                AdmitDate = System.DateTime.Now
            End If

            ' An empty Mode selects the insert path; any other value, whatever its content,
            ' selects the edit path.
            If (Mode.Length = 0) Then

                ' Oracle holds an exclusive table lock until the transaction commits or rolls
                ' back. This keeps another session from reading the same maximum serial below
                ' until this insert is finished.
                sSQL = " LOCK TABLE " & sClinicalUser & "dischargesummary IN EXCLUSIVE MODE "
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                sSQL = " select nvl(max(DS_SLNO),0)  as DSSlNo from " & sClinicalUser & "dischargesummary "
                cmd.CommandText = sSQL
                ' The new serial is the current maximum plus one: a table whose highest DS_SLNO is
                ' 41 yields 42, and an empty table yields 0 + 1 = 1 through nvl.
                NewDsSlNo = cmd.ExecuteScalar() + 1

                ' The dates are inlined as to_date literals while the remaining values are bound.
                ' IPC_STATUS is fixed at 'Y' and EDT_DATE takes the database's sysdate.
                sSQL = " insert into " & sClinicalUser & "dischargesummary(DS_SLNO,IPD_DATE,IPD_DISC,IP_NO,PT_NO,DO_CODE,US_CODE,IPC_STATUS,BDC_NO,DSC_MHCODE,CV_SLNO,TR_SLNO,EDT_DATE) "
                sSQL = sSQL + "values( '" & NewDsSlNo & "', "
                ' "hh:mm:ss tt" under the invariant culture always produces a two-digit 12-hour
                ' clock with an English AM/PM marker, for example 02:07:09 PM. That matches the
                ' hh12 and AM elements of the Oracle mask whatever the server's culture is.
                sSQL = sSQL + "to_date('" & AdmitDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM'), "
                sSQL = sSQL + "to_date('" & DiscDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'), "
                sSQL = sSQL & " ?, "
                sSQL = sSQL & " ?, "
                sSQL = sSQL & " ?,"
                sSQL = sSQL & " ?,"
                sSQL = sSQL & " 'Y',"
                sSQL = sSQL & " ?,"
                sSQL = sSQL & " ?,"
                sSQL = sSQL & " ?,"
                sSQL = sSQL & " ?,"
                sSQL = sSQL & "sysdate"
                sSQL = sSQL & ") "
                cmd.CommandText = sSQL
                ' The eight values are bound in placeholder order: IP_NO, PT_NO, DO_CODE, US_CODE,
                ' BDC_NO, DSC_MHCODE, CV_SLNO, TR_SLNO. The 'Y' literal sits between US_CODE and
                ' BDC_NO and takes no parameter.
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("IP_NO", OleDbData.Rows(0).Item("ip_no").ToString)
                cmd.Parameters.AddWithValue("PT_NO", OleDbData.Rows(0).Item("PT_NO").ToString)
                cmd.Parameters.AddWithValue("DO_CODE", OleDbData.Rows(0).Item("DO_CODE").ToString)
                cmd.Parameters.AddWithValue("US_CODE", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                cmd.Parameters.AddWithValue("BDC_NO", OleDbData.Rows(0).Item("BD_CODE").ToString)
                cmd.Parameters.AddWithValue("DSC_MHCODE", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))
                cmd.Parameters.AddWithValue("CV_SLNO", If(CvSlno, ""))
                cmd.Parameters.AddWithValue("TR_SLNO", If(TrSlno, ""))
                cmd.ExecuteNonQuery()

                sSQL = ""
                ' The admission's current status moves from ADM to DSP only while it is still ADM.
                ' An admission already in another status is left as it is.
                sSQL = " update ipadmiss set IPC_CURSTATUS='DSP' where IP_NO=? and IPC_CURSTATUS='ADM' "
                cmd.CommandText = sSQL
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("IP_NO", OleDbData.Rows(0).Item("ip_no").ToString)
                cmd.ExecuteNonQuery()

                ' Each DTO issues one UPDATE against the row just inserted, setting the single
                ' column named by ColumnName. The parameters are cleared per item so each
                ' statement binds at most one value.
                For Each _List As DischargeSummaryTransDto In _dischargeListDto
                    With _List
                        sSQL = ""
                        cmd.Parameters.Clear()

                        ' Date items are parsed with the current culture and inlined with the same
                        ' to_date mask used for the insert. Any other item binds its text as a
                        ' parameter, with Nothing sent as an empty string.
                        If .textmode = "D" Then

                            Dim strdate As DateTime
                            strdate = Convert.ToDateTime(.DischargeText.ToString())

                            sSQL = " update " & sClinicalUser & "dischargesummary set "
                            sSQL = sSQL & _List.ColumnName & "= to_date('" & strdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM') where DS_SLNO='" & NewDsSlNo & "' "

                        Else
                            sSQL = " update " & sClinicalUser & "dischargesummary set "


                            ' The column name is concatenated into the SQL rather than bound,
                            ' because placeholders can only stand for values, not identifiers.
                            sSQL = sSQL & _List.ColumnName & "=? where DS_SLNO='" & NewDsSlNo & "' "
                            cmd.Parameters.AddWithValue("DischargeText", If(_List.DischargeText, ""))

                        End If
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()
                    End With
                Next
            Else
                ' The edit path targets the existing row by Dsslno. Date items change only their
                ' own column.
                For Each _List As DischargeSummaryTransDto In _dischargeListDto
                    With _List
                        cmd.Parameters.Clear()
                        If .textmode = "D" Then
                            Dim strdate As DateTime
                            strdate = Convert.ToDateTime(.DischargeText.ToString())

                            sSQL = " update " & sClinicalUser & "dischargesummary set "
                            sSQL = sSQL & _List.ColumnName & "= to_date('" & strdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss AM') where ds_slno=" & Dsslno & ""
                        Else
                            ' Text items also refresh IPD_DISC with the discharge date worked out
                            ' above, set EDT_DATE to sysdate and record the session user. The
                            ' IP_NO condition ties the update to the given admission as well as
                            ' the serial.
                            sSQL = " update " & sClinicalUser & "dischargesummary set "
                            sSQL = sSQL & _List.ColumnName & "=? , "
                            sSQL = sSQL & "IPD_DISC = to_date('" & DiscDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & " ','dd/MM/yyyy hh12:mi:ss AM'),"
                            sSQL = sSQL & "EDT_DATE=sysdate,"
                            sSQL = sSQL & "US_CODE=? "
                            sSQL = sSQL & " where IP_NO=? and ds_slno=" & Dsslno & ""
                            ' The binding order here (text, user code, admission number) must
                            ' follow the three "?" marks in the SET and WHERE clauses.
                            cmd.Parameters.AddWithValue("DischargeText", If(_List.DischargeText, ""))
                            cmd.Parameters.AddWithValue("US_CODE", Convert.ToString(System.Web.HttpContext.Current.Session("UserCode")))
                            cmd.Parameters.AddWithValue("IP_NO", If(ip_no, ""))
                        End If
                        cmd.CommandText = sSQL
                        cmd.ExecuteNonQuery()

                    End With
                Next

            End If

            ' Committing after the loop makes the new header row, the admission status change and
            ' every column update take effect together.
            OleDbTransaction.Commit()
            con.Close()
            Return True
        Catch _Exp As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction, such
            ' as a connection that would not open, so the rollback is skipped in that case.
            If OleDbTransaction IsNot Nothing Then OleDbTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _Exp, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region

#Region "Get DischargeSummay- DTN- 2015/07/13 - 001"

    ''' <summary>
    ''' Reads the sections of the HTML summary for one summary serial, newest DTN_SLNO first. It
    ''' uses the Oracle client with named ":" parameters and a separate connection string. A dtnslno
    ''' above zero narrows the result to one section; 0 returns them all.
    ''' </summary>
    Public Function GetDisSummaryDetl(ByVal ip_no As String, ByVal ds_slno As String, Optional ByVal dtnslno As Integer = 0) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim oCommand As New OracleCommand
        Dim oConnection As New OracleConnection
        Dim sSQL As String = ""
        oDataTable = New DataTable

        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionStringForFunc()
            oConnection.Open()
            oCommand.Connection = oConnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            sSQL = "  SELECT IPD_DISC, IP_NO, PT_NO, DO_CODE, US_CODE, DTN_SLNO, DSC_HEAD, DSC_DESCRIPTION "
            sSQL = sSQL + "    FROM  " & sClinicalUser & "dischargesummaryHtml "
            sSQL = sSQL + "   WHERE   "

            ' A Nothing ip_no throws on Length, and the catch below turns that into a Nothing
            ' result.
            If ip_no.Length > 0 Then
                sSQL = sSQL + " IP_NO= :IP_NO"
                oCommand.Parameters.AddWithValue("IP_NO", ip_no)
            End If

            sSQL = sSQL & " and ds_slno=:DS_SLNO "
            oCommand.Parameters.AddWithValue("DS_SLNO", If(ds_slno, ""))

            ' dtnslno is an Integer, so it is concatenated as digits rather than bound.
            If dtnslno > 0 Then
                sSQL = sSQL & " and DTN_SLNO= " & dtnslno & ""
            End If

            sSQL = sSQL + " ORDER BY DTN_SLNO DESC "

            oCommand.CommandText = sSQL

            Using oDataReader As OracleDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch Exp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' Callers must check for Nothing, which stands for any failure, as opposed to an empty
            ' table, which means no rows matched.
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
#End Region


#Region "Get DischargeSummary- DTN- 2015/04/04"

    ''' <summary>
    ''' Lists the discharge summary headers for an admission, newest serial first. An empty CV or TR
    ''' serial does not mean "any": it filters on that column being NULL. An empty doctor code, in
    ''' contrast, applies no doctor filter.
    ''' </summary>
    Public Function GetDischargeSummary(ByVal ip_no As String, Optional ByVal CVSlno As String = "", Optional ByVal TrSlno As String = "", Optional ByVal Docode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        oDataTable = New DataTable

        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sClinicalUser = objAppSettings.GetClinicalUser()
            If CVSlno = "" Then CVSlno = ""
            If TrSlno = "" Then TrSlno = ""
            If Docode = "" Then Docode = ""
            If ip_no = "" Then ip_no = ""

            sSQL = "  SELECT * "
            sSQL = sSQL + "    FROM  " & sClinicalUser & "dischargesummary "
            sSQL = sSQL + "   WHERE     "

            If ip_no.Length > 0 Then
                sSQL = sSQL + " IP_NO= ?"
                oCommand.Parameters.AddWithValue("IP_NO", ip_no)
            End If

            ' Each condition begins with " and", so it relies on the IP_NO condition coming first.
            ' Parameters are added in the same order as the conditions appear so the positional
            ' "?" marks line up.
            If CVSlno.Length > 0 Then
                sSQL = sSQL + " and  CV_SLNO=?"
                oCommand.Parameters.AddWithValue("CV_SLNO", CVSlno)
            Else
                sSQL = sSQL + " and  CV_SLNO is null"

            End If
            If TrSlno.Length > 0 Then
                sSQL = sSQL + " and TR_SLNO=? "
                oCommand.Parameters.AddWithValue("TR_SLNO", TrSlno)
            Else
                sSQL = sSQL + " and  TR_SLNO is null"

            End If
            If Docode.Length > 0 Then
                sSQL = sSQL + " and  Do_Code= ?"
                oCommand.Parameters.AddWithValue("Do_Code", Docode)
            End If

            ' Serials come from max + 1 at insert time, so descending order puts the most recently
            ' created summary in the first row.
            sSQL = sSQL + " ORDER BY DS_SLNO DESC "

            oCommand.CommandText = sSQL

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch Exp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
#End Region

#Region "Get Admiss Summary- DTN- 2015/04/04 - 001"

    ''' <summary>
    ''' Returns the admission row for one IP number, joined to its doctor. SaveEditDischargeSummary
    ''' depends on the column aliases and names in this SELECT.
    ''' </summary>
    Public Function GetIPadmissDischarge(ByVal ip_no As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        oDataTable = New DataTable

        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' IPD_DATE is aliased Admitdate because SaveEditDischargeSummary reads it under that
            ' name.
            sSQL = " select i.IP_NO,i.IPD_DATE Admitdate,i.PTC_PTNAME,i.IPD_DISC,i.IPC_STATUS,i.US_CODE,i.IPC_DISSUMM ,i.DO_CODE,i.PT_NO,i.BD_CODE,d.DOC_NAME"

            ' The join to doctor is an inner join, so an admission whose DO_CODE has no doctor row
            ' returns no rows. These tables are not given the sClinicalUser prefix.
            sSQL = sSQL + " from ipadmiss i, doctor D where IP_NO=? and I.DO_CODE =D.DO_CODE   "
            sSQL = sSQL + "order by IPD_DATE"

            oCommand.CommandText = sSQL
            oCommand.Parameters.AddWithValue("IP_NO", If(ip_no, ""))
            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch Exp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function
#End Region

#Region "Get Department Code - DTN- 2015/07/13 - 001"

    ''' <summary>
    ''' Returns the department and specialty codes of a doctor by joining doctor to speciality on
    ''' sp_code.
    ''' </summary>
    Public Function GetDepartmentCode(ByVal Do_code As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim OleDbData As DataTable = New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sSQL As String = ""

        Try
            con.ConnectionString = objAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' IN with one bound "?" behaves as an equality test. A comma-separated list passed as
            ' Do_code is compared as one whole string, not split into several codes.
            sSQL = "Select speciality.dp_code,speciality.sp_code from doctor,speciality where doctor.sp_code=speciality.sp_code and doctor.do_code in (?)"
            cmd.CommandText = sSQL
            cmd.Parameters.AddWithValue("do_code", If(Do_code, ""))
            Using Reader As OleDbDataReader = cmd.ExecuteReader()
                OleDbData.Load(Reader)
            End Using


            Return OleDbData
        Catch _Exp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & _Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, _Exp, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function
#End Region

#Region "Get Unit Code - DTN- 2015/07/13 - 001"

    ''' <summary>
    ''' Lists every doctor in each active unit that the given doctor actively belongs to, limited to
    ''' the session's hospital code. The rows are ordered by unit code, so rows for the same unit
    ''' come together.
    ''' </summary>
    Public Function GetUnitDetails(ByVal DoCode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim oCommand As New OleDbCommand
        Dim oConnection As New OleDbConnection
        Dim sSQL As String = ""
        oDataTable = New DataTable

        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sClinicalUser = objAppSettings.GetClinicalUser()


            ' The subquery finds the doctor's units where Duc_status is 'Y'. The outer query then
            ' returns all members of those units, not only the given doctor.
            sSQL = "SELECT DOCUNITDETL.ut_code,Utc_desc,DOCUNITDETL.do_code,Doc_name,DUC_DOCDESIGNATION,DUC_HEAD,UTC_OPDAYS FROM DOCUNITDETL, unit, doctor WHERE DOCUNITDETL.ut_code = unit.ut_code AND DOCUNITDETL.do_code = doctor.do_code " & _
            " AND DOCUNITDETL.ut_code IN (SELECT ut_code FROM DOCUNITDETL WHERE Do_code = ? and Duc_status='Y') " & _
            "AND DOCUNITDETL.MH_CODE = ? and Utc_status='Y' ORDER BY DOCUNITDETL.ut_code "

            oCommand.CommandText = sSQL
            oCommand.Parameters.AddWithValue("Do_code", If(DoCode, ""))
            ' The hospital code comes from the session, so the unit list is always limited to the
            ' hospital of the current user.
            oCommand.Parameters.AddWithValue("MH_CODE", Convert.ToString(System.Web.HttpContext.Current.Session("HoCode")))

            Using oDataReader As OleDbDataReader = oCommand.ExecuteReader()
                oDataTable.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch Exp As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

#End Region

#End Region

End Class
