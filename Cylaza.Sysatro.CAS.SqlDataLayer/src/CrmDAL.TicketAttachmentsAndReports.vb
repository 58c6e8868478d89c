' Saves ticket attachment rows and reads ticket, visit and task figures from the database through
' OLE DB, using Oracle SQL, for the partial CrmDAL class. saveTicketsAttachments creates its own
' connection, command and transaction. Every other method here reuses the class's shared _sqlCon,
' _OleDbCommand and _appSetting: each sets the connection string, opens, runs one statement and
' disposes both in Finally, so calls on one instance must not overlap. On failure the read methods
' log through SaveTextToFile and throw a new exception holding only the message, while the save
' rolls back and returns False. Each error log reads HttpContext.Current.Request, so these methods
' expect a live web request.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class CrmDAL
    ''' <summary>
    ''' Inserts one attachment row only when CA_SLNO is 0. Any other CA_SLNO commits an empty
    ''' transaction and returns True without writing anything. The connection and transaction are
    ''' opened before the Try, so a failure there reaches the caller as an exception rather than as
    ''' False.
    ''' </summary>
    Public Function saveTicketsAttachments(ByVal _ticketattachments As crmTicketAttachments) As Boolean
        Dim objConnection As New AppSettings
        Dim objSqlConnection As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strActivity As String = ""
        objSqlConnection.ConnectionString = objConnection.GetConnectionString
        objSqlConnection.Open()
        cmd.Connection = objSqlConnection
        Dim tran As OleDbTransaction
        tran = objSqlConnection.BeginTransaction()
        cmd.Transaction = tran
        Dim _CN_SLNO As Integer
        Dim _Expected As Integer
        _Expected = 0
        Try
            If _ticketattachments.CA_SLNO = 0 Then
                ' The exclusive lock lasts until commit or rollback. A concurrent save therefore
                ' waits here and cannot read the same maximum, which would give a duplicate
                ' CA_SLNO.
                cmd.CommandText = "LOCK TABLE CRMTICKETATTACHMENTS IN EXCLUSIVE MODE"
                cmd.ExecuteNonQuery()
                strActivity = "select NVL(MAX(CA_SLNO),0) from CRMTICKETATTACHMENTS"
                cmd.CommandText = strActivity
                ' The new id is the highest CA_SLNO plus one, with NVL giving 0 for an empty
                ' table. For example, a highest id of 17 yields 18, and an empty table yields 1.
                ' The scalar query runs twice, and both runs see the same value because the table
                ' is locked.
                _Expected = cmd.ExecuteScalar
                _CN_SLNO = cmd.ExecuteScalar + 1
                ' The caller's object receives the new id before the insert runs, and it keeps
                ' that id even if the insert fails and is rolled back.
                _ticketattachments.CA_SLNO = _CN_SLNO
                strActivity = "INSERT "
                strActivity += "INTO CRMTICKETATTACHMENTS ( "
                strActivity += "    CA_SLNO, "
                strActivity += "    CT_SLNO, "
                strActivity += "    CAC_FILENAME, "
                strActivity += "    CAC_FILETYPE, "
                strActivity += "    US_CODE, "
                strActivity += "    CAD_EDDATE, "
                strActivity += "    CAC_CANCELED, "
                strActivity += "    CAD_CANCELDATE, "
                strActivity += "    CAC_CANCELUSCODE "
                strActivity += "  ) "
                strActivity += "  VALUES ( "
                strActivity += " ?,  "
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?,"
                strActivity += " ?)"
                cmd.CommandText = strActivity
                cmd.Parameters.Clear()
                ' OLE DB binds each ? by position, so these parameters must stay in the column
                ' order of the INSERT. CA_SLNO and CAD_EDDATE are sent as text from CStr, and
                ' every other property that is Nothing is sent as an empty string.
                cmd.Parameters.AddWithValue("@CA_SLNO", CStr(_ticketattachments.CA_SLNO))
                cmd.Parameters.AddWithValue("@CT_SLNO", If(_ticketattachments.CT_SLNO, ""))
                cmd.Parameters.AddWithValue("@CAC_FILENAME", If(_ticketattachments.CAC_FILENAME, ""))
                cmd.Parameters.AddWithValue("@CAC_FILETYPE", If(_ticketattachments.CAC_FILETYPE, ""))
                cmd.Parameters.AddWithValue("@US_CODE", If(_ticketattachments.US_CODE, ""))
                cmd.Parameters.AddWithValue("@CAD_EDDATE", CStr(_ticketattachments.CAD_EDDATE))
                cmd.Parameters.AddWithValue("@CAC_CANCELED", If(_ticketattachments.CAC_CANCELED, ""))
                cmd.Parameters.AddWithValue("@CAD_CANCELDATE", If(_ticketattachments.CAD_CANCELDATE, ""))
                cmd.Parameters.AddWithValue("@CAC_CANCELUSCODE", If(_ticketattachments.CAC_CANCELUSCODE, ""))
                cmd.ExecuteNonQuery()
                strActivity = ""
            End If

            ' Committing releases the table lock taken before the id lookup.
            tran.Commit()
            objSqlConnection.Close()
            Return True
        Catch ex As Exception
            ' Rolls back the insert and releases the lock; the error is logged and the caller sees
            ' only False.
            tran.Rollback()
            objConnection.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            objSqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts every CRMTICKETS row, with no filter, and returns the number as a string through
    ''' implicit conversion of the scalar.
    ''' </summary>
    Public Function GetTotalCount() As String
        Dim strSql As String = ""
        Dim _IsSave As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql += "select Count(*) from CRMTICKETS"


            _OleDbCommand.CommandText = strSql
            _IsSave = _OleDbCommand.ExecuteScalar
            Return _IsSave

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns one row whose four columns count today's tickets: all of them, then those with
    ''' status OPN, PDG and CLD. Total counts every status, so it can exceed the sum of the other
    ''' three. For example, 10 tickets with 4 open, 3 pending and 2 closed leave one ticket of
    ''' another status that is counted only in Total.
    ''' </summary>
    Public Function getTicketCountToday() As DataTable
        Dim dtTickets As New DataTable
        Dim strSql As String
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql += "SELECT Total, "
            strSql += "  Opened, "
            strSql += "  Pending, "
            strSql += "  closed "
            strSql += "FROM "
            ' The single-row subqueries are cross-joined, which yields exactly one row even when
            ' there are no tickets, with every count 0.
            strSql += "  (SELECT COUNT(*) Total "
            strSql += "  FROM CRMTICKETS "
            ' trunc on both sides compares calendar days by the database clock, so the time of day
            ' stored in TSD_DATE does not matter.
            strSql += "  WHERE trunc(TSD_DATE)=trunc(SYSDATE) "
            strSql += "  ) , "
            strSql += "  (SELECT COUNT(*) Opened "
            strSql += "  FROM CRMTICKETS "
            strSql += "  WHERE trunc(TSD_DATE)=trunc(SYSDATE) "
            strSql += "  AND TSC_ID                          ='OPN' "
            strSql += "  ), "
            strSql += "  (SELECT COUNT(*) Pending "
            strSql += "  FROM CRMTICKETS "
            strSql += "  WHERE trunc(TSD_DATE)=trunc(SYSDATE) "
            strSql += "  AND TSC_ID                          ='PDG' "
            strSql += "  ), "
            strSql += "  (SELECT COUNT(*) closed "
            strSql += "  FROM CRMTICKETS "
            strSql += "  WHERE trunc(TSD_DATE)=trunc(SYSDATE) "
            strSql += "  AND TSC_ID                          ='CLD' "
            strSql += "  )"

            _OleDbCommand.CommandText = strSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTickets.Load(dr)
            End Using
            Return dtTickets

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Returns today's visit figures from visitdetl, by the database clock, as at most one row, or
    ''' no row when there are no visits today.
    ''' </summary>
    Public Function GetOPVisitDetails() As DataTable
        Dim strSql As String = ""
        Dim dtVisit As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql += "SELECT DISTINCT Vsd_Date, "
            strSql += "  SUM(FreeVisit) FreeVisit, "
            strSql += "  SUM(NewVisit) NewVisit, "
            ' Free visits are added into Revisit and are also reported on their own, while Total
            ' adds each kind once. With 3 free, 5 new and 2 paid revisits, the row reads FreeVisit
            ' 3, NewVisit 5, Revisit 5 and Total 10, so Total is not the sum of the three columns.
            strSql += "  SUM(Revisit)+SUM(FreeVisit)  Revisit , "
            strSql += "  SUM(FreeVisit)+SUM(NewVisit)+SUM(Revisit) Total "
            strSql += "FROM "
            strSql += "  (SELECT Vsd_Date, "
            strSql += "    FreeVisit, "
            strSql += "    NewVisit, "
            strSql += "    Revisit "
            strSql += "  FROM "
            strSql += "    (SELECT Vsd_Date, "
            strSql += "      0 FreeVisit, "
            ' Paid visits (Vsc_Fees 'Y') are counted by Vsc_Ent: 'N' counts as new, 'V' and 'A'
            ' count as revisits, and any other value is counted in neither column.
            strSql += "      SUM(DECODE(Vsc_Ent,'N',1,0)) NewVisit, "
            strSql += "      SUM(DECODE(Vsc_Ent,'V',1,0)+DECODE(Vsc_Ent,'A',1,0)) Revisit "
            strSql += "    FROM visitdetl "
            strSql += "    WHERE Visitdetl.Vsc_Fees = 'Y' "
            ' This is an exact match on trunc(SYSDATE), so only rows whose Vsd_Date carries no
            ' time of day are counted.
            strSql += "    AND  vsd_date         =trunc(SYSDATE)  "
            strSql += "    GROUP BY Vsd_date "
            strSql += "    UNION ALL "
            strSql += "    SELECT Vsd_Date, "
            strSql += "      COUNT(*) FreeVisit, "
            strSql += "      0 NewVisit, "
            strSql += "      0 Revisit "
            strSql += "    FROM visitdetl "
            ' Unpaid visits (Vsc_Fees 'N') are all counted as free, whatever their Vsc_Ent. Rows
            ' with any other fee flag fall into neither branch.
            strSql += "    WHERE Visitdetl.Vsc_Fees = 'N'  "
            strSql += "    AND  vsd_date         =trunc(SYSDATE)"
            strSql += "    GROUP BY Vsd_date "
            strSql += "    ) "
            strSql += "  GROUP BY Vsd_Date, "
            strSql += "    FreeVisit, "
            strSql += "    NewVisit, "
            strSql += "    Revisit "
            strSql += "  ) "
            strSql += "GROUP BY Vsd_Date"

            _OleDbCommand.CommandText = strSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtVisit.Load(dr)
            End Using
            Return dtVisit

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Counts today's Patvisit rows that are not cancelled and returns the number as a string. A
    ''' null Vsc_Cancel counts as not cancelled.
    ''' </summary>
    Public Function GetIPVisitDetails() As String
        Dim strSql As String = ""
        Dim _IsSave As String = ""
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql += "SELECT COUNT(*) IPCount "
            strSql += "FROM Patvisit "
            strSql += "WHERE NVL(Patvisit.Vsc_Cancel,'N') = 'N' "
            strSql += "AND Patvisit.Vsd_Date              = trunc(SYSDATE)"

            _OleDbCommand.CommandText = strSql
            _IsSave = _OleDbCommand.ExecuteScalar
            Return _IsSave

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Lists the user's tasks posted from FromDt through ToDt, both days inclusive, ordered by
    ''' CTN_SLNO. The time parts of the two Date arguments are dropped, because only their
    ''' dd/MM/yyyy text is sent.
    ''' </summary>
    Public Function GetCRMTasks(ByVal FromDt As Date, ByVal ToDt As Date, ByVal UserCode As String) As DataTable
        Dim strSql As String = ""
        Dim dt As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            strSql += "SELECT CTN_SLNO,CTC_TASKNAME, "
            strSql += "  CTD_POSTDATE, "
            strSql += "  CTC_COMPLETED, "
            strSql += "  CTD_COMPLETEDON, "
            strSql += "  US_CODE, "
            ' Maps N to Pending and Y to Completed. Any other CTC_COMPLETED value, including null,
            ' gives a null status.
            strSql += "  DECODE(CTC_COMPLETED,'N','Pending','Y','Completed') status "
            strSql += "FROM CRMTASKLIST "
            strSql += " WHERE "
            ' The date text is produced in dd/MM/yyyy with the invariant culture and parsed here
            ' with the same mask, so the two formats must change together.
            strSql += " trunc(CTD_POSTDATE)>= TO_DATE(?,'dd/MM/yyyy') "
            strSql += "AND trunc(CTD_POSTDATE)<= TO_DATE(?,'dd/MM/yyyy') "
            strSql += " AND US_CODE=? "
            strSql += "ORDER BY CTN_SLNO ASC"

            _OleDbCommand.CommandText = strSql
            ' The shared command may still hold parameters from an earlier call, so they are
            ' cleared first. The three values are then added in the order of the ? marks: from
            ' date, to date, then user code. A Nothing user code becomes an empty string.
            _OleDbCommand.Parameters.Clear()
            _OleDbCommand.Parameters.AddWithValue("@FromDt", FromDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            _OleDbCommand.Parameters.AddWithValue("@ToDt", ToDt.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            _OleDbCommand.Parameters.AddWithValue("@UserCode", If(UserCode, ""))
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using
            Return dt

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
    ''' <summary>
    ''' Builds a ticket report query from optional filters: an agent user code, a date range and a
    ''' raw SQL fragment. _type both chooses the leading sort key and, for "Agent", narrows the
    ''' agent join. Omitted dates are Date.MinValue and add no bound.
    ''' </summary>
    Public Function GetTicketDetailsReports(Optional ByVal FromDate As Date = Nothing, Optional ByVal ToDate As Date = Nothing, Optional ByVal UserCode As String = "", Optional ByVal _filter As String = "", Optional ByVal _type As String = "") As DataTable
        Dim strSql As String = ""
        Dim dtTicket As New DataTable
        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' Parameters are cleared before the text is built because the user code parameter is
            ' added while the WHERE clause grows; it is the only ? the method itself adds.
            _OleDbCommand.Parameters.Clear()
            strSql = "SELECT CRMTICKETS.CT_SLNO, MULTIHOSPITAL.MHC_DESC, "
            strSql += "  INITCAP( CRMTICKETS.CTC_NAME) as CTC_NAME, "
            strSql += "  CRMTICKETS.CTC_GENDER, "
            strSql += "  CRMTICKETS.CTC_MOBILE, "
            strSql += "  INTRODUCTIONSOURCE.IS_DESC, "
            strSql += "  INTRODUCTIONSOURCE.IS_CODE , "
            strSql += "  CRMTICKETS.MH_CODE, "
            strSql += "  CRMTICKETS.SA_CODE, "
            strSql += "  CRMTICKETS.PT_NO, "
            strSql += "  CRMTICKETS.DO_CODE, "
            strSql += "  CRMTICKETS.CR_CODE, "
            strSql += "  CRMTICKETS.SG_CODE, "
            strSql += "  CRMTICKETS.GR_CODE, "
            strSql += "  CRMTICKETS.PFOP_SLNO, "
            strSql += "  CRMTICKETS.CP_CODE, "
            strSql += "  CRMTICKETS.TSC_ID, "
            strSql += "  DOCTOR.DOC_NAME, "
            strSql += "  SALUTATION.SAC_DESC , "
            strSql += "  PATIENT.PTC_PTNAME, "
            strSql += "  CTD_LASTVISITDATE, "
            strSql += "  INITCAP( CRMREQUESTTYPES.CRC_DESC ) AS CRC_DESC, "
            strSql += "  INITCAP(  FBSUBGROUP.SGC_DESC) AS SGC_DESC, "
            strSql += "  INITCAP(   FBGROUP.GRC_DESC) AS GRC_DESC,"
            strSql += "  INITCAP(  PFOPTIONS.PFC_OPTION) AS PFC_OPTION, "
            strSql += "  INITCAP( CRMPRIORITY.CPC_PRIORITY) AS CPC_PRIORITY , "
            strSql += "  CRMTICKETS.US_CODE, "
            strSql += "   INITCAP(  CRMTICKETSTATUS.TSC_STATUS) AS TSC_STATUS, "
            strSql += "   INITCAP(CRMTICKETS.TSC_SUBJECT) AS TSC_SUBJECT, "
            strSql += "  CRMTICKETS.TSC_DETAIL, "
            strSql += "  CRMTICKETS.TSC_CANCEL, "
            strSql += "  CRMTICKETS.TSC_CANCELUSCODE, "
            strSql += "  TSD_CANCELDATE, "

            strSql += "  CRMTICKETS.TSD_DATE, "

            strSql += "  CRMTICKETS.CTN_DAYAGE , "
            strSql += "  CRMTICKETS.CTN_MONTHAGE, "
            strSql += "  CRMTICKETS.CTN_YEARAGE, "
            strSql += "  USERS.USC_NAME AGENTNAME,USERS.USC_EMAIL AGENTEMAIL,CRMTICKETS.CTC_AGENTUSCODE ,"

            ' Counts the CRMTICKATTACHMENTS rows for this ticket, giving 0 when it has none.
            strSql += "   (SELECT COUNT(CRMTICKATTACHMENTS.CT_SLNO)AS TICKETCOUNT"
            strSql += "  FROM CRMTICKATTACHMENTS  "
            strSql += " WHERE CRMTICKETS.CT_SLNO=CRMTICKATTACHMENTS.CT_SLNO(+)  "
            strSql += "  ) AS TICKETCOUNT "
            strSql += "FROM MULTIHOSPITAL, "
            strSql += "  CRMTICKETS, "
            strSql += "  INTRODUCTIONSOURCE, "
            strSql += "  DOCTOR, "
            strSql += "  SALUTATION, "
            strSql += "  PATIENT, "
            strSql += "  CRMREQUESTTYPES, "
            strSql += "  FBSUBGROUP, "
            strSql += "  FBGROUP, "
            strSql += "  PFOPTIONS, "
            strSql += "  CRMPRIORITY, "
            strSql += "  CRMTICKETSTATUS, "
            strSql += "  CRMAGENTMAPPING, "
            strSql += "  USERS   "

            strSql += "WHERE CRMTICKETS.MH_CODE      =MULTIHOSPITAL.MH_CODE "
            strSql += "AND CRMTICKETS.IS_CODE        =INTRODUCTIONSOURCE.IS_CODE "
            strSql += "AND CRMTICKETS.DO_CODE        =DOCTOR.DO_CODE(+) "
            strSql += "AND CRMTICKETS.SA_CODE        =SALUTATION.SA_CODE(+) "
            strSql += "AND CRMTICKETS.PT_NO          =PATIENT.PT_NO (+) "
            strSql += "AND CRMTICKETS.CR_CODE        =CRMREQUESTTYPES.CR_CODE(+) "
            strSql += "AND CRMTICKETS.SG_CODE        =FBSUBGROUP.SG_CODE "
            strSql += "AND CRMTICKETS.GR_CODE        =FBGROUP.GR_CODE "
            strSql += "AND CRMTICKETS.PFOP_SLNO      =PFOPTIONS.PFOP_SLNO "
            strSql += "AND CRMTICKETS.CP_CODE        =CRMPRIORITY.CP_CODE(+) "
            strSql += "AND CRMTICKETS.TSC_ID         =CRMTICKETSTATUS.TSC_ID "
            ' For "Agent" the mapping join is inner, so only tickets whose agent is mapped to the
            ' ticket's sub-group are returned. Any other _type uses outer joins, which keep every
            ' ticket and leave the mapping columns null.
            If _type = "Agent" Then
                strSql += " AND CRMTICKETS.SG_CODE =CRMAGENTMAPPING.SG_CODE "
                strSql += "AND CRMTICKETS.CTC_AGENTUSCODE=CRMAGENTMAPPING.US_CODE "
            Else
                strSql += " AND CRMTICKETS.SG_CODE =CRMAGENTMAPPING.SG_CODE(+) "
                strSql += "AND CRMTICKETS.CTC_AGENTUSCODE=CRMAGENTMAPPING.US_CODE(+) "
            End If
            ' The user name and e-mail are reached through the mapping row, so AGENTNAME and
            ' AGENTEMAIL are null whenever no mapping matched.
            strSql += "AND CRMAGENTMAPPING.US_CODE   =USERS.US_CODE(+) "

            ' A blank or whitespace-only code adds no agent filter.
            If UserCode <> "" And UserCode.Trim.Length > 0 Then
                strSql += " AND CRMTICKETS.CTC_AGENTUSCODE=?"
                _OleDbCommand.Parameters.AddWithValue("@UserCode", UserCode)
            End If


            ' The date bounds are written into the SQL text as dd/MM/yyyy literals and compared by
            ' calendar day. Each bound is inclusive, and either may be given alone.
            If ToDate <> Nothing And ToDate.ToString.Length > 0 Then
                strSql += "  AND TRUNC(CRMTICKETS.TSD_DATE)<=TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            End If
            If FromDate <> Nothing And FromDate.ToString.Length > 0 Then
                strSql += "  AND TRUNC(CRMTICKETS.TSD_DATE)>=TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
            End If
            ' The fragment is appended as it stands, directly before ORDER BY, so it must start
            ' with its own AND and end with a space.
            If _filter <> "" And _filter.ToString.Length > 0 Then
                strSql += _filter
            End If
            ' A known _type puts one sort key before TSD_DATE DESC; for example, "Status" gives
            ' ORDER BY TSC_ID, TSD_DATE DESC. An empty or unknown _type sorts by date alone,
            ' newest first.
            strSql += "ORDER BY  "
            If _type <> "" And _type.ToString.Length > 0 Then
                If _type = "Status" Then
                    strSql += " TSC_ID ,  "
                ElseIf _type = "Dept" Then
                    strSql += " GR_CODE ,  "
                ElseIf _type = "Group" Then
                    strSql += "SG_CODE , "
                ElseIf _type = "Type" Then
                    strSql += "PFOP_SLNO , "
                ElseIf _type = "Agent" Then
                    strSql += "CTC_AGENTUSCODE , "
                ElseIf _type = "Request" Then
                    strSql += "  CRC_DESC , "
                ElseIf _type = "Priority" Then
                    strSql += "CPC_PRIORITY, "
                End If
            End If
            strSql += "   TSD_DATE DESC"

            _OleDbCommand.CommandText = strSql
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTicket.Load(dr)
            End Using
            Return dtTicket

        Catch ex As Exception
            ' Rolls back only a shared transaction that belongs to the shared connection this
            ' method opened; the method itself starts no transaction.
            If _oleDbTrans IsNot Nothing AndAlso _oleDbTrans.Connection Is _sqlCon Then
                _oleDbTrans.Rollback()
            End If
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception(ex.Message)

        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()

        End Try
    End Function
End Class
