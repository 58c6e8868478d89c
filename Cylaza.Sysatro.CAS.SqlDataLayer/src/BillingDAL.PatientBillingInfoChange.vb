' Reads and updates patient billing data over OleDb against an Oracle schema; only
' SavePatBillingInfoChange writes. It pushes a patient's corrected name, address, salutation code,
' guardian, sex, mobile and email into the bill, admission, visit, collection, return, receipt and
' patient tables, then logs old and new values, all in one transaction. The other functions are
' lookups: a bill by bill, patient and mobile number; whether a procedure code is active;
' payment-mode totals for a list of bill serial numbers; and a customer's insurance, scheme and
' referral hospital. Each function opens its own connection, logs failures through
' AppSettings.SaveTextToFile and returns a sentinel value instead of throwing.
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL

#Region "Methods"

    ''' <summary>
    ''' Returns the string "true" when all eight updates and the log insert have run and been
    ''' committed, and "false" otherwise. Every statement uses positional "?" markers, so the
    ''' AddWithValue calls must follow the markers' order in the SQL text, not the column names.
    ''' </summary>
    Public Function SavePatBillingInfoChange(ByVal _billingInfo As PatientBillingInfoChange) As String

        Dim oCloseSettings As New AppSettings()
        Dim thisConnection As New OleDbConnection
        Dim thisCommand As New OleDbCommand
        Dim thisTransaction As OleDbTransaction = Nothing
        Dim ds As New DataTable
        Dim sSQLUpdate As String = ""

        Try
            ' One command object is bound to the transaction and reused for every statement, so
            ' all nine statements commit together or are rolled back together.
            thisConnection.ConnectionString = oCloseSettings.GetConnectionString()
            thisConnection.Open()
            thisCommand.Connection = thisConnection
            thisTransaction = thisConnection.BeginTransaction
            thisCommand.Transaction = thisTransaction

            ' Most updates only touch rows dated from dDateFrom at 00:00:00 up to the end of today
            ' at 23:59:59. If dDateFrom is later than today, the BETWEEN range is empty and these
            ' updates change nothing, but the PATIENT update and the log insert still run.
            sSQLUpdate = " UPDATE PBILLMAST "
            sSQLUpdate += " SET  HOC_PTNAME   = ?,"
            sSQLUpdate += " SA_CODE      = ?,BMC_MOBILENO=? "
            ' The dates are written into the SQL text rather than bound. InvariantCulture keeps
            ' "/" as the separator and Western digits, so the text always matches the 'dd/MM/yyyy
            ' hh24:mi:ss' mask given to TO_DATE, whatever culture the server uses.
            sSQLUpdate += " WHERE  PT_NO = ? AND BMD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate += " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            ' Each property that is Nothing is sent as an empty string, so no parameter is bound
            ' without a value. On these Oracle columns an empty string is stored as NULL.
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewMobileNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            ' BILLMAST also gets the first two address lines and the sex, and SA_CODE is filled
            ' from Salutation here as it is in every other table.
            sSQLUpdate = " UPDATE BILLMAST "
            sSQLUpdate = sSQLUpdate + " SET  PTC_NAME    = ?,"
            sSQLUpdate = sSQLUpdate + " BMC_LOADD1  = ?,"
            sSQLUpdate = sSQLUpdate + " BMC_LOADD2  = ?	,"
            sSQLUpdate = sSQLUpdate + " SA_CODE	   = ? ,"
            sSQLUpdate = sSQLUpdate + " PTC_SEX     = ?,BMC_MOBILENO=?   "
            sSQLUpdate = sSQLUpdate + " WHERE PT_NO =? AND BMD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate += " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address1, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address2, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Gender, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewMobileNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()


            ' PATIENT is the only table updated with no date filter, so the master record always
            ' takes the new values. It is also the only one updated with all four address lines
            ' and the email.
            sSQLUpdate = " UPDATE PATIENT "
            sSQLUpdate = sSQLUpdate + " SET PTC_PTNAME    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD1    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD2    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD3    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD4    = ? ,"
            sSQLUpdate = sSQLUpdate + " SA_CODE		 = ?,"
            sSQLUpdate = sSQLUpdate + " ptc_guardian  = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_SEX       = ?,  "
            sSQLUpdate = sSQLUpdate + " ptc_mobile  = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_Email      = ?  "
            sSQLUpdate = sSQLUpdate + " WHERE PT_NO =? "

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address1, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address2, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address3, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address4, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Guradian, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Gender, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewMobileNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewEmail, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            ' Admissions are filtered on IPD_DATE and get the same fields as PATIENT except email.
            ' The guardian is stored in ipc_guardian here.
            sSQLUpdate = " UPDATE IPADMISS "
            sSQLUpdate = sSQLUpdate + " SET PTC_PTNAME    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD1    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD2    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD3    = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_LOADD4    = ?,"
            sSQLUpdate = sSQLUpdate + " SA_CODE   	 = ?,"
            sSQLUpdate = sSQLUpdate + " ipc_guardian  = ?,"
            sSQLUpdate = sSQLUpdate + " PTC_SEX       = ?,"
            sSQLUpdate = sSQLUpdate + " ptc_mobile  = ? "
            sSQLUpdate = sSQLUpdate + " WHERE PT_NO =? AND IPD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate + " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address1, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address2, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address3, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address4, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Guradian, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Gender, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewMobileNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            ' The visit, collection-detail and procedure-collection tables only carry the patient
            ' name, so only that field is changed in them, each within the same date window.
            sSQLUpdate = " UPDATE VISITMAST "
            sSQLUpdate = sSQLUpdate & " SET  VSC_PTNAME   = ?"
            sSQLUpdate = sSQLUpdate & " WHERE  PT_NO = ?  AND VSD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate & " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            sSQLUpdate = " UPDATE RECPCOLLECTIONDETL "
            sSQLUpdate = sSQLUpdate + " SET PTC_PTNAME =? "
            sSQLUpdate = sSQLUpdate + " WHERE PT_NO =? AND RCD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate & " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            ' Return and receipt masters get the name and SA_CODE. RECEIPTMAST stores the name in
            ' PTC_NAME, not PTC_PTNAME.
            sSQLUpdate = " UPDATE MRETMAST "
            sSQLUpdate = sSQLUpdate & " SET HOC_PTNAME  = ?,"
            sSQLUpdate = sSQLUpdate & " SA_CODE		 = ?"
            sSQLUpdate = sSQLUpdate & " WHERE PT_NO =?  AND  MRD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate & " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            sSQLUpdate = "  UPDATE RECPCOLLECTIONPROCDETLS "
            sSQLUpdate = sSQLUpdate & " SET PTC_PTNAME   =?           "
            sSQLUpdate = sSQLUpdate & " WHERE PT_NO =?   AND RCD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate & " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            sSQLUpdate = " UPDATE RECEIPTMAST "
            sSQLUpdate = sSQLUpdate & " SET PTC_NAME   =?,"
            sSQLUpdate = sSQLUpdate & " SA_CODE  = ?"
            sSQLUpdate = sSQLUpdate & " WHERE PT_NO =?   AND RPD_DATE between TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSQLUpdate = sSQLUpdate & " and TO_DATE('" & System.DateTime.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.ExecuteNonQuery()

            'update patientbillinfochangelog


            sSQLUpdate = " INSERT INTO PATIENTBILLINFOCHANGELOG "
            ' The log row holds 33 columns: 29 bound markers plus four SQL expressions (sysdate
            ' for the transaction time, the bills-from date, and the old and new dates of birth).
            sSQLUpdate = sSQLUpdate & " (PT_NO,PTD_TRANSDATE,PTD_BILLSFROM,"
            sSQLUpdate = sSQLUpdate & " PTC_OLDPTNAME,PTC_OLDLOADD1,PTC_OLDLOADD2,PTC_OLDLOADD3,PTC_OLDLOADD4,"
            sSQLUpdate = sSQLUpdate & " PTC_NEWPTNAME,PTC_NEWLOADD1,PTC_NEWLOADD2,PTC_NEWLOADD3,PTC_NEWLOADD4,"
            sSQLUpdate = sSQLUpdate & " PTC_OLDSACODE,PTC_NEWSACODE,PTC_OLDGUARDIAN,PTC_NEWGUARDIAN,PTD_OLDDOB,PTD_NEWDOB,PTC_OLDSEX,PTC_NEWSEX,US_CODE,PTC_MODULE,"
            sSQLUpdate = sSQLUpdate & " PTN_NEWYEARAGE,PTN_OLDYEARAGE,PTN_NEWMONTHAGE,PTN_OLDMONTHAGE,PTN_NEWDAYAGE,PTN_OLDDAYAGE,PTC_OLDEMAIL,PTC_NEWEMAIL,PTC_OLDMOBILE,PTC_NEWMOBILE)"
            sSQLUpdate = sSQLUpdate & " VALUES("
            ' PTD_BILLSFROM stores only the day of dDateFrom, with no time part. PTD_TRANSDATE
            ' takes the database server's clock through sysdate, not the web server's.
            sSQLUpdate = sSQLUpdate & "?,sysdate" & ",TO_DATE('" & _billingInfo.dDateFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') ,"
            sSQLUpdate = sSQLUpdate & "?,?,?,?,?,"
            sSQLUpdate = sSQLUpdate & "?,?,?,"
            sSQLUpdate = sSQLUpdate & "?,?,?,?,"
            ' OldDOB and DOB are written as date literals, so they are always stored and never
            ' pass through the empty-string fallback the bound values use.
            sSQLUpdate = sSQLUpdate & "?,?,TO_DATE('" & _billingInfo.OldDOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'),TO_DATE('" & _billingInfo.DOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy'),?,"
            sSQLUpdate = sSQLUpdate & "?,?,?,"
            sSQLUpdate = sSQLUpdate & "?,?,?,?,"
            sSQLUpdate = sSQLUpdate & "?,?,?,?,?,?)"

            thisCommand.CommandText = sSQLUpdate
            thisCommand.Parameters.Clear()
            ' Bound values run in column order: patient number; old name and four old address
            ' lines; new name and four new lines; old and new salutation code; old and new
            ' guardian; old and new sex; user code; module; ages; old and new email; old and new
            ' mobile. That comes to 29 values.
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldPatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldAddress1, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldAddress2, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldAddress3, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldAddress4, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.PatientName, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address1, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address2, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address3, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Address4, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldSalutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Salutation, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldGuradian, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Guradian, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldGender, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.Gender, ""))
            ' The user code is read from the current web session. If the "UserCode" entry is
            ' missing, CStr gives Nothing and an empty string is stored. The call needs an HTTP
            ' request context.
            thisCommand.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.cModule, ""))
            ' For the three age pairs, the new value comes before the old one, unlike the other
            ' old/new pairs. This matches the column list's PTN_NEWYEARAGE, PTN_OLDYEARAGE order.
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.YearAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldYearAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.MonthAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldMonthAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.DayAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldDayAge, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldEmail, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewEmail, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.OldMobileNo, ""))
            thisCommand.Parameters.AddWithValue("?", If(_billingInfo.NewMobileNo, ""))
            thisCommand.ExecuteNonQuery()
            ' Commit happens only after the log insert succeeds, so the data tables are never left
            ' changed without a matching log row.
            thisTransaction.Commit()
            thisConnection.Close()
            Return "true"
        Catch SqlExcep As Exception
            ' Any failure in the try block, including a failed Open or BeginTransaction, reaches
            ' here. Rollback runs only when a transaction was started, and it undoes every
            ' statement already executed.
            If thisTransaction IsNot Nothing Then
                If thisTransaction IsNot Nothing Then thisTransaction.Rollback()
            End If
            oCloseSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & SqlExcep.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, SqlExcep, "", "")
            ' Failure is reported as the string "false", so callers must compare text rather than
            ' test a Boolean.
            Return "false"
        Finally
            ' Runs on both success and failure. It releases the command and the connection even
            ' after the explicit Close on the success path.
            thisCommand.Dispose()
            thisConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most one row, holding the patient number, name, mobile and MH_CODE of the latest
    ''' non-cancelled bill that matches all three arguments, or an empty table when none matches.
    ''' Returns Nothing on error.
    ''' </summary>
    Public Function GetPatientDetailsFromBillno(ByVal PatientId As String, ByVal bmno As String, ByVal MobileNo As String) As DataTable

        Dim SQLSelect As String = ""
        Dim ds As New DataTable
        Dim ocloseSettings As New AppSettings()
        Dim thisConnection As New OleDbConnection
        Dim thisCommand As New OleDbCommand
        Dim funcs As New ClassDbFunctions
        Try
            thisConnection.ConnectionString = ocloseSettings.GetConnectionString()
            thisConnection.Open()
            thisCommand.Connection = thisConnection
            ' The ORDER BY sits in the subquery because Oracle assigns ROWNUM before ordering at
            ' the same level. Filtering ROWNUM = 1 outside therefore keeps the bill with the
            ' newest BMD_DATE.
            SQLSelect = " SELECT  pt_no, ptc_name ,BMC_MOBILENO,MH_CODE FROM (select billmast.pt_no , billmast.ptc_name ,billmast.BMC_MOBILENO, billmast.MH_CODE"
            SQLSelect = SQLSelect + " from billmast  where "
            SQLSelect = SQLSelect + " billmast.bm_no =?  "
            SQLSelect = SQLSelect + " and billmast.pt_no =?  "
            SQLSelect = SQLSelect + " and billmast.BMC_MOBILENO =?  "
            ' Only bills whose BMC_CANCEL is NULL count. Any non-null cancel flag excludes the
            ' bill.
            SQLSelect = SQLSelect + " and  billmast.BMC_CANCEL is null  ORDER BY billmast.BMD_DATE DESC )  "
            SQLSelect = SQLSelect + " WHERE ROWNUM =1 "
            thisCommand.CommandText = SQLSelect
            ' Values are bound in the SQL's marker order (bill number, patient, mobile), which
            ' differs from the order of the function's parameters.
            thisCommand.Parameters.AddWithValue("?", If(bmno, ""))
            thisCommand.Parameters.AddWithValue("?", If(PatientId, ""))
            thisCommand.Parameters.AddWithValue("?", If(MobileNo, ""))
            Using dr As OleDbDataReader = thisCommand.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch SqlExcep As Exception
            ' Unlike the other functions, this log message does not read the HTTP request and
            ' passes no exception object.
            ocloseSettings.SaveTextToFile("BillingDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & SqlExcep.Message & " Exception Source : " & SqlExcep.Source, Nothing, "", "")
            Return Nothing
        Finally
            thisCommand.Dispose()
            thisConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns True when at least one prodescription row has this code and status 'Y'. A NULL
    ''' status counts as 'N', so such a procedure is treated as invalid.
    ''' </summary>
    Public Function CheckValidProcedure(ByVal PdCode As String) As Boolean

        Dim sSQLSelect As String = ""
        Dim vcnt As Double
        Dim ocloseSettings As New AppSettings()
        Dim thisConnection As New OleDbConnection
        Dim thisCommand As New OleDbCommand
        Try
            thisConnection.ConnectionString = ocloseSettings.GetConnectionString()
            thisConnection.Open()
            thisCommand.Connection = thisConnection

            sSQLSelect = "select count(pd_code) cnt from prodescription where  pd_code=?  and nvl(PDC_STATUS,'N')='Y'"
            thisCommand.CommandText = sSQLSelect
            thisCommand.Parameters.AddWithValue("?", If(PdCode, ""))
            ' COUNT always returns a single number, even for no matches, and ExecuteScalar's
            ' result is converted to Double here. For example, 0 gives False and 2 gives True.
            vcnt = thisCommand.ExecuteScalar
            thisConnection.Close()

            If vcnt > 0 Then
                Return True
            Else
                Return False
            End If
        Catch SqlExcep As Exception
            ocloseSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & SqlExcep.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, SqlExcep, "", "")

            ' A database error also returns False, so callers cannot tell a failed query from an
            ' inactive or unknown procedure.
            Return False
        Finally
            thisCommand.Dispose()
            thisConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one row per user, inpatient number, IP/OP flag, payment type and bank, holding cash,
    ''' card, cheque, credit, bank, round-off and net totals plus a bill count. Returns Nothing on
    ''' error.
    ''' </summary>
    Public Function GetPaymentModewiseAmount(ByVal bmcSlno As String) As DataTable
        Dim ocloseSettings As New AppSettings()
        Dim thisConnection As New OleDbConnection
        Dim thisCommand As New OleDbCommand
        Dim thisTable As New DataTable

        Dim sSQLSelect As String = ""
        ' The input is a list of serial numbers joined by the three-character separator ','. For
        ' example, 101','102','103 splits into three values and produces "in (?,?,?)". Outer
        ' quotes must not be included, or they stay on the first and last values. Nothing or an
        ' empty string yields a single empty value and one marker.
        Dim slnoValues As String() = If(bmcSlno, "").Split(New String() {"','"}, StringSplitOptions.None)
        ' The array holds exactly one "?" per value, so the number of markers in the IN list
        ' always equals the number of parameters bound below.
        Dim slnoMarks(slnoValues.Length - 1) As String
        For i As Integer = 0 To slnoValues.Length - 1
            slnoMarks(i) = "?"
        Next
        Try

            thisConnection.ConnectionString = ocloseSettings.GetConnectionString()
            thisConnection.Open()
            thisCommand.Connection = thisConnection

            sSQLSelect = " SELECT SUM(NVL(Billmast.BMN_CASH,0))  AS Cash,"
            sSQLSelect = sSQLSelect & "   SUM(NVL(Billmast.BMN_CARD,0))  AS Card,"
            ' Cheque-type amounts are split by Bmc_Banktranstype: 'D' goes to the cheque column
            ' and 'B' to the bank column. Any other type contributes 0 to both.
            sSQLSelect = sSQLSelect & "   SUM(DECODE(Billmast.Bmc_Banktranstype,'D',NVL(Billmast.Bmn_Cheque,0),0)) AS cheque,"
            ' Credit only counts bills whose bmc_cacr is 'R'. NULL credit amounts are ignored by
            ' SUM.
            sSQLSelect = sSQLSelect & "   SUM(DECODE(billmast.bmc_cacr,'R',Billmast.BMN_CREDIT,0)) AS Credit,"
            sSQLSelect = sSQLSelect & "   SUM(DECODE(Billmast.Bmc_Banktranstype,'B',NVL(Billmast.Bmn_Cheque,0),0)) AS Bank,"
            sSQLSelect = sSQLSelect & "   SUM(NVL(BMN_ROUND,0)) RoundOff,"
            sSQLSelect = sSQLSelect & "   SUM(billmast.BMN_NETAMT) AS Amount,"
            sSQLSelect = sSQLSelect & "   Initcap(users.usc_name)  AS usc_name,"
            sSQLSelect = sSQLSelect & "   users.us_code,"
            sSQLSelect = sSQLSelect & "   COUNT(bmc_slno) AS billcount,"
            sSQLSelect = sSQLSelect & "   Billmast.IP_NO,"
            sSQLSelect = sSQLSelect & "   BILLMAST.BP_CODE,"
            ' The payment-type label falls back to the swipe machine's description when the bill
            ' has no bank payment type.
            sSQLSelect = sSQLSelect & "   BILLMAST.BKC_CODE,BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC) BPC_PAYTYPES"
            sSQLSelect = sSQLSelect & " FROM Billmast,"
            sSQLSelect = sSQLSelect & " Users,Bankpaymenttypes,bankmast,SWIPEMACHINES"
            sSQLSelect = sSQLSelect & " WHERE Billmast.US_CODE = Users.US_CODE"
            ' NVL makes a NULL cancel flag count as 'N', so only bills explicitly flagged with
            ' another value are left out.
            sSQLSelect = sSQLSelect & " AND NVL(Billmast.BMC_CANCEL,'N')= 'N'"
            sSQLSelect = sSQLSelect & " AND bmc_slno in (" & String.Join(",", slnoMarks) & ") "
            ' The (+) outer joins keep bills with no bank payment type, bank or swipe machine. The
            ' related columns then come back NULL.
            sSQLSelect = sSQLSelect & " AND BILLMAST.bp_code = Bankpaymenttypes.bp_code(+)"
            sSQLSelect = sSQLSelect & " AND BILLMAST.BKC_CODE = bankmast.BKC_CODE(+) AND BILLMAST.SW_CODE = SWIPEMACHINES.SW_CODE(+)"
            ' Grouping also uses BILLMAST.BMC_IPOP, which is not selected, so two result rows can
            ' show identical key columns when one user has both kinds of bill.
            sSQLSelect = sSQLSelect & " GROUP BY USERS.us_code,"
            sSQLSelect = sSQLSelect & "   users.usc_name,"
            sSQLSelect = sSQLSelect & "   Billmast.IP_NO,"
            sSQLSelect = sSQLSelect & "   BILLMAST.BMC_IPOP,"
            sSQLSelect = sSQLSelect & "   BILLMAST.BP_CODE,"
            sSQLSelect = sSQLSelect & "   BILLMAST.BKC_CODE,BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC)"
            ' Groups whose net amount sums to zero are dropped. For example, a 500 bill and a -500
            ' bill in the same group produce no row.
            sSQLSelect = sSQLSelect & " HAVING SUM(NVL(billmast.BMN_NETAMT,0)) <> 0 "
            thisCommand.CommandText = sSQLSelect
            thisCommand.Parameters.Clear()
            ' Values are bound in the order they appeared in the input string, matching the
            ' markers built from the same array.
            For Each slnoValue As String In slnoValues
                thisCommand.Parameters.AddWithValue("?", slnoValue)
            Next
            Using dr As OleDbDataReader = thisCommand.ExecuteReader
                thisTable.Load(dr)
            End Using

            thisConnection.Close()

            Return thisTable

        Catch SqlExcep As Exception
            ocloseSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & SqlExcep.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, SqlExcep, "", "")

            Return Nothing
        Finally
            thisCommand.Dispose()
            thisConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns the active customer's insurance flag (defaulting to 'N') with its schemes and
    ''' referral hospitals. Because both are outer joins, a customer with two schemes and three
    ''' hospitals yields six rows, and one with neither yields a single row with NULLs.
    ''' </summary>
    Public Function GetInsuredCustomer(ByVal cucode As String) As DataTable
        Dim thisConnection As New OleDbConnection
        Dim thisCommand As New OleDbCommand
        Dim objTransaction As OleDbTransaction
        Dim cUpdatestring As String = ""
        Dim ocloseSettings As New AppSettings()
        Dim ds As New DataTable
        Try
            thisConnection.ConnectionString = ocloseSettings.GetConnectionString()
            thisConnection.Open()
            thisCommand.Connection = thisConnection
            objTransaction = thisConnection.BeginTransaction
            thisCommand.Transaction = objTransaction
            cUpdatestring += " SELECT nvl(CUC_INSURANCE,'N') CUC_INSURANCE,schememast.SC_CODE,schememast.SCC_DESC,refhosp.RH_CODE, refhosp.RHC_DESC  FROM "
            cUpdatestring += " customer,schememast,refhosp WHERE "
            cUpdatestring += " customer.cu_code=schememast.SCC_CUCODE(+) "
            cUpdatestring += " and customer.cu_code=refhosp.cu_code(+) "
            ' Only customers with CUC_STATUS 'Y' are returned. An unknown or inactive code gives
            ' an empty table.
            cUpdatestring += " and customer.CU_CODE=? AND customer.CUC_STATUS='Y'"

            thisCommand.CommandText = cUpdatestring
            thisCommand.CommandText = cUpdatestring
            thisCommand.Parameters.AddWithValue("?", If(cucode, ""))
            Using dr As OleDbDataReader = thisCommand.ExecuteReader
                ds.Load(dr)
            End Using


            Return ds
        Catch SqlExcep As Exception
            ocloseSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & SqlExcep.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, SqlExcep, "", "")
            ' On error this function returns the table it was filling, which may be empty or
            ' partly loaded, instead of Nothing as the other lookups do.
            Return ds
        Finally
            thisCommand.Dispose()
            thisConnection.Dispose()
        End Try

    End Function

#End Region

End Class
