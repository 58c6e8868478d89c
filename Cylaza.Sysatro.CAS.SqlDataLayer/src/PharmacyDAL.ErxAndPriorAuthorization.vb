' Runs read-only queries for eRx uploads and prior-authorization requests and returns the rows as
' DataTables. Each method creates its own AppSettings, connection and command, opens the
' connection, loads the reader into a new DataTable, and disposes the command and connection in
' Finally, so the methods share no state and can be called in any order. GetErxDetails lists open
' eRx rows with their request serial (drslno) and next workflow step. Getdrslno also resolves a
' request serial, and Chkcurstat re-reads one row's step. That serial is then passed to
' GetPriorauthmaster and Getpriorauthdetails to load the request header and its lines.
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web.HttpContext
Imports System.Reflection.MethodBase
Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns the code and description of each insurance master row whose status is 'Y'. ORDER BY
    ''' 2 sorts by the second selected column, the description.
    ''' </summary>
    Public Function GetphInsurance() As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            ' The connection string comes from AppSettings on every call, and the connection is
            ' opened before the command is bound to it.
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            strSql = "   SELECT INSURANCEMASTER.in_CODE, INSURANCEMASTER.inC_DESC "
            strSql = strSql & "    FROM INSURANCEMASTER "
            strSql = strSql & "   WHERE (INSURANCEMASTER.inC_status = 'Y') "
            strSql = strSql & "ORDER BY 2 "

            cmd.CommandText = strSql
            ' Load pulls every reader row into the table, and the Using block closes the reader
            ' before the connection is disposed in Finally.
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            ' Failures are logged with the class name, method name and request URL. The method
            ' does not rethrow, so callers get an empty or partly filled table instead of an
            ' exception.
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            ' The command and connection are disposed in Finally, so the connection is released on
            ' both the success path and the error path.
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists eRx uploads for the pharmacies of one unit within a date range that are not cancelled,
    ''' not dispensed and have ERX_AUTH_RESULT 'N'. The _filter text is appended raw after the fixed
    ''' conditions, so it must be empty or begin with a connector such as " AND ".
    ''' </summary>
    Public Function GetErxDetails(ByVal phcode As String, ByVal Fdate As Date, ByVal Tdate As Date, ByVal _filter As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            strSql = " SELECT ERXUPID, "
            ' nvl maps a missing doctor code to the empty string.
            strSql += "       ERXREFNO,nvl(erxuploadmast.do_code,'')do_code,  "
            strSql += "       Transdate, "
            strSql += "       memberid, "
            ' pt_no1 carries the stored patient number unchanged, next to the pt_no column built
            ' on the following line.
            strSql += "       erxuploadmast.pt_no pt_no1, "
            strSql += "       replace( erxuploadmast.pt_no,'%[^a-Z0-9, ]%',' ')pt_no, "
            ' Finds the request serial in patdrgreqmst for the same ERXREFNO. When the upload has
            ' no patient number, it matches request rows whose pt_no is null; otherwise it matches
            ' on pt_no. ROWNUM = 1 keeps the scalar subquery to a single value when several rows
            ' match.
            strSql += "       CASE "
            strSql += "          WHEN erxuploadmast.pt_no IS NULL OR erxuploadmast.pt_no = '' "
            strSql += "          THEN "
            strSql += "             (SELECT dr_slno "
            strSql += "                FROM patdrgreqmst "
            strSql += "               WHERE     pt_no IS NULL "
            strSql += "                     AND ERXREFNO = erxuploadmast.ERXREFNO "
            strSql += "                     AND ROWNUM = 1) "
            strSql += "          WHEN erxuploadmast.pt_no IS NOT NULL OR erxuploadmast.pt_no != '' "
            strSql += "          THEN "
            strSql += "             (SELECT dr_slno "
            strSql += "                FROM patdrgreqmst "
            strSql += "               WHERE     pt_no = erxuploadmast.pt_no "
            strSql += "                     AND ERXREFNO = erxuploadmast.ERXREFNO "
            strSql += "                     AND ROWNUM = 1) "
            strSql += "       END "
            strSql += "          AS drslno, "
            ' Uses the same branch logic as drslno, but returns that request's DRC_CANCEL value.
            strSql += "       CASE "
            strSql += "          WHEN erxuploadmast.pt_no IS NULL OR erxuploadmast.pt_no = '' "
            strSql += "          THEN "
            strSql += "             (SELECT DRC_CANCEL "
            strSql += "                FROM patdrgreqmst "
            strSql += "               WHERE     pt_no IS NULL "
            strSql += "                     AND ERXREFNO = erxuploadmast.ERXREFNO "
            strSql += "                     AND ROWNUM = 1) "
            strSql += "          WHEN erxuploadmast.pt_no IS NOT NULL OR erxuploadmast.pt_no != '' "
            strSql += "          THEN "
            strSql += "             (SELECT DRC_CANCEL "
            strSql += "                FROM patdrgreqmst "
            strSql += "               WHERE     pt_no = erxuploadmast.pt_no "
            strSql += "                     AND ERXREFNO = erxuploadmast.ERXREFNO "
            strSql += "                     AND ROWNUM = 1) "
            strSql += "       END "
            strSql += "          AS DRC_CANCEL, "
            ' Builds the display name as the salutation alias, a space and then the name. The
            ' salutation code comes from the upload, falling back to the patient's code. The name
            ' is ERC_PTNAME when the upload has no pt_no, otherwise the patient master name.
            strSql += "       (SELECT sac_alias "
            strSql += "          FROM salutation "
            strSql += "         WHERE sa_code = NVL (erxuploadmast.erc_sacode, patient.sa_code)) "
            strSql += "       || ' ' "
            strSql += "       || DECODE (NVL (erxuploadmast.pt_no, 'N'), "
            strSql += "                  'N', erxuploadmast.ERC_PTNAME, "
            strSql += "                  PATIENT.PTC_PTNAME) "
            strSql += "          PTC_PTNAME, "
            strSql += "       INITCAP (DOC_NAME) DOC_NAME, "
            ' sel is a constant 'N' added to every returned row.
            strSql += "       'N' sel, "
            strSql += "       ERC_PHDOWNLOADED, "
            strSql += "       ERC_PRIORREQUESTSENT, "
            strSql += "       ERC_PRIORAUTHDOWNLOADED, "
            strSql += "       ERC_DISPENSED, "
            ' Nested DECODE gives the first pending step in a fixed order. Example:
            ' ERC_PHDOWNLOADED 'Y', ERC_PRIORREQUESTSENT 'Y' and ERC_PRIORAUTHDOWNLOADED 'N' yield
            ' 'Waiting for Auth'. When every flag is past 'N', no branch matches and CURRENT_STAT
            ' is null.
            strSql += "       DECODE ( "
            strSql += "          ERC_PHDOWNLOADED, "
            strSql += "          'N', 'Download eRx', "
            strSql += "          DECODE ( "
            strSql += "             ERC_PRIORREQUESTSENT, "
            strSql += "             'N', 'Send P.A. Req.', "
            strSql += "             DECODE ( "
            strSql += "                ERC_PRIORAUTHDOWNLOADED, "
            strSql += "                'N', 'Waiting for Auth', "
            strSql += "                DECODE (ERC_BILLED, "
            strSql += "                        'N', 'Bill Now', "
            strSql += "                        DECODE (ERC_DISPENSED, 'N', 'Update Dispense'))))) "
            strSql += "          CURRENT_STAT, "
            strSql += "       patinsurance.in_code "
            strSql += "  FROM erxuploadmast, "
            strSql += "       patinsurance, "
            strSql += "       doctor, "
            strSql += "       patient "
            ' The (+) markers make patient, doctor and patinsurance outer joins, so uploads
            ' without a matching patient, doctor or insurance row are still returned with nulls in
            ' those columns.
            strSql += " WHERE     erxuploadmast.pt_no = patient.pt_no(+) "
            strSql += "       AND erxuploadmast.do_code = doctor.do_code(+) "
            strSql += "       AND erxuploadmast.ins_slno = patinsurance.ins_slno(+) "
            ' This is the only positional ? placeholder in the statement. The unit code is bound
            ' to it, with Nothing sent as an empty string.
            strSql += "       AND erxuploadmast.erc_phcode In (Select Ph_Code From Pharmacy Where Ou_Code = ?) "
            cmd.Parameters.AddWithValue("?", If(phcode, String.Empty))
            ' Dates are written into the SQL as text. The range runs from 00:00:00 on Fdate to
            ' 23:59:59 on Tdate, so both end days are included in full.
            strSql += "       AND erxuploadmast.TRANSDATE BETWEEN to_date('" & Format(Fdate, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(Tdate, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
            strSql += "       AND cancelled = 'N' "
            strSql += "       AND ERC_DISPENSED = 'N' "
            strSql += "       AND ERX_AUTH_RESULT = 'N' "
            strSql += _filter
            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the first non-cancelled request serial for an eRx reference and member ID, matched
    ''' on the patient number when one is given.
    ''' </summary>
    Public Function Getdrslno(ByVal ptno As String, ByVal erxrefno As String, ByVal memid As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon


            ' In VB, Nothing compares equal to "", so both an empty and a Nothing ptno take the
            ' Else branch, which matches rows whose pt_no is null.
            If ptno <> "" And Not IsDBNull(ptno) Then
                strSql = " SELECT dr_slno "
                strSql += "  FROM patdrgreqmst "
                strSql += " WHERE     pt_no = ? "
                strSql += "       AND ERXREFNO = ? "
                strSql += "       AND MEMBERID = ? "
                strSql += "       AND DRC_CANCEL IS NULL "
                strSql += "       AND ROWNUM = 1 "
                ' OleDb binds ? placeholders by position, so the values are added in the same
                ' order as the placeholders: patient, reference, member.
                cmd.Parameters.AddWithValue("?", ptno)
                cmd.Parameters.AddWithValue("?", If(erxrefno, String.Empty))
                cmd.Parameters.AddWithValue("?", If(memid, String.Empty))
            Else
                strSql = " SELECT dr_slno "
                strSql += "  FROM patdrgreqmst "
                strSql += " WHERE     pt_no is null "
                strSql += "       AND ERXREFNO = ? "
                strSql += "       AND MEMBERID = ? "
                strSql += "       AND DRC_CANCEL IS NULL "
                strSql += "       AND ROWNUM = 1 "
                ' This branch has only two placeholders, so only the reference and member ID are
                ' bound.
                cmd.Parameters.AddWithValue("?", If(erxrefno, String.Empty))
                cmd.Parameters.AddWithValue("?", If(memid, String.Empty))
            End If
            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns one CURRENT_STAT value for the given upload ID. It uses the same step order as
    ''' GetErxDetails, but a CANCELLED value of 'Y' takes priority and yields 'Cancelled'. An
    ''' unknown ID returns an empty table.
    ''' </summary>
    Public Function Chkcurstat(ByVal erxupid As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon


            strSql = " SELECT DECODE ( "
            strSql += "          CANCELLED, "
            strSql += "          'Y', 'Cancelled', "
            strSql += "          DECODE ( "
            strSql += "             ERC_PHDOWNLOADED, "
            strSql += "             'N', 'Download eRx', "
            strSql += "             DECODE ( "
            strSql += "                ERC_PRIORREQUESTSENT, "
            strSql += "                'N', 'Send P.A. Req.', "
            strSql += "                DECODE ( "
            strSql += "                   ERC_PRIORAUTHDOWNLOADED, "
            strSql += "                   'N', 'Waiting for Auth', "
            strSql += "                   DECODE (ERC_BILLED, "
            strSql += "                           'N', 'Bill Now', "
            strSql += "                           DECODE (ERC_DISPENSED, 'N', 'Update Dispense')))))) "
            strSql += "          CURRENT_STAT "
            strSql += "  FROM erxuploadmast "
            strSql += " WHERE erxupid = ? "
            cmd.Parameters.AddWithValue("?", If(erxupid, String.Empty))


            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns customer codes and names, limited to one code when cucode is not blank after
    ''' trimming. A blank or whitespace code returns all customers. A Nothing code makes Trim throw,
    ''' which the Catch turns into an empty table.
    ''' </summary>
    Public Function GetCustomername(ByVal cucode As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            ' The trailing spaces let the optional WHERE clause be appended directly.
            strSql = " SELECT CU_CODE, CUC_NAME  FROM CUSTOMER   "
            If cucode.Trim.Length > 0 Then
                strSql = strSql & " WHERE CU_CODE = ?"
                cmd.Parameters.AddWithValue("?", cucode)
            End If

            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the prior-authorization request header for one request serial, with patient display
    ''' name, insurance customer code and authorization fields.
    ''' </summary>
    Public Function GetPriorauthmaster(ByVal drslno As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            strSql = " SELECT PATDRGREQMST.PT_NO, "
            ' The salutation code is the request's own code when present, otherwise the patient's
            ' code. The same choice is used inside the name expression below.
            strSql += "       NVL (PATDRGREQMST.drc_sacode, patient.sa_code) SA_CODE, "
            strSql += "       (SELECT sac_alias "
            strSql += "          FROM salutation "
            strSql += "         WHERE sa_code = NVL (PATDRGREQMST.drc_sacode, patient.sa_code)) "
            strSql += "       || ' ' "
            strSql += "       || DECODE (NVL (PATDRGREQMST.pt_no, 'N'), "
            strSql += "                  'N', PATDRGREQMST.drc_PTNAME, "
            strSql += "                  PATIENT.PTC_PTNAME) "
            strSql += "          PTC_PTNAME, "
            strSql += "       PATDRGREQMST.DO_CODE, "
            strSql += "       PATDRGREQMST.DRD_DATE, "
            strSql += "       PATDRGREQMST.PH_CODE, "
            strSql += "       PATDRGREQMST.DRC_PRIORITY, "
            strSql += "       PATDRGREQMST.IP_NO, "
            strSql += "       PATDRGREQMST.DR_SLNO, "
            strSql += "       PATDRGREQMST.DRC_CANCEL, "
            strSql += "       PATDRGREQMST.OU_CODE, "
            strSql += "       PATDRGREQMST.US_CODE, "
            ' This column has no alias, so callers reach it by position. A null BMC_SLNO is
            ' returned as 'N'.
            strSql += "       NVL (PATDRGREQMST.BMC_SLNO, 'N'), "
            strSql += "       PATDRGREQMST.ERXREFNO, "
            strSql += "       PATDRGREQMST.MEMBERID, "
            strSql += "       PATDRGREQMST.EMIRATESID, "
            ' Resolves the payer customer for the request's insurance row. The TPA's customer code
            ' is used when a TPA is linked and has one; otherwise the insurer's customer code is
            ' used.
            strSql += "       (SELECT NVL (tpamaster.cu_code, INSURANCEMASTER.CU_CODE) "
            strSql += "          FROM PATINSURANCE, INSURANCEMASTER, tpamaster "
            strSql += "         WHERE     PATINSURANCE.tp_CODE = tpamaster.tp_CODE(+) "
            strSql += "               AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE "
            strSql += "               AND PATINSURANCE.INS_SLNO = PATDRGREQMST.INS_SLNO) "
            strSql += "          cu_code, "
            strSql += "       PATDRGREQMST.PREAUTHCOMMENTS, "
            strSql += "       PATDRGREQMST.PHARMACY_AUTHID "
            ' PATIENT and PATINSURANCE are outer-joined, so a request without a registered patient
            ' or insurance row still returns its header.
            strSql += "  FROM PATIENT, PATDRGREQMST, PATINSURANCE "
            strSql += " WHERE     (PATDRGREQMST.PT_NO = PATIENT.PT_NO(+)) "
            strSql += "       AND (PATDRGREQMST.INS_SLNO = PATINSURANCE.INS_SLNO(+)) "
            strSql += "       AND (PATDRGREQMST.DR_SLNO = ?) "
            cmd.Parameters.AddWithValue("?", If(drslno, String.Empty))
            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns every customer code and name sorted by name, with no filter.
    ''' </summary>
    Public Function GetInsr() As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            strSql = " SELECT CU_CODE, CUC_NAME  FROM CUSTOMER     order by CUC_NAME ASC "


            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the medicine lines of one request serial with the remaining quantity, denial text,
    ''' price, patient share and an insured flag. Lines with a DRC_mark other than 'N', and lines
    ''' with a positive cancelled-rejection quantity, are left out.
    ''' </summary>
    Public Function Getpriorauthdetails(ByVal drslno As String) As DataTable
        Dim MyAppSettings As New AppSettings
        Dim ds As DataTable
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim Mycon As New System.Data.OleDb.OleDbConnection
        Dim strSql As String = ""

        ds = New DataTable
        Try
            Mycon.ConnectionString = MyAppSettings.GetConnectionString()
            Mycon.Open()
            cmd.Connection = Mycon

            strSql = " SELECT MEDDESC.ITC_DESC, "
            ' Remaining quantity is the requested quantity minus any eRx deduction. For example,
            ' drn_qty 10 with a null deduction gives 10, and with a deduction of 3 gives 7.
            strSql += "       patdrgreqdet.drn_qty - NVL (patdrgreqdet.ptn_erx_deductqty, 0) qty, "
            ' Joins the denial code and description with " - ". For example, code X with
            ' description D gives "X - D". With no code, the outer join finds no description and
            ' the value comes out empty.
            strSql += "       TRIM ( "
            strSql += "             PATDRGREQDET.DENIALCODE "
            strSql += "          || DECODE (NVL (PATDRGREQDET.DENIALCODE, 'N'), 'N', '', ' - ') "
            strSql += "          || DENIAL_DESCR) "
            strSql += "          denialreason, "
            strSql += "       PATDRGREQDET.ITN_RATE, "
            strSql += "       PATDRGREQDET.PATIENTSHARE, "
            ' INSURED is 'Y' only when the line has no denial code and a non-zero payment amount.
            ' For example, payment 25 and no denial gives 'Y'. A null or zero payment, or any
            ' denial code, gives 'N'.
            strSql += "       DECODE ( "
            strSql += "          NVL (PATDRGREQDET.DENIALCODE, 'N'), "
            strSql += "          'N', DECODE (NVL (PATDRGREQDET.PAYMENTAMOUNT, 0), 0, 'N', 'Y'), "
            strSql += "          'N') "
            strSql += "          INSURED, "
            strSql += "       ITC_DRGCODE, "
            strSql += "       patdrgreqdet.ptn_erxrejqty_cancld, "
            strSql += "       patdrgreqdet.ptc_erxrejqty_canuser, "
            strSql += "       patdrgreqdet.dr_slno, "
            strSql += "       patdrgreqdet.it_code, "
            strSql += "       patdrgreqmst.us_code, "
            ' CANCEL_FLAG is a constant empty column added to every line.
            strSql += "       '' CANCEL_FLAG ,patdrgreqmst.BMC_SLNO"
            strSql += "  FROM patdrgreqdet, "
            strSql += "       MEDDESC, "
            strSql += "       ECLAIMDENIALCODE, "
            strSql += "       patdrgreqmst "
            strSql += " WHERE     (patdrgreqdet.IT_CODE = MEDDESC.IT_CODE) "
            ' The denial-code table is outer-joined so lines without a denial still appear.
            ' MEDDESC is an inner join, so a line whose item has no description row is dropped.
            strSql += "       AND (PATDRGREQDET.DENIALCODE = ECLAIMDENIALCODE.DENIAL_CODE(+)) "
            strSql += "       AND (NVL (DRC_mark, 'N') = 'N') "
            strSql += "       AND patdrgreqmst.dr_slno = patdrgreqdet.dr_slno "
            ' A null cancelled-rejection quantity counts as 0 and the line is kept. Any positive
            ' quantity excludes the line.
            strSql += "       AND NVL (patdrgreqdet.ptn_erxrejqty_cancld, 0) <= 0 "
            strSql += "       AND (patdrgreqdet.dr_slno = ?) "
            cmd.Parameters.AddWithValue("?", If(drslno, String.Empty))

            cmd.CommandText = strSql
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            MyAppSettings.SaveTextToFile("Method : " & GetCurrentMethod().DeclaringType.Name & " : " & GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ds
        Finally
            cmd.Dispose()
            Mycon.Dispose()
        End Try

    End Function

End Class
