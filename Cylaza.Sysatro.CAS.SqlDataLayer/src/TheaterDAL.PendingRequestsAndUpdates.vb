' Runs the theatre module's database reads and updates against an OleDb data source. Each method
' opens its own connection from the AppSettings connection string, binds its values to positional
' ? placeholders in the order they are added, and closes and disposes the connection and command
' in Finally, so no connection state carries over between calls. Read methods load their rows into
' a DataTable, or return one scalar, and return Nothing when an exception is caught. The two
' update methods run all their statements on one OleDbTransaction and return True after Commit, or
' roll back and return False. Every Catch logs through SaveTextToFile and reads
' HttpContext.Current.Request, so these methods expect to run inside a web request.
#Region "Imports"

Imports Cylaza.Sysatro.CAS.Core.Theater
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection

#End Region

Partial Public Class TheaterDAL
    ''' <summary>
    ''' Returns the copay percent of an anesthesia scheme as a one-column table aliased
    ''' CopayPercent. A non-blank RcCode selects suranesthscheme, which is also keyed by RC_CODE;
    ''' otherwise opsuranesthscheme is queried without it. Any Nothing argument makes Trim throw
    ''' inside the Try, so the call logs the error and returns Nothing.
    ''' </summary>
    Public Function GetAnesthSchemeDetails(ByVal ScCode As String, ByVal SrCode As String, ByVal AnCode As String, ByVal MhCode As String, ByVal RcCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Dt As New DataTable
        Try
            Con.ConnectionString = Appset.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            ' OleDb ignores parameter names and binds by position, so the AddWithValue calls in
            ' each branch must stay in the order of the ? marks: SC, SR, RC, AN and MH here, and
            ' SC, SR, AN and MH in the other branch. For example, an RcCode of "  " trims to
            ' length 0 and takes the opsuranesthscheme branch.
            If RcCode.Trim.Length > 0 Then
                sSQLstring = "  select SRN_COPAYPER CopayPercent from suranesthscheme  where SC_CODE=?" & " and  SR_CODE=?" & " and  RC_CODE=?" & " and  AN_CODE=?" & " and  SRC_MHCODE=?" & " "
                Cmd.Parameters.AddWithValue("@SC_CODE", ScCode.Trim)
                Cmd.Parameters.AddWithValue("@SR_CODE", SrCode.Trim)
                Cmd.Parameters.AddWithValue("@RC_CODE", RcCode.Trim)
                Cmd.Parameters.AddWithValue("@AN_CODE", AnCode.Trim)
                Cmd.Parameters.AddWithValue("@SRC_MHCODE", MhCode.Trim)
            Else
                sSQLstring = "  select SRN_COPAYPER CopayPercent from opsuranesthscheme  where SC_CODE=?" & " and  SR_CODE=?" & " and  AN_CODE=?" & " and  ASC_MHCODE=?" & " "
                Cmd.Parameters.AddWithValue("@SC_CODE", ScCode.Trim)
                Cmd.Parameters.AddWithValue("@SR_CODE", SrCode.Trim)
                Cmd.Parameters.AddWithValue("@AN_CODE", AnCode.Trim)
                Cmd.Parameters.AddWithValue("@ASC_MHCODE", MhCode.Trim)
            End If
            Cmd.CommandText = sSQLstring
            ' Dt.Load reads every row before the Using block disposes the reader, so the table is
            ' complete before the connection closes.
            Using objDR As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(objDR)
            End Using
            Con.Close()
            Return Dt
        Catch ex As Exception
            ' With the declaring type TheaterDAL, the logged text reads "Method : TheaterDAL :
            ' GetAnesthSchemeDetails , Exception: <message> Exception Path : <raw URL> -
            ' TheaterDAL".
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This second Close is harmless because closing an already closed OleDbConnection does
            ' nothing.
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            Appset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists a hospital's postponement requests that are still pending, joined to their theatre
    ''' booking, surgery description, requesting doctor and patient.
    ''' </summary>
    Public Function GetPendingPostPoneRequests(ByVal MhCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Dt As New DataTable
        Try
            Con.ConnectionString = Appset.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            sSQLstring = " SELECT PSC_SLNO, "
            sSQLstring += "       PATSURGPOSTREQ.TB_SLNO, "
            sSQLstring += "       PSD_REQDATE, "
            sSQLstring += "       PSC_REMARKS, "
            sSQLstring += "       PSC_REQDOCODE, "
            sSQLstring += "       PSC_REQSTATUS, "
            sSQLstring += "       THEATBOOK.PT_NO, "
            sSQLstring += "       SRC_DESC, "
            ' The Oracle (+) joins keep rows that have no salutation. The doctor prefix defaults
            ' to 'Dr.', and its dots are removed before a single '.' is appended, so an alias of
            ' 'Dr.' and a name NAME give "Dr.NAME". The patient prefix has no default, and Oracle
            ' treats a null as empty in ||, so a patient with no alias gets ".NAME".
            sSQLstring += "       (REPLACE (NVL (SA1.SAC_ALIAS, 'Dr.'), '.', '') || '.' || DOC_NAME) "
            sSQLstring += "          DOC_NAME, "
            sSQLstring += "       (REPLACE (SA2.SAC_ALIAS, '.', '') || '.' || PATIENT.PTC_PTNAME) "
            sSQLstring += "          PTC_PTNAME "
            sSQLstring += "  FROM PATSURGPOSTREQ, "
            sSQLstring += "       THEATBOOK, "
            sSQLstring += "       SURMAST, "
            sSQLstring += "       DOCTOR, "
            sSQLstring += "       PATIENT, "
            sSQLstring += "       SALUTATION SA1, "
            sSQLstring += "       SALUTATION SA2 "
            sSQLstring += " WHERE     PATSURGPOSTREQ.TB_SLNO = THEATBOOK.TB_SLNO "
            sSQLstring += "       AND PATSURGPOSTREQ.PSC_REQDOCODE = DOCTOR.DO_CODE "
            sSQLstring += "       AND THEATBOOK.SR_CODE = SURMAST.SR_CODE "
            sSQLstring += "       AND THEATBOOK.PT_NO = PATIENT.PT_NO "
            sSQLstring += "       AND DOCTOR.SA_CODE = SA1.SA_CODE(+) "
            sSQLstring += "       AND PATIENT.SA_CODE = SA2.SA_CODE(+) "
            ' NVL counts a request whose status was never set as 'N', so both null and 'N' rows
            ' are returned as pending.
            sSQLstring += "       AND NVL(PATSURGPOSTREQ.PSC_REQSTATUS,'N') = 'N' "
            sSQLstring += "       AND PATSURGPOSTREQ.MH_CODE = ? "
            ' If(MhCode, "") gives the only ? a String even when the caller passes Nothing.
            Cmd.Parameters.AddWithValue("@MH_CODE", If(MhCode, ""))
            Cmd.CommandText = sSQLstring
            Using objDR As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(objDR)
            End Using
            Con.Close()
            Return Dt
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            Appset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Lists a hospital's release requests with patient, theatre, table, doctor and admission
    ''' details, newest first. When both optional dates parse as dd/MM/yyyy, every request inside
    ''' that span is returned whatever its status. Otherwise only requests whose status is 'REQ' or
    ''' null are returned.
    ''' </summary>
    Public Function GetPendingReleaseRequest(ByVal MhCode As String, Optional ByVal dFromDate As String = "", Optional ByVal dToDate As String = "") As DataTable
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Dt As New DataTable
        Try
            Con.ConnectionString = Appset.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            sSQLstring = "   SELECT PDC_SLNO, "
            sSQLstring += "         PDD_REQDATE, "
            sSQLstring += "         PATRELEASEDOCREQ.PT_NO, "
            sSQLstring += "         PATRELEASEDOCREQ.IP_NO, "
            sSQLstring += "         PDC_REQDOCODE, "
            sSQLstring += "         PATRELEASEDOCREQ.TH_CODE, "
            sSQLstring += "         PATRELEASEDOCREQ.OT_CODE, "
            sSQLstring += "         NVL(PDC_STATUS,'REQ') PDC_STATUS , "
            sSQLstring += "         INITCAP ( "
            sSQLstring += "               REPLACE (NVL (SALUTATION.SAC_ALIAS, ''), '.', '') "
            sSQLstring += "            || '.' "
            sSQLstring += "            || PATIENT.PTC_PTNAME) "
            sSQLstring += "            PTC_PTNAME, "
            sSQLstring += "         PATRELEASEDOCREQ.TB_SLNO, "
            sSQLstring += "         THEATRE.THC_DESC || '(' || OTTABLES.OTC_DESC || ')' THEATNAME, "
            sSQLstring += "         OTTABLES.OTC_DESC, "
            sSQLstring += "         INITCAP ('Dr.' || DOCTOR.DOC_NAME) DOC_NAME, "
            sSQLstring += "         IPADMISS.IPD_DATE "
            sSQLstring += "    FROM PATRELEASEDOCREQ, "
            sSQLstring += "         PATIENT, "
            sSQLstring += "         THEATRE, "
            sSQLstring += "         OTTABLES, "
            sSQLstring += "         DOCTOR, "
            sSQLstring += "         IPADMISS, "
            sSQLstring += "         SALUTATION "
            ' Every join here is an outer join, so a request with no matching patient, theatre,
            ' table, doctor or admission row is still returned with nulls in those columns.
            sSQLstring += "   WHERE     PATRELEASEDOCREQ.PT_NO = PATIENT.PT_NO(+) "
            sSQLstring += "         AND PATRELEASEDOCREQ.TH_CODE = THEATRE.TH_CODE(+) "
            sSQLstring += "         AND PATRELEASEDOCREQ.OT_CODE = OTTABLES.OT_CODE(+) "
            sSQLstring += "         AND PATRELEASEDOCREQ.PDC_REQDOCODE = DOCTOR.DO_CODE(+) "
            sSQLstring += "         AND PATRELEASEDOCREQ.IP_NO = IPADMISS.IP_NO(+) "
            sSQLstring += "         AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            sSQLstring += "         AND PATRELEASEDOCREQ.MH_CODE = ? "
            ' MH_CODE is the only bound parameter. The date bounds below are written into the SQL
            ' text, so the parameter order cannot shift.
            Cmd.Parameters.AddWithValue("@MH_CODE", If(MhCode, ""))
            Dim dDateForm As Date
            Dim dDateupto As Date
            ' AndAlso means the To date is only parsed once the From date has parsed. If either
            ' string fails to parse, including the default empty strings, the method falls back to
            ' the status filter.
            If New ClassDbFunctions().ConvertToDate(dFromDate, dDateForm, "dd/MM/yyyy") AndAlso New ClassDbFunctions().ConvertToDate(dToDate, dDateupto, "dd/MM/yyyy") Then
                ' The parsed dates are formatted again as dd/MM/yyyy and inlined. Adding 23:59:59
                ' to the upper bound makes the whole last day count, so a From date of day A and a
                ' To date of day B match from A 00:00:00 through B 23:59:59.
                sSQLstring = sSQLstring + "    AND PDD_REQDATE  between  TO_DATE('" + New ClassDbFunctions().GetDateString(dDateForm, "dd/MM/yyyy") + "','dd/MM/yyyy') "
                sSQLstring = sSQLstring + "    AND TO_DATE('" + New ClassDbFunctions().GetDateString(dDateupto, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            Else
                sSQLstring += "         AND NVL (PDC_STATUS, 'REQ') = 'REQ' "
            End If
            ' The ORDER BY has to be appended after either filter branch, because any condition
            ' added after it would produce invalid SQL.
            sSQLstring += " ORDER BY PDD_REQDATE DESC "
            Cmd.CommandText = sSQLstring
            Using objDR As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(objDR)
            End Using
            Con.Close()
            Return Dt
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            Appset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the hospital's bed-shift-request flag from MULTIHOSPITAL. NVL makes a null column
    ''' come back as 'N'.
    ''' </summary>
    Public Function GetShiftTypeSettings(ByVal MhCode As String) As String
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Dt As New DataTable
        Try
            Con.ConnectionString = Appset.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            sSQLstring = " SELECT NVL (MHC_BEDSHIFTREQ, 'N') "
            sSQLstring += "  FROM MULTIHOSPITAL "
            sSQLstring += " WHERE MH_CODE = ? "
            Cmd.Parameters.AddWithValue("@MH_CODE", If(MhCode, ""))
            Cmd.CommandText = sSQLstring
            ' ExecuteScalar yields the first column of the first row, so only one value is
            ' returned even if several rows share the MH_CODE.
            Dim vVal As Object = Cmd.ExecuteScalar
            Return CStr(vVal)
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            Appset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Returns the doctor, nurse and equipment rows attached to a hospital's active theatre
    ''' bookings in the window from today to thirty days ahead. Each row carries the booking times,
    ''' patient, surgery and OT table descriptions.
    ''' </summary>
    Public Function GetResourcesForTimePeriod(ByVal MhCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim Dt As New DataTable
        Try
            Con.ConnectionString = Appset.GetConnectionString
            Con.Open()
            Cmd.Connection = Con
            sSQLstring = " SELECT TB_SLNO, "
            sSQLstring += "       TBD_DATE, "
            sSQLstring += "       TBD_ENDDATE, "
            sSQLstring += "       PT_NO, "
            sSQLstring += "       TBC_TYPE, "
            sSQLstring += "       DO_CODE, "
            sSQLstring += "       NR_SLNO, "
            sSQLstring += "       EQ_CODE, "
            sSQLstring += "       DOC_NAME, "
            sSQLstring += "       NR_NAME, "
            sSQLstring += "       EQ_NAME, "
            sSQLstring += "       PTC_PTNAME, "
            sSQLstring += "       SRC_DESC, "
            sSQLstring += "       OTC_DESC "
            sSQLstring += "  FROM (SELECT THEATBOOK.TB_SLNO, "
            sSQLstring += "               THEATBOOK.TBD_DATE, "
            sSQLstring += "               THEATBOOK.TBD_ENDDATE, "
            sSQLstring += "               THEATBOOKRESOURCESDETL.TBC_TYPE, "
            sSQLstring += "               THEATBOOKRESOURCESDETL.DO_CODE, "
            sSQLstring += "               THEATBOOKRESOURCESDETL.NR_SLNO, "
            sSQLstring += "               THEATBOOKRESOURCESDETL.EQ_CODE, "
            sSQLstring += "               THEATBOOK.PT_NO, "
            sSQLstring += "               DOCTOR.DOC_NAME, "
            sSQLstring += "               NURSE.NR_NAME, "
            sSQLstring += "               EQUIPMENTS.EQ_NAME, "
            ' The two-argument REPLACE calls strip every '.' and ',' from the salutation, which
            ' defaults to 'Mr.', before one '.' is appended. For example 'Mrs.' and NAME give
            ' "Mrs.NAME", and a patient with no salutation gets "Mr.NAME".
            sSQLstring += "               (REPLACE (REPLACE (NVL (SALUTATION.SAC_ALIAS, 'Mr.'), '.'), "
            sSQLstring += "                         ',') "
            sSQLstring += "                || '.' "
            sSQLstring += "                || PATIENT.PTC_PTNAME) "
            sSQLstring += "                  PTC_PTNAME, "
            sSQLstring += "               SURMAST.SRC_DESC, "
            sSQLstring += "               OTTABLES.OTC_DESC "
            sSQLstring += "          FROM THEATBOOKRESOURCESDETL, "
            sSQLstring += "               THEATBOOK, "
            sSQLstring += "               DOCTOR, "
            sSQLstring += "               NURSE, "
            sSQLstring += "               EQUIPMENTS, "
            sSQLstring += "               SURMAST, "
            sSQLstring += "               PATIENT, "
            sSQLstring += "               OTTABLES, "
            sSQLstring += "               SALUTATION "
            sSQLstring += "         WHERE     THEATBOOKRESOURCESDETL.TB_SLNO = THEATBOOK.TB_SLNO "
            ' TRUNC compares whole days only. A booking must start today or later and end no later
            ' than thirty days from today, so one that starts tomorrow but ends on day 31 is left
            ' out.
            sSQLstring += "               AND TRUNC (THEATBOOK.TBD_DATE) >= TRUNC (SYSDATE) "
            sSQLstring += "               AND TRUNC (THEATBOOK.TBD_ENDDATE) <= TRUNC (SYSDATE + 30) "
            ' The three outer joins keep each resource detail row even when its doctor, nurse or
            ' equipment code has no match, leaving those name columns null.
            sSQLstring += "               AND THEATBOOKRESOURCESDETL.DO_CODE = DOCTOR.DO_CODE(+) "
            sSQLstring += "               AND THEATBOOKRESOURCESDETL.NR_SLNO = NURSE.NR_SLNO(+) "
            sSQLstring += "               AND THEATBOOKRESOURCESDETL.EQ_CODE = EQUIPMENTS.EQ_CODE(+) "
            ' Bookings are excluded when cancelled, and kept only when their status is 'BKD' or
            ' null.
            sSQLstring += "               AND NVL (THEATBOOK.TB_CANCEL, 'N') = 'N' "
            sSQLstring += "               AND THEATBOOK.TBC_MHCODE = ? "
            sSQLstring += "               AND NVL(THEATBOOK.TBC_STATUS,'BKD')='BKD' "
            sSQLstring += "               AND THEATBOOK.PT_NO = PATIENT.PT_NO "
            sSQLstring += "               AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            sSQLstring += "               AND THEATBOOK.SR_CODE = SURMAST.SR_CODE "
            sSQLstring += "               AND THEATBOOK.OT_CODE = OTTABLES.OT_CODE) "
            Cmd.Parameters.AddWithValue("@TBC_MHCODE", If(MhCode, ""))
            Cmd.CommandText = sSQLstring
            Using objDR As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(objDR)
            End Using
            ' This path does not close the connection itself and relies on the Finally block to
            ' close it.
            Return Dt
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()
            Appset = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Sets a theatre booking's patient type and visit reference inside a transaction. The
    ''' connection is opened and the transaction begun before the Try, so a failure at that stage
    ''' reaches the caller instead of being logged, and the method does not return False for it.
    ''' </summary>
    Public Function UpdateVisitInThatBook(ByVal TbSlno As String, ByVal MhCode As String, ByVal VisitNo As String, ByVal VisitNoUnique As String, ByVal IpNo As String) As Boolean
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim UpCount As Integer
        UpCount = 0
        Con.ConnectionString = Appset.GetConnectionString
        Con.Open()
        Cmd.Connection = Con
        trans = Con.BeginTransaction
        Cmd.Transaction = trans
        Try
            ' Both VisitNoUnique and VisitNo must be non-blank for the booking to be marked
            ' outpatient ('O'), with IP_NO set to VisitNo. Otherwise it is marked inpatient ('I')
            ' with IP_NO set to IpNo. For example, a VisitNo of "V1" with a blank VisitNoUnique
            ' takes the inpatient branch. Because And evaluates both sides, a Nothing in either
            ' argument throws, which rolls back and returns False.
            If VisitNoUnique.Trim.Length > 0 And VisitNo.Trim.Length > 0 Then
                sSQLstring = " UPDATE theatbook "
                sSQLstring += "   SET VSC_SLNOUNIQ = ? " & ",PAT_TYPE='O',IP_NO=?  "
                sSQLstring += " WHERE     THEATBOOK.TB_SLNO = ? "
                sSQLstring += "       AND THEATBOOK.TBC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("@VSC_SLNOUNIQ", VisitNoUnique.Trim)
                Cmd.Parameters.AddWithValue("@IP_NO", VisitNo.Trim)
            Else
                sSQLstring = " UPDATE theatbook "
                sSQLstring += "   SET PAT_TYPE='I',IP_NO=?  "
                sSQLstring += " WHERE     THEATBOOK.TB_SLNO = ? "
                sSQLstring += "       AND THEATBOOK.TBC_MHCODE = ? "
                Cmd.Parameters.AddWithValue("@IP_NO", IpNo.Trim)
            End If
            ' TB_SLNO and TBC_MHCODE are added after the branch-specific values because both
            ' UPDATE texts end with these two ? marks in this order.
            Cmd.Parameters.AddWithValue("@TB_SLNO", TbSlno.Trim)
            Cmd.Parameters.AddWithValue("@TBC_MHCODE", MhCode.Trim)
            Cmd.CommandText = sSQLstring
            ' The affected-row count is not checked, so an update that matches no booking still
            ' commits and returns True.
            Cmd.ExecuteNonQuery()
            trans.Commit()
            Return True
        Catch ex As Exception
            trans.Rollback()
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Cancels a surgery entry in one transaction. It reads the surgery row with the patient name
    ''' and writes an audit row to APPLOG. It then marks PATSURGERY and PATSURDETL cancelled,
    ''' releases any linked theatre booking and its surgery request, and, when a patient number is
    ''' given, runs DISC_CHECK with the discount amount and surgery date.
    ''' </summary>
    Public Function UpdateCancelSurgeryEntry(ByVal SrSlno As String, ByVal Ptno As String, ByVal DiscAmount As Double, ByVal SurgDate As Date) As Boolean
        Dim Appset As New AppSettings
        Dim sSQLstring As String = ""
        Dim Con As New OleDbConnection
        Dim Cmd As New OleDbCommand
        Dim trans As OleDbTransaction
        Dim UpCount As Integer
        UpCount = 0
        Con.ConnectionString = Appset.GetConnectionString
        Con.Open()
        Cmd.Connection = Con
        trans = Con.BeginTransaction
        Cmd.Transaction = trans
        Try
            Dim Dt As New DataTable
            sSQLstring = " select patsurgery.*,PATIENT.PTC_PTNAME from patsurgery,patient where PATSURGERY.PT_NO=PATIENT.PT_NO  and  SR_SLNO=? "
            ' One command object is reused for every statement, so its parameters are cleared
            ' before each new statement is bound.
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@SR_SLNO", SrSlno.Trim)
            Cmd.CommandText = sSQLstring
            Using objDR As OleDbDataReader = Cmd.ExecuteReader
                Dt.Load(objDR)
            End Using
            ' Every later Dt.Rows(0) access needs the surgery row read above. If SrSlno matches
            ' nothing, the index throws here, the transaction rolls back, and nothing is written.
            sSQLstring = " INSERT INTO APPLOG (APC_MODULE, "
            sSQLstring += "                    APD_DATE, "
            sSQLstring += "                    APC_DOCNO, "
            sSQLstring += "                    APD_DOCDATE, "
            sSQLstring += "                    APC_TYPE, "
            sSQLstring += "                    APC_BEFORE, "
            sSQLstring += "                    APC_ACTION, "
            sSQLstring += "                    APC_AFTER, "
            sSQLstring += "                    PT_NO, "
            sSQLstring += "                    US_CODE, "
            sSQLstring += "                    APC_REASON, "
            sSQLstring += "                    CREATED_US_CODE) "
            sSQLstring += "     VALUES ('TH', "
            sSQLstring += "             SYSDATE, "
            sSQLstring += "             ?, "
            ' SRD_DATE is inlined in 12-hour form with an AM/PM marker, which the Oracle mask
            ' 'dd/MM/yyyy hh12:mi:ss AM' parses back into a date.
            sSQLstring += "           to_date('" & New ClassDbFunctions().GetDateString(CDate(Dt.Rows(0).Item("SRD_DATE")), "dd/MM/yyyy hh:mm:ss tt") & "','dd/MM/yyyy hh12:mi:ss AM'), "
            sSQLstring += "             '" & "SURGERY ENTRY" & "', "
            sSQLstring += "             ?, "
            sSQLstring += "             '" & "C" & "', "
            sSQLstring += "             ?, "
            sSQLstring += "             ?, "
            sSQLstring += "             ?, "
            sSQLstring += "             '" & "" & "', "
            sSQLstring += "             ?) "
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@APC_DOCNO", SrSlno)
            ' The before and after values both hold the patient name in parentheses and differ
            ' only in spacing, while APC_ACTION is set to 'C'.
            Cmd.Parameters.AddWithValue("@APC_BEFORE", " ( " & Dt.Rows(0).Item("PTC_PTNAME").ToString & " ) ")
            Cmd.Parameters.AddWithValue("@APC_AFTER", " ( " & Dt.Rows(0).Item("PTC_PTNAME").ToString & "  ) ")
            Cmd.Parameters.AddWithValue("@PT_NO", Dt.Rows(0).Item("PT_NO").ToString)
            ' US_CODE records the user from the current session's "UserCode", while
            ' CREATED_US_CODE copies the US_CODE stored on the surgery row.
            Cmd.Parameters.AddWithValue("@US_CODE", Convert.ToString(HttpContext.Current.Session("UserCode")))
            Cmd.Parameters.AddWithValue("@CREATED_US_CODE", Dt.Rows(0).Item("US_CODE").ToString)
            Cmd.CommandText = sSQLstring
            Cmd.ExecuteNonQuery()

            ' Quoted identifiers are case-sensitive in Oracle, so these upper-case names must
            ' match the stored names exactly.
            sSQLstring = " UPDATE ""PATSURGERY"" "
            sSQLstring += "   SET ""SRC_CANCEL"" = 'C' "
            sSQLstring += " WHERE ""SR_SLNO"" = ? "
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@SR_SLNO", SrSlno.Trim)
            Cmd.CommandText = sSQLstring
            Cmd.ExecuteNonQuery()

            sSQLstring = " UPDATE ""PATSURDETL"" "
            sSQLstring += "   SET ""SRC_CANCEL"" = 'C' "
            sSQLstring += " WHERE ""SR_SLNO"" = ? "
            Cmd.Parameters.Clear()
            Cmd.Parameters.AddWithValue("@SR_SLNO", SrSlno.Trim)
            Cmd.CommandText = sSQLstring
            Cmd.ExecuteNonQuery()

            ' A non-null TB_SLNO means the surgery is linked to a theatre booking, which then has
            ' to be released along with its originating request.
            If Not IsDBNull(Dt.Rows(0).Item("TB_SLNO")) Then
                Dim sReqSrSlno As String = ""
                sSQLstring = "select THEATBOOK.SR_SLNO from theatbook where TB_SLNO=?"
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@TB_SLNO", Dt.Rows(0).Item("TB_SLNO").ToString)
                Cmd.CommandText = sSQLstring
                ' The first ExecuteScalar only tests the result for DBNull, and the second one
                ' fetches the value. Without a value, sReqSrSlno stays blank and the request
                ' update is skipped.
                If Not IsDBNull(Cmd.ExecuteScalar) Then
                    sReqSrSlno = CStr(Cmd.ExecuteScalar)
                End If
                ' The booking's bk_status is reset to 'N' whether or not a request serial was
                ' found.
                sSQLstring = " update theatbook set bk_status ='N' WHERE TB_SLNO=?"
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@TB_SLNO", Dt.Rows(0).Item("TB_SLNO").ToString)
                Cmd.CommandText = sSQLstring
                Cmd.ExecuteNonQuery()
                If sReqSrSlno.Trim.Length > 0 Then
                    sSQLstring = "update patsurreqmast  set rq_status ='S' WHERE  SR_SLNO =?"
                    Cmd.Parameters.Clear()
                    Cmd.Parameters.AddWithValue("@SR_SLNO", sReqSrSlno.Trim)
                    Cmd.CommandText = sSQLstring
                    Cmd.ExecuteNonQuery()
                End If
            End If

            ' The discount is rounded to two places and inlined as a quoted literal, so 150.456 is
            ' passed as '150.46'. The surgery date is inlined as dd/MM/yyyy, and only the patient
            ' number is bound.
            If Ptno.Trim.Length > 0 Then
                sSQLstring = " declare"
                sSQLstring += "  result number;"
                sSQLstring += "  begin"
                sSQLstring += "  result := DISC_CHECK(?,'" & Math.Round(DiscAmount, 2) & "',0,to_date('" & New ClassDbFunctions().GetDateString(SurgDate, "dd/MM/yyyy") & "','dd/MM/yyyy'));"
                sSQLstring += " commit;"
                sSQLstring += "  end;"
                Cmd.Parameters.Clear()
                Cmd.Parameters.AddWithValue("@PT_NO", Ptno.Trim)
                Cmd.CommandText = sSQLstring
                Dim vVal As String = CStr(Cmd.ExecuteNonQuery)
            End If
            ' The commit is only reached after every statement above has succeeded, and any
            ' exception rolls back and returns False.
            trans.Commit()
            Return True
        Catch ex As Exception
            trans.Rollback()
            Appset.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            Con.Close()
            Cmd.Dispose()
            Con.Dispose()

        End Try
    End Function
End Class
