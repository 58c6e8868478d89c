' Reads a portal patient's visit history, consultation details, prescriptions, notifications,
' unread-notification counts and radiology scan rows, and updates notification flags. Each public
' function opens its own OleDbConnection from AppSettings.GetConnectionString and builds Oracle
' SQL text, inlining most filter values as literals with single quotes doubled. For reads, the
' reader is loaded into a DataTable and the connection is closed again in Finally. No state is
' shared between calls. On any exception the function logs through AppSettings.SaveTextToFile and
' returns Nothing or False, so callers cannot tell failure from some empty results.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.IO


Imports System.Web

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Returns a patient's visits, optionally filtered by doctor, hospital and a start/end date
    ''' range, with optional paging. ListCount and PageNumber both at -1 means no paging. With
    ''' paging, rows rnum ((PageNumber-1)*ListCount)+1 to PageNumber*ListCount are kept, so
    ''' PageNumber 3 with ListCount 10 gives 21 to 30. If only one of them is -1 the range is still
    ''' computed; ListCount 10 with PageNumber -1 gives -19 to -10, which matches no rows.
    ''' </summary>
    Public Function consultationHistory(ByVal PATID As String,
                                         ByVal startDate As String,
                                         ByVal edate As String,
                                         ByVal hospitalCode As String,
                                         ByVal doctorCode As String,
                                         Optional ByVal ListCount As Integer = -1,
                                         Optional ByVal PageNumber As Integer = -1) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dtVisit As New DataTable
        Dim dtSession As New DataTable
        Dim objClsDbFunctions As New ClassDbFunctions
        Dim dtReturn As DataTable
        Dim strSql As String = ""
        Try
            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS

            ' The outer SELECT * wraps the query so the paging or rownum filter appended later can
            ' refer to rnum. rnum numbers rows newest first by visit date, whatever ORDER BY the
            ' inner query ends with.
            strSql &= "SELECT * FROM (SELECT  ROW_NUMBER() OVER (ORDER BY VSD_DATE DESC) AS rnum,"
            strSql &= " v.vsc_slno,"
            strSql &= "  to_char(v.VSD_DATE,'YYYY-mm-dd') VSD_DATE, "
            strSql &= "  D.DO_CODE, "
            strSql &= "  D.DOC_NAME, "
            strSql &= "  D.DOC_ALIAS, "
            strSql &= "  D.DOC_QUAL, "
            strSql &= "  D.DOC_IMAGEPATH, "
            ' '' in Oracle is NULL, so DPURL and ICONURL come back as empty columns that exist
            ' only to give the result those column names.
            strSql &= "  ''DPURL, "
            strSql &= "  D.don_avgreview, "
            strSql &= "  D.don_reviewtotcount, "
            strSql &= "  v.MH_CODE, "
            strSql &= "  M.MHC_DESC, "
            strSql &= "  M.MHC_ADD1, "
            strSql &= "  ''ICONURL, "
            strSql &= "  S.DP_CODE, "
            strSql &= "  S.SPC_DESC,Initcap(SA.SAC_DESC)SAC_DESC  ,D.sa_code "
            ' These comma joins are inner joins, so a visit is dropped if its doctor, speciality,
            ' hospital or salutation row is missing.
            strSql &= "FROM visitdetl v, "
            strSql &= "  DOCTOR D, "
            strSql &= "  SPECIALITY S, "
            strSql &= "  MULTIHOSPITAL M,SALUTATION SA "
            strSql &= "WHERE v.DO_CODE = D.DO_CODE AND D.SA_CODE = SA.SA_CODE  "
            strSql &= "AND v.MH_CODE = M.MH_CODE "
            strSql &= "AND D.SP_CODE = S.SP_CODE"
            ' Single quotes are doubled so the trimmed patient number stays inside one string
            ' literal. The same is done for every inlined filter below.
            strSql &= " AND v.pt_no = '" & PATID.Trim.Replace("'", "''") & "'"

            If doctorCode <> "" Then
                strSql += " AND v.DO_CODE ='" & doctorCode.Trim.Replace("'", "''") & "'"
            End If

            If hospitalCode <> "" Then
                strSql += " AND v.MH_CODE ='" & hospitalCode.Trim.Replace("'", "''") & "'"
            End If


            ' edate is read only when startDate is non-empty. Both strings must match the
            ' 'yyyy/mm/dd hh24:mi:ss' mask, e.g. 2020/01/31 00:00:00, or TO_DATE raises and the
            ' function returns Nothing. This branch also closes the inner subquery.
            If startDate <> "" Then
                strSql += " AND v.vsd_DATE BETWEEN TO_DATE ('" & Replace(startDate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss')  "
                strSql += " AND TO_DATE ('" & Replace(edate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss') ORDER BY v.vsd_DATE ) "

                ' With a date range and no paging, every visit in the range is returned, with no
                ' row cap.
                If ListCount = -1 And PageNumber = -1 Then
                    strSql += " "
                Else

                    ' The page bounds are computed in VB and concatenated as plain integers.
                    strSql = strSql & "  where  " _
                          & "rnum between " & ((PageNumber - 1) * ListCount) + 1 _
                          & "   and " & (PageNumber * ListCount)

                End If
            Else
                ' to_char keeps only the day and TO_DATE rebuilds it at 00:00:00. The cutoff is
                ' therefore the start of today, and a visit stamped later today falls outside it.
                strSql += " AND v.vsd_DATE <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy'),'dd/MM/yyyy hh24:mi:ss') ORDER BY VSD_DATE DESC ) "

                If ListCount = -1 And PageNumber = -1 Then

                    ' rownum is applied to the already ordered subquery, so the default with no
                    ' dates and no paging is the ten most recent visits.
                    strSql += " WHERE  rownum <=  10"

                Else

                    strSql = strSql & "  where  " _
                          & "rnum between " & ((PageNumber - 1) * ListCount) + 1 _
                          & "   and " & (PageNumber * ListCount)

                End If
            End If

            sqlcmdCAS.CommandText = strSql
            ' Load consumes the whole reader inside Using, so the reader is closed before the
            ' connection is.
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader

                dtVisit.Load(sqldrCAS)
            End Using

            sqlconCAS.Close()
            Return dtVisit

        Catch ex As Exception
            ' The log entry includes HttpContext.Current.Request.RawUrl, so it reads the current
            ' web request. The exception object is also passed along.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' This runs on both paths. Closing an OleDbConnection that is already closed does not
            ' throw, so the earlier Close in Try is harmless.
            sqlconCAS.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns up to ten active notifications, newest first by non_slno, for the patients listed in
    ''' PATID who are linked to portal user userid. Returns Nothing when no row matches. sPageId
    ''' works as a cursor: "0" gives the first page, and passing the smallest non_slno of a page
    ''' gives the next, older page.
    ''' </summary>
    Public Function GetNotificationListForAPI(ByVal sPageId As String, ByVal context As String, ByVal PATID As String, ByVal userid As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dServices As New DataTable
        Dim strSql As String = ""
        Try

            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS


            ' The subquery is needed so that rownum limits rows after the ORDER BY non_slno DESC,
            ' not before.
            strSql = " select * FROM (SELECT  n.pt_no, n.non_slno, n.noc_title, n.noc_description, n.noc_eddate, n.noc_important,"
            strSql += " n.noc_entitytype,n.noc_entityid,n.noc_read, PP.PUN_SLNO,PP.PPN_MEMBERSLNO from NOTIFICATIONS N ,  portalpatients pp where"
            ' PATID is a comma list of patient numbers, each bound as one value; a number given
            ' quoted ('P0001') is bound without its quotes.
            Dim patientPlaceholders As New List(Of String)
            For Each patientId As String In If(PATID, "").Split(","c)
                patientId = patientId.Trim()
                If patientId.Length >= 2 AndAlso patientId.StartsWith("'") AndAlso patientId.EndsWith("'") Then patientId = patientId.Substring(1, patientId.Length - 2).Replace("''", "'")
                ' OleDb binds "?" markers by position, not name. These parameters must stay in the
                ' same order as the markers, and no other "?" may be added before the IN list
                ' without adding its parameter in step. An empty or Nothing PATID still produces
                ' one marker bound to an empty string.
                patientPlaceholders.Add("?")
                sqlcmdCAS.Parameters.AddWithValue("?", patientId)
            Next
            ' Joining portalpatients and filtering on PUN_SLNO limits results to patients
            ' registered under this portal user, even if PATID names others.
            strSql += " n.pt_no=pp.pt_no and  N.PT_NO IN (" & String.Join(",", patientPlaceholders) & ")"
            ' noc_status 'Y' marks a notification as active. UpdateNotificationListForAPI's
            ' "delete" action sets it to 'N', which hides the row from this list and from the
            ' unread counts.
            strSql += "   and n.noc_status = 'Y' AND PP.PUN_SLNO =  '" & userid.Trim.Replace("'", "''") & "'"

            ' Any other context value, including Nothing or "", adds no filter and lists all
            ' active notifications.
            If context = "unread" Then
                strSql += " and n.noc_read='N'"
            ElseIf context = "important" Then
                strSql += " and n.noc_important='Y'"
            ElseIf context = "importantUnread" Then
                strSql += " and n.noc_important='Y' AND n.noc_read='N'"
            End If
            ' CDbl throws on a non-numeric or empty sPageId. The exception is caught and Nothing
            ' is returned.
            If CDbl(sPageId) > 0 Then
                strSql += " and  n.non_slno < '" & Replace(sPageId, "'", "''") & "'"
            End If
            ' The row cap of ten is fixed here and does not depend on any parameter.
            strSql += " order by non_slno desc ) where  rownum <=  10 "

            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dServices.Load(sqldrCAS)
            End Using

            sqlconCAS.Close()
            ' An empty result returns Nothing rather than an empty table, the same value the Catch
            ' returns.
            If dServices.Rows.Count > 0 Then
                Return dServices
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("" & Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the consultation identified by patient number and vsc_slno. The visit date comes
    ''' back in two text forms: VSD_DATE as yyyy-mm-dd and VisitDate as dd/mm/yyyy.
    ''' </summary>
    Public Function consultDetails(ByVal PATID As String, ByVal consultationId As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dtVisit As New DataTable
        Dim dtSession As New DataTable
        Dim objClsDbFunctions As New ClassDbFunctions
        Dim dtReturn As DataTable
        Dim strSql As String = ""
        Try
            ' The value from GetClinicalUser is prefixed directly onto OPPATIENTCONSULT with
            ' nothing in between. It must therefore be empty or end in whatever turns it into a
            ' qualified table name.
            Dim ClinicalDB As String = objAppSettings.GetClinicalUser
            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS
            strSql &= "SELECT A.vsc_slno, "
            strSql &= "  TO_CHAR(A.VSD_DATE,'yyyy-mm-dd') VSD_DATE,"
            strSql &= "     TO_CHAR(A.VSD_DATE,'dd/mm/yyyy') VisitDate,"
            strSql &= "  A.opn_key , "
            strSql &= "  A.PT_NO, "
            strSql &= "  D.DOC_NAME, "
            strSql &= "  D.DOC_ALIAS, "
            strSql &= "  D.DOC_QUAL, "
            strSql &= "  D.DO_CODE, "
            strSql &= "  D.DOC_IMAGEPATH, "
            strSql &= "  D.don_avgreview, "
            strSql &= "  D.don_reviewtotcount, "
            strSql &= "  m.mh_code, "
            strSql &= "  m.MHC_DESC, "
            strSql &= "  m.MHC_ADD1, "
            strSql &= "  ''ICONURL, "
            strSql &= "  S.DP_CODE, "
            strSql &= "  S.SPC_DESC,InitCap(SA.SAC_DESC)SAC_DESC,D.SA_CODE "
            strSql &= "FROM " & ClinicalDB & "OPPATIENTCONSULT A, "
            strSql &= "  DOCTOR D, "
            strSql &= "  MULTIHOSPITAL M, "
            strSql &= "  SPECIALITY S ,SALUTATION SA "
            ' Inner join through SALUTATION means a consultation whose doctor's SA_CODE has no
            ' salutation row is not returned.
            strSql &= "WHERE A.DO_CODE  = D.DO_CODE   AND D.SA_CODE    = SA.SA_CODE "
            strSql &= "AND A.OPC_MHCODE = M.MH_CODE "
            strSql &= "AND D.SP_CODE    = S.SP_CODE "
            strSql &= "AND A.PT_NO    =  '" & PATID.Trim.Replace("'", "''") & "' "
            strSql &= "AND A.vsc_slno    =  '" & consultationId.Trim.Replace("'", "''") & "' "

            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dtVisit.Load(sqldrCAS)
            End Using
            sqlconCAS.Close()

            Return dtVisit

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function

    ''' <summary>
    ''' Pages or filters a patient's consultations from OPPATIENTCONSULT, using the same date,
    ''' paging and default-ten rules as consultationHistory. Unlike consultationHistory, it does not
    ''' join SALUTATION, it adds ent_DATE and VisitDate, and it filters by hospital through the
    ''' joined MULTIHOSPITAL row.
    ''' </summary>
    Public Function prescription(ByVal PATID As String,
                                         ByVal startDate As String,
                                         ByVal edate As String,
                                         ByVal hospitalCode As String,
                                         ByVal doctorCode As String,
                                         Optional ByVal ListCount As Integer = -1,
                                         Optional ByVal PageNumber As Integer = -1) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dtVisit As New DataTable
        Dim dtSession As New DataTable
        Dim objClsDbFunctions As New ClassDbFunctions
        Dim dtReturn As DataTable
        Dim strSql As String = ""
        Try
            Dim ClinicalDB As String = objAppSettings.GetClinicalUser
            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS

            strSql &= "SELECT * FROM (SELECT "
            strSql &= "ROW_NUMBER() OVER (ORDER BY vsd_date DESC) AS rnum, A.vsc_slno,"
            strSql &= "  TO_CHAR(A.VSD_DATE,'yyyy-mm-dd') VSD_DATE,"
            strSql &= "     TO_CHAR(A.VSD_DATE,'dd/mm/yyyy') VisitDate,"
            strSql &= "  A.opn_key , "
            strSql &= "  A.pt_no, "
            strSql &= "  D.DOC_NAME, "
            strSql &= "  D.DOC_ALIAS, "
            strSql &= "  D.DOC_QUAL, "
            strSql &= "  D.DO_CODE, "
            strSql &= "  D.DOC_IMAGEPATH, "
            strSql &= "  D.don_avgreview, "
            strSql &= "  D.don_reviewtotcount, "
            strSql &= "  m.mh_code, "
            strSql &= "  m.MHC_DESC, "
            strSql &= "  m.MHC_ADD1, "
            strSql &= "  ''ICONURL, "
            strSql &= "  A.ent_DATE, "
            strSql &= "  S.DP_CODE, "
            strSql &= "  S.SPC_DESC "
            ' The same ClinicalDB prefix rule as in consultDetails applies here.
            strSql &= "FROM " & ClinicalDB & "OPPATIENTCONSULT A, "
            strSql &= "  DOCTOR D, "
            strSql &= "  MULTIHOSPITAL M, "
            strSql &= "  SPECIALITY S "
            strSql &= "WHERE A.DO_CODE  = D.DO_CODE "
            strSql &= "AND A.OPC_MHCODE = M.MH_CODE "
            strSql &= "AND D.SP_CODE    = S.SP_CODE "
            strSql &= " AND A.pt_no = '" & PATID.Trim.Replace("'", "''") & "'"

            If doctorCode <> "" Then
                strSql += " AND a.DO_CODE ='" & doctorCode.Trim.Replace("'", "''") & "'"
            End If

            If hospitalCode <> "" Then
                ' m.MH_CODE equals A.OPC_MHCODE through the join, so this filters on the
                ' consultation's hospital.
                strSql += " AND m.MH_CODE ='" & hospitalCode.Trim.Replace("'", "''") & "'"
            End If

            ' Same mask and same start/end pairing as consultationHistory. edate is read only when
            ' startDate is non-empty.
            If startDate <> "" Then
                strSql += " AND A.VSD_DATE BETWEEN TO_DATE ('" & Replace(startDate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss')  "
                strSql += " AND TO_DATE ('" & Replace(edate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss') ORDER BY A.VSD_DATE ) "

                If ListCount = -1 And PageNumber = -1 Then
                    strSql += " "
                Else

                    strSql = strSql & "  where  " _
                          & "rnum between " & ((PageNumber - 1) * ListCount) + 1 _
                          & "   and " & (PageNumber * ListCount)

                End If
            Else
                ' The cutoff is the start of today, built the same way as in consultationHistory.
                strSql += " AND A.VSD_DATE <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy'),'dd/MM/yyyy hh24:mi:ss') ORDER BY VSD_DATE DESC ) "

                If ListCount = -1 And PageNumber = -1 Then

                    strSql += " WHERE  rownum <=  10"

                Else

                    strSql = strSql & "  where  " _
                          & "rnum between " & ((PageNumber - 1) * ListCount) + 1 _
                          & "   and " & (PageNumber * ListCount)

                End If
            End If

            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dtVisit.Load(sqldrCAS)
            End Using
            sqlconCAS.Close()

            Return dtVisit

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function

    ''' <summary>
    ''' Applies one notification change inside a transaction. "read" sets noc_read 'Y' for one
    ''' notification. "delete" sets noc_status 'N', a soft delete that the list and count queries
    ''' filter out. "download_pdf" sets noc_read 'Y' on every notification for the given entity.
    ''' Every action is limited to the given patient.
    ''' </summary>
    Public Function UpdateNotificationListForAPI(ByVal sAction As String, ByVal sNotificationId As String, ByVal sPatientId As String, ByVal sEntityId As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim sqldrCAS As OleDbDataReader
        Dim dServices As New DataTable
        Dim strSql As String = ""
        Dim sqlTrans As OleDbTransaction

        Try

            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS
            ' The transaction is started before any SQL is set, so the Catch can roll it back.
            ' sqlTrans is still Nothing if Open or BeginTransaction failed, hence the check there.
            sqlTrans = sqlconCAS.BeginTransaction
            sqlcmdCAS.Transaction = sqlTrans

            ' A Nothing or unrecognised sAction leaves strSql as "". ExecuteNonQuery then throws
            ' on the empty command, which rolls back and returns False.
            If Not IsNothing(sAction) Then
                If sAction = "read" Then
                    strSql = "update   NOTIFICATIONS set  noc_read ='Y' where non_slno = '" & sNotificationId.Trim.Replace("'", "''") & "' and pt_no='" & sPatientId.Trim.Replace("'", "''") & "'"
                ElseIf sAction = "delete" Then
                    strSql = "update   NOTIFICATIONS set  noc_status ='N' where non_slno = '" & sNotificationId.Trim.Replace("'", "''") & "'  and pt_no='" & sPatientId.Trim.Replace("'", "''") & "'"
                ElseIf sAction = "download_pdf" Then
                    strSql = "update   NOTIFICATIONS set  NOC_READ ='Y' where NOC_ENTITYID = '" & sEntityId.Trim.Replace("'", "''") & "'  and pt_no='" & sPatientId.Trim.Replace("'", "''") & "'"
                End If
            End If

            ' The affected row count is ignored, so True means the statement ran and committed,
            ' not that any notification matched.
            sqlcmdCAS.CommandText = strSql
            sqlcmdCAS.ExecuteNonQuery()
            sqlTrans.Commit()
            sqlconCAS.Close()
            Return True
        Catch ex As Exception
            If sqlTrans IsNot Nothing Then sqlTrans.Rollback()
            objAppSettings.SaveTextToFile("" & Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return False
        Finally
            sqlconCAS.Close()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-row table whose cnt column counts unread, active notifications for PATID.
    ''' COUNT(*) without GROUP BY always yields one row, so on success the Nothing branch is not
    ''' reached.
    ''' </summary>
    Public Function GetNotificationForUnread(ByVal PATID As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dServices As New DataTable
        Dim strSql As String = ""
        Try

            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS

            ' PATID is doubled and wrapped as a single literal inside IN. A comma list here is
            ' compared as one whole string, unlike the bound list in GetNotificationListForAPI. A
            ' Nothing PATID throws here and returns Nothing through the Catch.
            strSql = "select  count(*) cnt from notifications where PT_NO IN ('" & PATID.Replace("'", "''") & "') AND noc_read ='N' and  NOC_STATUS = 'Y'"


            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dServices.Load(sqldrCAS)
            End Using
            sqlconCAS.Close()
            If dServices.Rows.Count > 0 Then
                Return dServices
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("" & Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function

    ''' <summary>
    ''' Same count as GetNotificationForUnread, restricted to notifications whose entity type is
    ''' lab_result or radiology.
    ''' </summary>
    Public Function GetNotificationForUnreadInvstRslt(ByVal PATID As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dServices As New DataTable
        Dim strSql As String = ""
        Try

            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS

            ' The same single-literal PATID rule applies as in GetNotificationForUnread.
            strSql = "select  count(*) cnt from notifications where   NOC_ENTITYTYPE IN ('lab_result','radiology') and NOC_STATUS = 'Y' and   PT_NO IN ('" & PATID.Replace("'", "''") & "') AND noc_read ='N'"


            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dServices.Load(sqldrCAS)
            End Using
            sqlconCAS.Close()
            If dServices.Rows.Count > 0 Then
                Return dServices
            Else
                Return Nothing
            End If

        Catch ex As Exception
            objAppSettings.SaveTextToFile("" & Me.GetType.Name & " - MethodName : " & System.Reflection.MethodBase.GetCurrentMethod.Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function
    ''' <summary>
    ''' Lists scan rows with their procedure description in initial caps, joined to the bill they
    ''' belong to. Optionally filtered by patient number and by bill number.
    ''' </summary>
    Public Function GetRadiologyImageDetails(ByVal patid As String, ByVal billno As String) As DataTable

        Dim objAppSettings As New AppSettings
        Dim sqlconCAS As New OleDbConnection
        Dim sqlcmdCAS As New OleDbCommand
        Dim dtVisit As New DataTable
        Dim dtSession As New DataTable
        Dim objClsDbFunctions As New ClassDbFunctions
        Dim dtReturn As DataTable
        Dim strSql As String = ""
        Try
            Dim ClinicalDB As String = objAppSettings.GetClinicalUser
            sqlconCAS.ConnectionString = objAppSettings.GetConnectionString
            sqlconCAS.Open()
            sqlcmdCAS.Connection = sqlconCAS
            strSql &= "SELECT SCANRESULT.SCAN_NO, "
            strSql &= "  SCANRESULT.PD_CODE, "
            strSql &= "  SCANRESULT.BMC_SLNO, "
            strSql &= "  INITCAP (PRODESCRIPTION.PDC_DESC) PDC_DESC "
            strSql &= "FROM SCANRESULT, "
            strSql &= "  BILLMAST, "
            strSql &= "  PRODESCRIPTION "
            strSql &= "Where SCANRESULT.BMC_SLNO    = BILLMAST.BMC_SLNO "
            strSql &= "AND PRODESCRIPTION.PD_CODE = SCANRESULT.PD_CODE "

            ' Each filter is skipped when its argument is "". With both empty the query returns
            ' scan rows for all patients and bills. A Nothing argument compares equal to "" in VB,
            ' so it is skipped the same way.
            If patid <> "" Then
                strSql &= "AND SCANRESULT.PT_NO    =  '" & patid.Trim.Replace("'", "''") & "' "
            End If
            If billno <> "" Then
                strSql &= "AND BILLMAST.BM_NO   =  '" & billno.Trim.Replace("'", "''") & "' "
            End If
            sqlcmdCAS.CommandText = strSql
            Using sqldrCAS As OleDbDataReader = sqlcmdCAS.ExecuteReader
                dtVisit.Load(sqldrCAS)
            End Using
            sqlconCAS.Close()

            Return dtVisit

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlconCAS.Close()
        End Try

    End Function

End Class
