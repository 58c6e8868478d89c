' Runs Oracle-syntax SQL over OleDb for the portal's API: it activates a user by mobile number,
' looks up patient numbers, lists appointments in two forms, lists lab and radiology results, and
' lists current offers. Each method opens its own connection from the AppSettings connection
' string and builds its SQL by joining text, trimming inputs in most places and doubling any
' single quote. It then loads the reader into a DataTable and closes the connection in Finally.
' The methods share no state, so they can be called in any order. On any exception the method
' writes a log line through SaveTextToFile and returns False or Nothing instead of throwing, so
' callers must check for Nothing.
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Model
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls
Imports System.IO
Imports System.Security.Cryptography

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Sets pun_active to '1' and puc_mobilenoverified to 'Y' on every portaluser row whose
    ''' puc_mobile equals the trimmed number, inside one transaction. It returns True when at least
    ''' one row changed and False when none matched or when anything failed. A Nothing sMobNo throws
    ''' at Trim inside the Try, so it is logged and gives False.
    ''' </summary>
    Public Function AccountActivate(ByVal sMobNo As String) As Boolean

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim Transaction As OleDbTransaction = Nothing
        Dim nRows As Integer = 0
        Dim sSql As String = ""
        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection
            ' OleDb requires a command on a connection with a pending local transaction to carry
            ' that transaction, so it is assigned before the command runs.
            Transaction = coraConnection.BeginTransaction()
            coraCmd.Transaction = Transaction
            ' Doubling apostrophes keeps the value inside the SQL literal. For example, the input
            ' " 98'7 " becomes '98''7' after trimming.
            sSql = "update portaluser set pun_active='1', puc_mobilenoverified='Y' where puc_mobile='" & sMobNo.Trim.Replace("'", "''") & "'"
            coraCmd.CommandText = sSql

            ' The UPDATE returns no rows, so the DataTable stays empty and the reader is used only
            ' for RecordsAffected. Two users sharing the number give 2, which makes the result
            ' True.
            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dt.Load(dr)
                nRows = dr.RecordsAffected
            End Using

            'Return result
            Transaction.Commit()
            ' Closing here and again in Finally does no harm, because OleDbConnection.Close can be
            ' called on a closed connection.
            coraConnection.Close()
            Return nRows > 0

        Catch ex As Exception

            ' The transaction is Nothing when the failure happened before BeginTransaction, for
            ' example when Open failed, so there is then nothing to roll back.
            If Transaction IsNot Nothing Then Transaction.Rollback()
            ' The log text reads "Method : PortalUserDAL : AccountActivate , Exception: <message>
            ' Exception Path : <request raw URL> - PortalUserDAL", which ties the error to the
            ' request that caused it.
            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False

        Finally
            coraConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the PT_NO values from PORTALPATIENTS that match both the member number and the user
    ''' number. It gives an empty table when the pair is unknown, one row per match when the pair is
    ''' repeated, and Nothing on error.
    ''' </summary>
    Public Function GetpatientID(ByVal nUserId As String, ByVal memberId As String) As DataTable

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection

            sSql = sSql & "select PT_NO FROM PORTALPATIENTS WHERE PPN_MEMBERSLNO ='" & memberId.Trim.Replace("'", "''") & "' AND PUN_SLNO = '" & nUserId.Trim.Replace("'", "''") & "'"
            coraCmd.CommandText = sSql

            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dt.Load(dr)
            End Using
            coraConnection.Close()
            Return dt

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            coraConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Lists appointments with doctor, speciality, hospital and salutation details, and estimates
    ''' each visit time from its token number. The patient filters, doctor and hospital filters, the
    ''' date window chosen by type, and the cancelled flag are appended to one WHERE clause. Only
    ''' "historyRecent" is limited in size.
    ''' </summary>
    Public Function GetappointmenthistorytokenForAPI(ByVal patid As String, ByVal nUserId As String, ByVal memberId As String, ByVal type As String, ByVal startDate As String, ByVal edate As String, Optional ByVal hospitalCode As String = "", Optional ByVal doctorCode As String = "", Optional ByVal Showcancelled As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim dtFav As New DataTable
        Dim clsDbFn As New ClassDbFunctions
        Dim sSql As String = ""

        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection

            ' The outer SELECT exists so that rownum is applied after ORDER BY. Without it,
            ' "historyRecent" would return any ten past rows rather than the ten latest.
            sSql = "Select * from ("
            ' A missing cancel flag counts as 'N'. STATUS is 'cancelled' for 'Y' and 'booked' for
            ' 'N', and any other flag value leaves STATUS null.
            sSql = sSql & "SELECT nvl(A.ADC_CANCEL,'N') ADC_CANCEL, DECODE(nvl(A.ADC_CANCEL,'N'),'Y','cancelled','N','booked') STATUS,"
            sSql = sSql & "  C.CSC_DESC, "
            sSql = sSql & "  TO_CHAR(C.CSN_STIME,'HH12:MI SS') sessionStartTime, "
            sSql = sSql & "  TO_CHAR(C.CSN_ETIME,'HH12:MI SS') sessionEndTime, "
            sSql = sSql & "  to_char(A.ptd_date,'YYYY-MM-DD') ptd_date,"
            sSql = sSql & "  A.ADD_DATE,"
            sSql = sSql & "  A.CS_CODE, "
            sSql = sSql & "  A.BK_SLNO, "
            sSql = sSql & "  NVL(A.PTC_MARK,'N') PTC_MARK, "
            sSql = sSql & "  A.DO_CODE, "
            sSql = sSql & "  A.DON_TOKEN,A.ADC_MARKARRIVAL, "
            sSql = sSql & "  D.DOC_NAME, "
            sSql = sSql & "  D.DOC_ALIAS, "
            sSql = sSql & "  D.DOC_QUAL, "
            sSql = sSql & "  D.DOC_IMAGEPATH, "
            sSql = sSql & "  D.don_avgreview, "
            sSql = sSql & "  D.don_reviewtotcount, "
            sSql = sSql & "  A.MH_CODE, "
            sSql = sSql & "  M.MHC_DESC, "
            sSql = sSql & "  M.MHC_ADD1, "
            sSql = sSql & "  ''ICONURL, "
            sSql = sSql & "  M.MHC_LATITUDE, "
            sSql = sSql & "  M.MHC_LONGITUDE, "
            sSql = sSql & "  M.MHC_RADIUS, "
            sSql = sSql & "  S.DP_CODE, "
            sSql = sSql & "  S.SPC_DESC,NVL(ADC_TELECONSULT,'N') ADC_TELECONSULT,A.ADC_TELECONSULTID,A.ADD_TELECONSULTTIME,"
            ' The estimated start is the session start plus (token − 1) slot lengths, with minutes
            ' divided by 1440 to become Oracle day fractions. For example, a 09:00 start, a
            ' 10-minute slot and token 4 give 09:00 + 30/1440 day = 09:30. The doctor's own start
            ' time wins over the session's start, and a null slot length leaves TIMESLOT null.
            sSql = sSql & "  TO_CHAR( (CASE "
            sSql = sSql & "           WHEN SSN_DURATION IS NOT NULL "
            sSql = sSql & "           THEN "
            sSql = sSql & "              (NVL(DC.DOD_CON_STARTDT,C.CSN_STIME) + (SSN_DURATION * (A.DON_TOKEN-1) / 1440)) "
            sSql = sSql & "           ELSE "
            sSql = sSql & "               NULL "
            sSql = sSql & "       END) ,'HH24:MI')  "
            sSql = sSql & "          TIMESLOT , "
            sSql = sSql & " InitCap(SA.SAC_DESC) SAC_DESC,D.SA_CODE "
            sSql = sSql & "FROM ADVBOOKBLCK A, "
            sSql = sSql & "  DOCSESSION  DC, CSESSION C, "
            sSql = sSql & "  DOCTOR D, "
            sSql = sSql & "  SPECIALITY S, "
            sSql = sSql & "  MULTIHOSPITAL M , SALUTATION SA  "
            ' These are inner joins, so an appointment without a matching doctor session for the
            ' same session, doctor and hospital, or without a salutation row, is left out
            ' entirely.
            sSql = sSql & "WHERE A.DO_CODE   = D.DO_CODE AND A.CS_CODE = DC.CS_CODE and  A.DO_CODE=DC.DO_CODE and DC.CS_CODE = C.CS_CODE "
            sSql = sSql & "AND A.MH_CODE   = M.MH_CODE And D.SA_CODE   = SA.SA_CODE  "
            sSql = sSql & "AND A.MH_CODE   = DC.SSC_MHCODE "
            sSql = sSql & "AND D.SP_CODE   = S.SP_CODE "
            ' A patient number takes precedence: the user and member filters are used only when
            ' patid is empty. VB treats Nothing as equal to "" here. When all three are empty, no
            ' patient filter is added at all.
            If patid <> "" Then
                sSql = sSql & "AND A.PT_NO = '" & patid.Trim.Replace("'", "''") & "'"
            Else
                If nUserId <> "" Then
                    sSql = sSql & "AND A.PUN_SLNO = '" & nUserId.Trim.Replace("'", "''") & "'"
                End If
                If memberId <> "" Then
                    sSql = sSql & "AND A.PPN_MEMBERSLNO = '" & memberId.Trim.Replace("'", "''") & "'"
                End If
            End If
            If doctorCode <> "" Then
                sSql = sSql & " AND A.DO_CODE ='" & doctorCode.Trim.Replace("'", "''") & "'"
            End If
            If hospitalCode <> "" Then
                sSql = sSql & " AND A.MH_CODE ='" & hospitalCode.Trim.Replace("'", "''") & "'"
            End If

            ' "historyRecent" means before midnight today, "historyByStartDate" means between the
            ' two given dates inclusive, and "upcoming" means from midnight today onward. Any
            ' other type adds no date filter. The to_char/TO_DATE round trip removes the time of
            ' day, so an appointment earlier today still counts as upcoming.
            If type = "historyRecent" Then
                sSql = sSql & " AND A.ptd_date < TO_DATE (to_char(sysdate, 'dd/MM/yyyy'),'dd/MM/yyyy') "
            ElseIf type = "historyByStartDate" Then

                ' Both bounds are read in year/month/day order with '/' separators and compared
                ' against ptd_date inclusively.
                sSql = sSql & " AND A.ptd_date BETWEEN TO_DATE ('" & Replace(startDate, "'", "''") & "', 'yyyy/mm/dd')  "
                sSql = sSql & " AND TO_DATE ('" & Replace(edate, "'", "''") & "', 'yyyy/mm/dd') "

            ElseIf type = "upcoming" Then
                sSql = sSql & " AND A.ptd_date >= TO_DATE (to_char(sysdate, 'dd/MM/yyyy'),'dd/MM/yyyy')  "
            End If

            ' An empty Showcancelled adds no filter, so cancelled rows are included. CBool turns
            ' text such as "True" or "0" into a Boolean, and any other text throws, which is
            ' logged and returns Nothing. True keeps flags 'Y' and 'N', and False keeps only
            ' non-cancelled rows.
            If Showcancelled <> "" Then
                If CBool(Showcancelled) = True Then
                    sSql = sSql & "AND (nvl(A.ADC_CANCEL,'N'))  in ('Y','N')"
                Else
                    sSql = sSql & "AND (nvl(A.ADC_CANCEL,'N')) = 'N'"
                End If
            End If
            ' Both branches close the parenthesis opened by the outer SELECT. "historyRecent"
            ' sorts newest first and keeps ten rows, while every other type returns all rows,
            ' oldest first.
            sSql = sSql & "order by A.ptd_date "

            If type = "historyRecent" Then
                sSql = sSql & "DESC )"
                sSql = sSql & " where  rownum <=  10"
            Else
                sSql = sSql & "ASC )"
            End If

            coraCmd.CommandText = sSql

            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dt.Load(dr)
            End Using

            coraConnection.Close()
            Return dt

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            coraConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Works like the token version but takes the time from the stored ptd_datetime and uses fewer
    ''' joins, with no doctor session, no salutation and no STATUS column. CSESSION adds no columns;
    ''' it only drops appointments whose session code has no CSESSION row.
    ''' </summary>
    Public Function GetappointmenthistorytimeForAPI(ByVal patid As String, ByVal nUserId As String, ByVal memberId As String, ByVal type As String, ByVal startDate As String, ByVal edate As String, Optional ByVal hospitalCode As String = "", Optional ByVal doctorCode As String = "", Optional ByVal Showcancelled As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim dtFav As New DataTable
        Dim clsDbFn As New ClassDbFunctions
        Dim sSql As String = ""

        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection

            sSql = "Select * from ("
            sSql = sSql & "SELECT nvl(A.ADC_CANCEL,'N') ADC_CANCEL, "
            ' The time shown is the booked date-time itself, not a time estimated from the token.
            sSql = sSql & "  TO_CHAR(A.ptd_datetime,'HH24:MI ') TIMESLOT, "
            sSql = sSql & "  to_char(A.ptd_date,'YYYY-MM-DD') ptd_date,"
            sSql = sSql & "  A.ADD_DATE,"
            sSql = sSql & "  A.BK_SLNO, "
            sSql = sSql & "  NVL(A.PTC_MARK,'N') PTC_MARK, "
            sSql = sSql & "  A.DO_CODE, "
            sSql = sSql & "  A.DON_TOKEN,A.ADC_MARKARRIVAL, "
            sSql = sSql & "  D.DOC_NAME, "
            sSql = sSql & "  D.DOC_ALIAS, "
            sSql = sSql & "  D.DOC_QUAL, "
            sSql = sSql & "  D.DOC_IMAGEPATH, "
            sSql = sSql & "  D.don_avgreview, "
            sSql = sSql & "  D.don_reviewtotcount, "
            sSql = sSql & "  A.MH_CODE, "
            sSql = sSql & "  M.MHC_DESC, "
            sSql = sSql & "  M.MHC_ADD1, "
            sSql = sSql & "  ''ICONURL, "
            sSql = sSql & "  M.MHC_LATITUDE, "
            sSql = sSql & "  M.MHC_LONGITUDE, "
            sSql = sSql & "  M.MHC_RADIUS, "
            sSql = sSql & "  S.DP_CODE, "
            sSql = sSql & "  S.SPC_DESC,NVL(ADC_TELECONSULT,'N') ADC_TELECONSULT,A.ADC_TELECONSULTID,ADD_TELECONSULTTIME  "
            sSql = sSql & "FROM ADVBOOKBLCK A, "
            sSql = sSql & "  CSESSION C, "
            sSql = sSql & "  DOCTOR D, "
            sSql = sSql & "  SPECIALITY S, "
            sSql = sSql & "  MULTIHOSPITAL M "
            sSql = sSql & "WHERE C.CS_CODE = A.CS_CODE "
            sSql = sSql & "AND A.DO_CODE   = D.DO_CODE "
            sSql = sSql & "AND A.MH_CODE   = M.MH_CODE "
            sSql = sSql & "AND D.SP_CODE   = S.SP_CODE "
            If patid <> "" Then
                sSql = sSql & "AND A.PT_NO = '" & patid.Trim.Replace("'", "''") & "'"
            Else
                If nUserId <> "" Then
                    sSql = sSql & "AND A.PUN_SLNO = '" & nUserId.Trim.Replace("'", "''") & "'"
                End If
                If memberId <> "" Then
                    sSql = sSql & "AND A.PPN_MEMBERSLNO = '" & memberId.Trim.Replace("'", "''") & "'"
                End If
            End If
            If doctorCode <> "" Then
                sSql = sSql & " AND A.DO_CODE ='" & doctorCode.Trim.Replace("'", "''") & "'"
            End If
            If hospitalCode <> "" Then
                sSql = sSql & " AND A.MH_CODE ='" & hospitalCode.Trim.Replace("'", "''") & "'"
            End If

            If type = "historyRecent" Then
                ' The comparison is made to the second against the current time, not against
                ' midnight. At 14:00, a 13:30 appointment today is history and a 15:00 one is
                ' upcoming.
                sSql = sSql & " AND A.ptd_datetime < TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') "
            ElseIf type = "historyByStartDate" Then

                ' This range still tests ptd_date, not ptd_datetime, inclusively, and its format
                ' allows a time part in either bound.
                sSql = sSql & " AND A.ptd_date BETWEEN TO_DATE ('" & Replace(startDate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss')  "
                sSql = sSql & " AND TO_DATE ('" & Replace(edate, "'", "''") & "', 'yyyy/mm/dd hh24:mi:ss') "

            ElseIf type = "upcoming" Then
                sSql = sSql & " AND A.ptd_datetime >= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss')  "
            End If
            If Showcancelled <> "" Then
                If CBool(Showcancelled) = True Then
                    sSql = sSql & "AND (nvl(A.ADC_CANCEL,'N'))  in ('Y','N')"
                Else
                    sSql = sSql & "AND (nvl(A.ADC_CANCEL,'N')) = 'N'"
                End If
            End If
            ' Sorting by the full date-time orders appointments within the same day as well. The
            ' ten-row limit below then keeps the latest ten moments.
            sSql = sSql & "order by A.ptd_datetime "

            If type = "historyRecent" Then
                sSql = sSql & "DESC )"
                sSql = sSql & " where  rownum <=  10"
            Else
                sSql = sSql & "ASC )"
            End If

            coraCmd.CommandText = sSql

            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dt.Load(dr)
            End Using

            coraConnection.Close()
            Return dt

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            coraConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Combines lab results from TESTRESULT and radiology results from SCANRESULT into one table,
    ''' with each row tagged by the literal type column. Because UNION ALL takes column names from
    ''' the first SELECT, radiology check dates appear under TSD_CHECKDATE and scan counts under
    ''' BMC_CNT. Both branches must keep the same column count and order.
    ''' </summary>
    Public Function Getlabresults(ByVal PATID As String, ByVal startDate As String, ByVal edate As String, Optional ByVal hospitalCode As String = "", Optional ByVal doctorCode As String = "", Optional ByVal consultationId As String = "") As DataTable

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dtFav As New DataTable
        Dim sSql As String = ""
        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection

            sSql = sSql & "SELECT  'lab_result' type , "
            sSql = sSql & "  Billmast.BM_NO, "
            sSql = sSql & "  TO_CHAR(BILLMAST.BMD_DATE,'yyyy-mm-dd') BMD_DATE, "
            sSql = sSql & "  Billmast.DO_CODE, "
            sSql = sSql & "  Billmast.BMC_SLNO, "
            sSql = sSql & "  Billmast.VSC_SLNO, "
            sSql = sSql & "  BILLMAST.PTC_NAME,"
            sSql = sSql & "  TESTRESULT.TSD_CHECKDATE,"
            sSql = sSql & "  D.DOC_NAME, " 'Doctor related Lab -- 
            sSql = sSql & "  D.DOC_ALIAS, "
            sSql = sSql & "  D.DOC_QUAL, "
            sSql = sSql & "  ''DPTHUMBURL, "
            sSql = sSql & "  ''DPURL, "
            sSql = sSql & "  D.don_avgreview, "
            sSql = sSql & "  D.don_reviewtotcount, "
            sSql = sSql & "  m.mh_code, "
            sSql = sSql & "  TESTRESULT.BMC_CNT,"
            sSql = sSql & "  m.MHC_DESC, " 'center related lab
            sSql = sSql & "  m.MHC_ADD1, "
            sSql = sSql & "  ''ICONURL, "
            sSql = sSql & "  S.DP_CODE, "
            sSql = sSql & "  B.PD_CODE "
            sSql = sSql & "FROM TESTRESULT, "
            sSql = sSql & "  BILLMAST, "
            sSql = sSql & "  BILLDETL B, "
            sSql = sSql & "  DOCTOR D, "
            sSql = sSql & "  multihospital m, "
            sSql = sSql & "  speciality s "
            ' Joining BILLDETL on the bill number yields one row per bill detail line. A result on
            ' a bill with three detail lines appears three times, with PD_CODE differing.
            sSql = sSql & "WHERE TESTRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql = sSql & "AND TESTRESULT.BMC_SLNO   = B.BMC_SLNO "
            sSql = sSql & "AND Billmast.DO_CODE = d.do_code  "
            sSql = sSql & "AND TESTRESULT.tsc_mhcode = m.mh_code "
            sSql = sSql & "AND Billmast.BMC_SLNO = B.BMC_SLNO "
            sSql = sSql & "AND D.SP_CODE             = s.SP_CODE"
            ' An empty PATID adds no patient filter in this branch. Unlike the appointment
            ' queries, PATID is not trimmed here.
            If PATID <> "" Then
                sSql = sSql & " AND TESTRESULT.pt_no = '" & Replace(PATID, "'", "''") & "'"
            End If
            ' With a start date, the check date must fall between startDate and edate inclusive.
            ' Without one, only results checked up to now are kept, and rownum caps this branch at
            ' ten rows. The hospital, doctor and consultation conditions added later belong to the
            ' same WHERE, so the cap counts only rows that pass them.
            If startDate <> "" Then
                sSql = sSql & " and TESTRESULT.TSD_CHECKDATE BETWEEN TO_DATE ('" + Replace(startDate, "'", "''") + "', 'yyyy/mm/dd hh24:mi:ss') "
                sSql = sSql & " AND TO_DATE ('" + Replace(edate, "'", "''") + "','yyyy/mm/dd hh24:mi:ss') "
            Else
                sSql = sSql & " AND TESTRESULT.TSD_CHECKDATE <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') "
                sSql = sSql & " AND rownum <=  10"
            End If
            If hospitalCode <> "" Then
                sSql = sSql & " AND m.mh_code ='" + Replace(hospitalCode, "'", "''") + "'"
            End If
            If doctorCode <> "" Then
                sSql = sSql & " AND Billmast.DO_CODE ='" + Replace(doctorCode, "'", "''") + "'"
            End If
            If consultationId <> "" Then
                sSql = sSql & " AND BILLMAST.vsc_slno ='" + Replace(consultationId, "'", "''") + "'"
            End If

            ' UNION ALL keeps duplicate rows, and each branch applies its own rownum cap, so an
            ' undated call can return up to ten lab rows plus ten radiology rows.
            sSql = sSql & "union all "

            ' The radiology branch mirrors the lab branch column for column, with SCANRESULT
            ' supplying the check date, the count and the hospital code.
            sSql = sSql & "SELECT 'radiology' type, "
            sSql = sSql & "  BILLMAST.BM_NO, "
            sSql = sSql & "  TO_CHAR(BILLMAST.BMD_DATE,'yyyy-mm-dd') BMD_DATE, "
            sSql = sSql & "  Billmast.DO_CODE, "
            sSql = sSql & "  Billmast.BMC_SLNO, "
            sSql = sSql & "  Billmast.VSC_SLNO, "
            sSql = sSql & "  BILLMAST.PTC_NAME,"
            sSql = sSql & "SCANRESULT.SCAN_CHECKEDDATE,"
            sSql = sSql & "  D.DOC_NAME, "
            sSql = sSql & "  D.DOC_ALIAS, "
            sSql = sSql & "  D.DOC_QUAL, "
            sSql = sSql & "  ''DPTHUMBURL, "
            sSql = sSql & "  ''DPURL, "
            sSql = sSql & "  D.don_avgreview, "
            sSql = sSql & "  D.don_reviewtotcount, "
            sSql = sSql & "   m.mh_code, "
            sSql = sSql & "  SCANRESULT.BMC_CNT, "
            sSql = sSql & "  m.MHC_DESC, "
            sSql = sSql & "  m.MHC_ADD1, "
            sSql = sSql & "  ''ICONURL, "
            sSql = sSql & "  S.DP_CODE, "
            sSql = sSql & "  B.PD_CODE "
            sSql = sSql & "FROM SCANRESULT, "
            sSql = sSql & "  BILLMAST, "
            sSql = sSql & "  DOCTOR D, "
            sSql = sSql & "  MULTIHOSPITAL m, "
            sSql = sSql & "  BILLDETL B, "
            sSql = sSql & "  speciality s "
            sSql = sSql & "WHERE SCANRESULT.BMC_SLNO = BILLMAST.BMC_SLNO "
            sSql = sSql & "AND  SCANRESULT.BMC_SLNO   = B.BMC_SLNO "
            sSql = sSql & "AND  BILLMAST.DO_CODE   = D.DO_CODE "
            sSql = sSql & "AND SCANRESULT.src_mhcode = m.mh_code "
            sSql = sSql & "AND D.SP_CODE = s.SP_CODE"
            If PATID <> "" Then
                sSql = sSql & " AND SCANRESULT.pt_no = '" & Replace(PATID, "'", "''") & "'"
            End If
            If startDate <> "" Then
                sSql = sSql & " and SCANRESULT.SCAN_CHECKEDDATE BETWEEN TO_DATE ('" + Replace(startDate, "'", "''") + "', 'yyyy/mm/dd hh24:mi:ss') "
                sSql = sSql & " AND TO_DATE ('" + Replace(edate, "'", "''") + "','yyyy/mm/dd hh24:mi:ss') "
            Else
                sSql = sSql & " AND  SCANRESULT.SCAN_CHECKEDDATE <= TO_DATE (to_char(sysdate, 'dd/MM/yyyy hh24:mi:ss'),'dd/MM/yyyy hh24:mi:ss') "
                sSql = sSql & " AND rownum <=  10"
            End If

            ' Together, these three mutually exclusive checks add the same conditions as the two
            ' independent checks in the lab branch.
            If hospitalCode <> "" And doctorCode <> "" Then
                sSql = sSql & " AND m.mh_code ='" + Replace(hospitalCode, "'", "''") + "'"
                sSql = sSql & " AND Billmast.DO_CODE ='" + Replace(doctorCode, "'", "''") + "'"

            End If
            If hospitalCode <> "" And doctorCode = "" Then
                sSql = sSql & " AND m.mh_code ='" + Replace(hospitalCode, "'", "''") + "'"
            End If
            If hospitalCode = "" And doctorCode <> "" Then
                sSql = sSql & " AND Billmast.DO_CODE ='" + Replace(doctorCode, "'", "''") + "'"
            End If
            If consultationId <> "" Then
                sSql = sSql & " AND BILLMAST.vsc_slno ='" + Replace(consultationId, "'", "''") + "'"
            End If
            ' Neither branch has an ORDER BY, so rows come back in whatever order the database
            ' produces them.
            coraCmd.CommandText = sSql

            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dtFav.Load(dr)
            End Using

            coraConnection.Close()
            Return dtFav

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            coraConnection.Close()
        End Try

    End Function

    ''' <summary>
    ''' Returns the offers whose OFC_STATUS is 'Y' and whose start and end dates include the current
    ''' date. It returns an empty table when none are active and Nothing on error.
    ''' </summary>
    Public Function GetOffersForMobapi() As DataTable

        Dim cAppSettings As New AppSettings
        Dim coraConnection As New OleDbConnection()
        Dim coraCmd As New OleDbCommand()
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            coraConnection.ConnectionString = cAppSettings.GetConnectionString()
            coraConnection.Open()
            coraCmd.Connection = coraConnection

            ' TO_DATE(to_char(sysdate)) converts using the session's default date format in both
            ' directions. Whether the time of day survives therefore depends on that format. With
            ' a date-only format, an offer ending today still matches for the whole day.
            sSql = sSql & "select OFC_CODE,OFC_TITLE,OFC_DESCRIPTION,OFC_THUMPURL,OFC_IMAGEURL from OFFERS where TO_DATE (to_char(sysdate)) between ofc_startdate and ofc_enddate  and OFC_STATUS = 'Y' "
            coraCmd.CommandText = sSql

            Using dr As OleDbDataReader = coraCmd.ExecuteReader
                dt.Load(dr)
            End Using
            coraConnection.Close()
            Return dt

        Catch ex As Exception

            cAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            coraConnection.Close()
        End Try

    End Function

End Class
