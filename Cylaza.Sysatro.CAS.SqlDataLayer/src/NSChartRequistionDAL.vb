' Reads and writes record requisitions, which are requests for a patient's chart, along with the
' outlet and chart-out data around them, using Oracle SQL over OleDb. Every public method opens
' its own connection from the AppSettings connection string and binds positional "?" parameters
' through AddParameter, in the same order as the placeholders. Command and connection are disposed
' in Finally. Several queries read the hospital and outlet codes from the ASP.NET session, so they
' need a live HTTP request. Failures are logged through SaveTextToFile and reported as False or
' Nothing rather than rethrown. An insert first calls GetSlno, on a separate connection, to get
' the new serial number.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection.MethodBase


''' <summary>
''' Methods share no connection or transaction: each call is self-contained. The only instance state
''' any method writes is sClinicalUser, which LoadOutletForEMR sets.
''' </summary>
Public Class NSChartRequistionDAL

    Dim _appSetting As New AppSettings
    Dim _oleDbTrans As OleDbTransaction
    ''' <summary>
    ''' Holds the schema prefix from AppSettings.GetClinicalUser. LoadOutletForEMR overwrites it on
    ''' each call and pastes it straight into its SQL text.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb binds parameters by position, so the "?" name is not used to match anything. Callers
    ''' must add values in exactly the order the placeholders appear in the SQL. Both Nothing and
    ''' DBNull are sent as DBNull.Value, so the column receives SQL NULL.
    ''' </summary>
    Private Sub AddParameter(ByVal oOleDbCommand As OleDbCommand, ByVal value As Object)
        If value Is Nothing OrElse TypeOf value Is DBNull Then
            oOleDbCommand.Parameters.AddWithValue("?", DBNull.Value)
        Else
            oOleDbCommand.Parameters.AddWithValue("?", value)
        End If
    End Sub

    ''' <summary>
    ''' The mode selects the action: "S" inserts a new requisition, "E" edits one, and "D" marks it
    ''' cancelled. Any other mode, including the default "", runs no statement but still commits and
    ''' returns True. True means only that no exception occurred; an edit or cancel matching no
    ''' RR_SLNO also returns True.
    ''' </summary>
    Public Function SaveChartRerquistion(ByVal NSChartRequstionDto As NSChartRequistionDto, Optional ByVal mode As String = "") As Boolean
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbTrans As OleDbTransaction = Nothing
        Dim iRowCount As Integer = 0
        Dim sSQL As String = ""
        Dim sMhCode = ""


        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' The single statement runs inside a transaction, so it is committed at the end of the
            ' Try or rolled back in the Catch.
            oOleDbTrans = oOleDbConnection.BeginTransaction()
            oOleDbCommand.Transaction = oOleDbTrans
            If mode = "S" Then
                With NSChartRequstionDto
                    ' GetSlno runs on its own connection, outside this transaction, and receives
                    ' the current year, for example 2031. If it fails it returns Nothing, and
                    ' AddParameter then sends NULL as RR_SLNO.
                    Dim sSlno = GetSlno(.CRCMHCODE, Date.Now.Year)
                    sSQL = " INSERT INTO ""RECORDREQUISITION"" ( ""RR_SLNO"",""PT_NO"", ""RRC_DESC"", ""RRC_CANCEL"", ""US_CODE"", ""RRD_DATE"",""RRC_REQBY"",""RRC_CHATOUTSTATUS"", ""OU_CODE"",  "
                    ' The statement names eleven columns but has ten placeholders, because
                    ' RRC_CANCEL is always inserted as a literal NULL. The ten AddParameter calls
                    ' below follow the remaining column order.
                    sSQL = sSQL & """RRC_TAKEN"", ""RRC_MHCODE"" ) VALUES ( ?,?, ?, NULL,?,to_date(?,'dd/MM/yyyy hh24:mi:ss'),?, ?, ?, ?, ? ) "
                    oOleDbCommand.CommandText = sSQL
                    AddParameter(oOleDbCommand, sSlno)
                    AddParameter(oOleDbCommand, .PTNO)
                    AddParameter(oOleDbCommand, .CRCDESC)
                    AddParameter(oOleDbCommand, .USCODE)
                    ' The invariant culture keeps "/" and ":" literal whatever the thread culture
                    ' is. HH gives a 24-hour value matching the hh24 mask in to_date, so 2:07:09
                    ' PM is sent as "14:07:09".
                    AddParameter(oOleDbCommand, .CRDDATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture))
                    AddParameter(oOleDbCommand, .CRCREQBY)
                    AddParameter(oOleDbCommand, .CRCCHATOUTSTATUS)
                    AddParameter(oOleDbCommand, .OUCODE)
                    AddParameter(oOleDbCommand, .CRCTAKEN)
                    AddParameter(oOleDbCommand, .CRCMHCODE)
                    oOleDbCommand.ExecuteNonQuery()
                End With
            ElseIf mode = "E" Then
                With NSChartRequstionDto
                    ' An edit changes only the description, requester, chart-out status and
                    ' outlet. PT_NO, the request date, RRC_TAKEN and RRC_MHCODE keep their
                    ' inserted values, and the row is found by CRSLNO.
                    sSQL = " UPDATE ""RECORDREQUISITION"" SET ""RRC_DESC"" = ?, ""RRC_REQBY"" = ?, ""RRC_CHATOUTSTATUS"" = ?, "
                    sSQL = sSQL & " ""OU_CODE"" = ? WHERE ""RR_SLNO"" = ?  "
                    oOleDbCommand.CommandText = sSQL
                    AddParameter(oOleDbCommand, .CRCDESC)
                    AddParameter(oOleDbCommand, .CRCREQBY)
                    AddParameter(oOleDbCommand, .CRCCHATOUTSTATUS)
                    AddParameter(oOleDbCommand, .OUCODE)
                    AddParameter(oOleDbCommand, .CRSLNO)
                    iRowCount = oOleDbCommand.ExecuteNonQuery
                End With
            ElseIf mode = "D" Then
                With NSChartRequstionDto


                    ' Cancelling does not delete the row; it sets RRC_CANCEL to 'C'.
                    ' CheckChartRequestForEntry and CheckOutlet exclude rows marked this way.
                    sSQL = " UPDATE ""RECORDREQUISITION"" SET ""RRC_CANCEL"" = 'C' WHERE ""RR_SLNO"" = ?  "
                    oOleDbCommand.CommandText = sSQL
                    AddParameter(oOleDbCommand, .CRSLNO)
                    iRowCount = oOleDbCommand.ExecuteNonQuery

                End With
            End If
            oOleDbTrans.Commit()
            oOleDbConnection.Close()
            Return True
        Catch Exception As Exception
            ' The transaction is Nothing when the connection failed to open or BeginTransaction
            ' threw, so there is nothing to roll back in that case.
            If oOleDbTrans IsNot Nothing Then
                If oOleDbTrans IsNot Nothing Then oOleDbTrans.Rollback()
            End If
            ' The log message reads HttpContext.Current.Request.RawUrl, so this error path depends
            ' on a current web request.
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & Exception.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Exception, "", "")
            Return False
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns OUC_DESC and OU_CODE for one outlet code. An unknown code gives an empty table,
    ''' while a database error gives Nothing, so callers must tell these two results apart.
    ''' </summary>
    Public Function LoadOutletDesc(ByVal OUCODE As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            sSql = " SELECT OUC_DESC,OU_CODE from OUTLET where OU_CODE=?"
            oOleDbCommand.CommandText = sSql
            AddParameter(oOleDbCommand, OUCODE)

            ' DataTable.Load copies all rows before the reader is closed, so the table stays
            ' usable after the connection is disposed.
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function gen_reqslno for the next requisition serial for a hospital code
    ''' and year. An error returns Nothing.
    ''' </summary>
    Public Function GetSlno(ByVal hocode As String, ByVal Layear As Integer) As String
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Dim sSlno As String = ""
        Dim LoadSlno As String

        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' The function takes the year first and the hospital code second, which is the reverse
            ' of this method's parameters. The AddParameter calls below follow the function's
            ' order.
            sSql = "select gen_reqslno(?,?) from dual"
            oOleDbCommand.CommandText = sSql
            AddParameter(oOleDbCommand, Layear)
            AddParameter(oOleDbCommand, hocode)
            ' Convert.ToString turns a DBNull result into an empty string, so a NULL from the
            ' function reaches the fallback below.
            LoadSlno = Convert.ToString(oOleDbCommand.ExecuteScalar())
            If LoadSlno = "" Then
                ' The fallback builds the hospital code, the last two digits of the current year,
                ' and "000001". For example, "H1" in 2031 gives "H131000001". It uses Date.Today
                ' rather than the Layear argument.
                LoadSlno = hocode & Date.Today.Year.ToString.Substring(2) & "000001"
            End If
            Return LoadSlno
        Catch Exception As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & Exception.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Exception, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's charts that are still out (CHD_IN is null) for the session hospital.
    ''' Chart-outs of type 'R' are joined to their outlet and requisition. All other types are
    ''' joined to the doctor, with an optional salutation.
    ''' </summary>
    Public Function LoadChartOutDetails(ByVal ptno As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' In a UNION ALL the result column names come from this first branch. So in rows from
            ' the doctor branch, the doctor's name appears under TAKENBY and the admission or
            ' consultation label appears under OUC_DESC.
            sSql = "   SELECT RECORDREQUISITION.RRC_TAKEN TAKENBY  ,OUTLET.OUC_DESC,to_char(CHARTOUT.CHD_OUT,'dd/MM/yyyy hh:mi:ss AM') AS CHARTOUTDATE, "
            sSql += "   CHARTOUT.VSC_SLNO, CHARTOUT.CHC_TYPE, CHARTOUT.PT_NO, CHARTOUT.CHD_IN,"
            sSql += " CHARTOUT.CHC_SLNO, CHARTOUT.US_CODE, CHARTOUT.DO_CODE,CHARTOUT.CHD_OUT"
            sSql += "  FROM CHARTOUT, OUTLET, RECORDREQUISITION "
            sSql += " WHERE CHARTOUT.DO_CODE = OUTLET.OU_CODE AND"
            sSql += "   CHARTOUT.CHC_TYPE = 'R' AND"
            sSql += "  RECORDREQUISITION.RR_SLNO = CHARTOUT.VSC_SLNO AND"
            sSql = sSql & "  CHARTOUT.PT_NO = ?   AND  "
            sSql &= "  chartout.chd_in is null and chartout.chc_mhcode=?  "
            ' Both branches must keep the same number and order of columns, because UNION ALL
            ' matches columns by position.
            sSql += " UNION ALL"
            ' NVL supplies 'Dr.' when the outer-joined salutation has no alias. DECODE gives 'For
            ' Admission' for type 'I' and 'For Consultation' for any other non-'R' type.
            sSql += "  SELECT nvl(SAC_ALIAS,'Dr.') || ' ' || DOCTOR.DOC_NAME,DECODE(CHC_TYPE,'I','For Admission','For Consultation') TAKENBY ,to_char(CHARTOUT.CHD_OUT,'dd/MM/yyyy hh:mi:ss AM') AS CHARTOUTDATE ,"
            sSql += "  CHARTOUT.VSC_SLNO, CHARTOUT.CHC_TYPE,"
            sSql += "   CHARTOUT.PT_NO, CHARTOUT.CHD_IN, CHARTOUT.CHC_SLNO,"
            sSql += " CHARTOUT.US_CODE, CHARTOUT.DO_CODE,CHARTOUT.CHD_OUT"
            sSql += "   FROM CHARTOUT, DOCTOR, salutation "
            sSql += " WHERE salutation.sa_code(+) = DOCTOR.sa_code and"
            sSql += " CHARTOUT.DO_CODE = DOCTOR.DO_CODE AND "
            sSql += " CHARTOUT.CHC_TYPE <> 'R' AND"
            sSql &= " CHARTOUT.PT_NO = ?  and chartout.chc_mhcode=?  AND  "
            ' This ORDER BY sorts the combined result of both branches by the time the chart went
            ' out.
            sSql += " chartout.chd_in is null ORDER BY  CHD_OUT  "
            oOleDbCommand.CommandText = sSql
            ' Each branch uses a patient-number placeholder followed by a hospital-code
            ' placeholder, so the pair is bound twice in that order.
            AddParameter(oOleDbCommand, ptno)
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("HoCode"))
            AddParameter(oOleDbCommand, ptno)
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("HoCode"))
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the requisition with this exact serial for the patient and session hospital whose
    ''' chart-out status is 'Y'. Unlike the two lookups below, it does not exclude cancelled rows.
    ''' </summary>
    Public Function CheckChartRequest(ByVal pt_no As String, Optional ByVal slno As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSql = "  SELECT RR_SLNO,to_char(RRD_DATE,'dd/MM/yyyy hh:mi:ss AM') AS RequestDate,RRC_CHATOUTSTATUS,RRC_DESC,RRC_MHCODE,RECORDREQUISITION.PT_NO "
            sSql = sSql & "FROM RECORDREQUISITION  WHERE RECORDREQUISITION.PT_NO = ?  AND   RRC_CHATOUTSTATUS='Y'  and  RECORDREQUISITION.RRC_MHCODE = ? and RECORDREQUISITION.RR_SLNO =? "
            oOleDbCommand.CommandText = sSql
            AddParameter(oOleDbCommand, pt_no)
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("HoCode"))
            AddParameter(oOleDbCommand, slno)
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Finds the patient's requisitions with status 'Y' whose chart is still out. They are matched
    ''' to CHARTOUT by equal timestamps (RRD_CHARTOUTDT = CHD_OUT) rather than by serial. Results
    ''' are limited to the session hospital and one outlet.
    ''' </summary>
    Public Function CheckChartRequestForEntry(ByVal pt_no As String, Optional ByVal OuCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSql = "  SELECT RR_SLNO,to_char(RRD_DATE,'dd/MM/yyyy hh:mi:ss AM') AS RequestDate,OUTLET.OUC_DESC,RRC_CHATOUTSTATUS,RRC_DESC,RRC_MHCODE,RECORDREQUISITION.PT_NO "
            sSql = sSql & "FROM RECORDREQUISITION,CHARTOUT,OUTLET  WHERE RECORDREQUISITION.PT_NO = ? AND RECORDREQUISITION.RRD_CHARTOUTDT = CHARTOUT.CHD_OUT  AND   RRC_CHATOUTSTATUS='Y'  and  RECORDREQUISITION.RRC_MHCODE = ? "
            ' The cancel test also accepts IS NULL because new rows are inserted with RRC_CANCEL
            ' NULL. Under SQL three-valued logic, NULL <> 'C' alone would exclude them.
            sSql &= " AND CHARTOUT.chd_in is null AND OUTLET.OU_CODE = RECORDREQUISITION.OU_CODE AND  (RECORDREQUISITION.RRC_CANCEL <> 'C' OR RECORDREQUISITION.RRC_CANCEL is null)   "
            ' Parameters are added before CommandText is assigned. This works because OleDb binds
            ' them only at execution, but the outlet clause must stay last so its value is added
            ' last.
            AddParameter(oOleDbCommand, pt_no)
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("HoCode"))
            ' Both branches append the same clause; only the value's source differs, either the
            ' given OuCode or the session's "OutletCode".
            If OuCode <> "" Then
                sSql &= " AND RECORDREQUISITION.OU_CODE= ?"
                AddParameter(oOleDbCommand, OuCode)
            Else
                sSql &= " AND RECORDREQUISITION.OU_CODE= ?"
                AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("OutletCode"))
            End If

            oOleDbCommand.CommandText = sSql
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Like CheckChartRequestForEntry, but selects requisitions with status 'N' and has no CHARTOUT
    ''' join. It lists the patient's uncancelled requests at an outlet that have not been charted
    ''' out.
    ''' </summary>
    Public Function CheckOutlet(ByVal pt_no As String, Optional ByVal OuCode As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sSql = "  SELECT RR_SLNO,to_char(RRD_DATE,'dd/MM/yyyy hh:mi:ss AM') AS RequestDate,OUTLET.OUC_DESC,RRC_CHATOUTSTATUS,RRC_DESC,RRC_MHCODE,RECORDREQUISITION.PT_NO "
            sSql = sSql & "FROM RECORDREQUISITION,OUTLET  WHERE RECORDREQUISITION.PT_NO = ? AND  RRC_CHATOUTSTATUS='N'  and  RECORDREQUISITION.RRC_MHCODE = ? "
            sSql &= " AND  OUTLET.OU_CODE = RECORDREQUISITION.OU_CODE AND (RECORDREQUISITION.RRC_CANCEL <> 'C' OR RECORDREQUISITION.RRC_CANCEL is null)  "
            AddParameter(oOleDbCommand, pt_no)
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("HoCode"))
            ' Both branches append the same outlet filter. An empty OuCode falls back to the
            ' session's "OutletCode", and the outlet value is bound after the patient and hospital
            ' values.
            If OuCode <> "" Then
                sSql &= " AND RECORDREQUISITION.OU_CODE= ?"
                AddParameter(oOleDbCommand, OuCode)
            Else
                sSql &= " AND RECORDREQUISITION.OU_CODE= ?"
                AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("OutletCode"))
            End If
            oOleDbCommand.CommandText = sSql
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists the outlets configured in CLINICALPARAM for the session hospital, reading that table
    ''' through the clinical user's schema prefix.
    ''' </summary>
    Public Function LoadOutletForEMR() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim oDataTable As New DataTable
        Try
            ' The prefix is stored in the instance field, so each call replaces whatever value an
            ' earlier call left there.
            sClinicalUser = oAppSettings.GetClinicalUser()
            oOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' The prefix is concatenated directly before CLINICALPARAM with nothing between them,
            ' and it is part of the SQL text rather than a bound parameter.
            sSql = "Select OUTLET.OUC_DESC,OUTLET.OU_CODE from  " & sClinicalUser & "CLINICALPARAM ,OUTLET where CLINICALPARAM.MH_CODE=? "
            ' The (+) marks OUTLET as the optional side of the join. A CLINICALPARAM row with no
            ' matching outlet still appears, with null OUC_DESC and OU_CODE.
            sSql &= " AND  OUTLET.OU_CODE (+)= CLINICALPARAM.OU_CODE "
            oOleDbCommand.CommandText = sSql
            ' This reads the session key "hoCode", spelled differently from the "HoCode" key used
            ' by the other queries.
            AddParameter(oOleDbCommand, Web.HttpContext.Current.Session.Item("hoCode"))
            Using oOleDbDataReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oOleDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

End Class
