' Reads and updates resource approvals for theatre bookings. UpdateSurgeryApprovalMarking stores
' the approval mark of each booked resource row and then rewrites the booking's overall status in
' theatbook. It writes P when a required approval is still 'N' and F when none is outstanding,
' judged against the hospital's per-type approval-required flags in MULTIHOSPITAL. The other
' methods read those flags, one booking's status, the bookings still pending within a configured
' window, and the per-resource details. Every method opens its own OleDb connection from
' AppSettings and logs any exception through SaveTextToFile with the current request URL before
' returning False or Nothing; all but the details query scope their data by the HoCode session
' value.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data.OleDb
Imports System.IO
Imports System.Data
Imports System.Web

Partial Public Class TheaterDAL

    'AC_BK Access Control booking status corded as enabled data is saved in db if Y 
    Public Function UpdateSurgeryApprovalMarking(ByVal _THApprovalDTO As THApprovalDTO) As Boolean
        ' Works in two phases on one connection object. First it writes each item's approval mark
        ' in one transaction and commits. Then it reopens the connection, reads the hospital's
        ' approval flags and rewrites each booking's overall status in a second transaction.
        ' Because the first commit happens before the second phase starts, a failure in the second
        ' phase rolls back only the status updates and the approval marks stay saved.
        Dim appSettings As New AppSettings()
        Dim dt As DataTable
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbcommand1 As New OleDbCommand
        Dim OleDbTrans As OleDbTransaction
        Dim lsql As String = ""
        Dim str As String = ""
        dt = New DataTable
        Dim cnt As Integer = 0

        Dim chkSurgApp As String = ""
        Dim chkAnaesthaApp As String = ""
        Dim chkequipApp As String = ""
        Dim chkSCRUBApp As String = ""
        Dim chkCIRCULApp As String = ""
        Dim appReqList As String
        Dim lstappcode As New List(Of String)


        Dim resApprovalStatus As String = ""
        ' The connection is opened and the first transaction begun before the Try, so a failure
        ' here reaches the caller without the rollback or logging below.
        OleDbConnection.ConnectionString = appSettings.GetConnectionString()
        OleDbConnection.Open()
        OleDbcommand1.Connection = OleDbConnection
        OleDbTrans = OleDbConnection.BeginTransaction()
        OleDbcommand1.Transaction = OleDbTrans
        Try
            With _THApprovalDTO
                ' Each item names one resource row of a booking by TB_SLNO, TBC_TYPE and the
                ' resource's code. An empty ItemList writes nothing in phase one but still runs
                ' the flag read.
                For Each item In _THApprovalDTO.ItemList
                    With item
                        ' Picks the key column for the item's type. A type outside these six
                        ' leaves str holding the previous item's column, or its initial value for
                        ' the first item.
                        If item.TBC_TYPE = "SR" Then
                            str = "DO_CODE"
                        ElseIf item.TBC_TYPE = "AN" Then
                            str = "DO_CODE"
                        ElseIf item.TBC_TYPE = "SN" Then
                            str = "NR_SLNO"
                        ElseIf item.TBC_TYPE = "CN" Then
                            str = "NR_SLNO"
                        ElseIf item.TBC_TYPE = "EQ" Then
                            str = "EQ_CODE"
                        ElseIf item.TBC_TYPE = "OT" Then
                            str = "US_CODE"
                        End If

                        lsql = " update theatbookresourcesdetl SET TBC_APPROVED=?, TBC_APPROVEDBY =?"
                        ' TBD_APPROVEDON takes the database clock rather than the web server's, so
                        ' every row updated in the call is stamped from the same source.
                        lsql += ", TBD_APPROVEDON=sysdate "
                        lsql += "WHERE TB_SLNO =? "
                        lsql += "and TBC_TYPE =? "
                        ' Column names cannot be bound as parameters, so the column chosen above
                        ' is spliced into the text. Doctor types match DO_CODE, nurse types
                        ' NR_SLNO, equipment EQ_CODE and other staff US_CODE, each against
                        ' User_CODE.
                        lsql += "and " & str & " =? "
                        OleDbcommand1.CommandText = lsql
                        OleDbcommand1.Parameters.Clear()
                        ' Parameters are positional and must follow the order of the five ?
                        ' markers: approved flag, approver, booking, type, code. Null fields are
                        ' sent as empty strings.
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TBC_APPROVED, ""))
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TBC_APPROVEDBY, ""))
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TB_SLNO, ""))
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TBC_TYPE, ""))
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.User_CODE, ""))
                        OleDbcommand1.ExecuteNonQuery()

                    End With

                Next
            End With

            ' Committing here makes the marks permanent before the status recomputation. The same
            ' connection object is then closed and reopened with a fresh transaction.
            OleDbTrans.Commit()
            OleDbConnection.Close()

            OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbcommand1.Connection = OleDbConnection
            OleDbTrans = OleDbConnection.BeginTransaction()
            OleDbcommand1.Transaction = OleDbTrans

            ' Reads the five per-type approval-required flags of the hospital held in the
            ' session's HoCode. Only a value of exactly "Y" makes a type count, so a null column
            ' (ToString on DBNull gives an empty string) or any other value leaves that type out.
            lsql = "SELECT MHC_SURGEONAPROVALREQD ,MHC_ANAESTHAPROVALREQD,MHC_EQUIPMENTAPROVALREQD,MHC_SCRUPNSAPROVALREQD,MHC_CIRCULNSAPROVALREQD from MULTIHOSPITAL "
            lsql += "    where MH_CODE=? "
            OleDbcommand1.CommandText = lsql
            OleDbcommand1.Parameters.Clear()
            OleDbcommand1.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")))
            Using oleDbDataReader As OleDbDataReader = OleDbcommand1.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            If dt.Rows.Count > 0 Then
                chkSurgApp = dt.Rows(0).Item("MHC_SURGEONAPROVALREQD").ToString()
                chkAnaesthaApp = dt.Rows(0).Item("MHC_ANAESTHAPROVALREQD").ToString()
                chkequipApp = dt.Rows(0).Item("MHC_EQUIPMENTAPROVALREQD").ToString()
                chkSCRUBApp = dt.Rows(0).Item("MHC_SCRUPNSAPROVALREQD").ToString()
                chkCIRCULApp = dt.Rows(0).Item("MHC_CIRCULNSAPROVALREQD").ToString()

                ' Builds the list of types whose approvals matter. Example: surgeon Y,
                ' anaesthetist N, equipment Y, scrub N and circulating Y give SR, EQ, CN.
                If chkSurgApp = "Y" Then
                    lstappcode.Add("SR")
                End If
                If chkAnaesthaApp = "Y" Then
                    lstappcode.Add("AN")
                End If
                If chkequipApp = "Y" Then
                    lstappcode.Add("EQ")
                End If
                If chkSCRUBApp = "Y" Then
                    lstappcode.Add("SN")
                End If
                If chkCIRCULApp = "Y" Then
                    lstappcode.Add("CN")
                End If
                lstappcode.ToArray()
            End If
            ' Continuing the example, Join gives SR,EQ,CN and the Replace turns it into
            ' SR','EQ','CN, which the query below wraps as IN('SR','EQ','CN'). OT is never added
            ' to the list, so other-staff rows never hold a booking back.
            appReqList = String.Join(",", lstappcode)
            If appReqList <> "" Then
                appReqList = appReqList.Replace(",", "','")
            End If
            With _THApprovalDTO
                ' Status is recomputed once per item, so several items for the same booking
                ' recompute it repeatedly, with the same result inside this transaction.
                For Each item In _THApprovalDTO.ItemList
                    With item
                        ' Counts the booking's resource rows of a required type still marked 'N',
                        ' across all such rows of the booking and not only those in ItemList. Rows
                        ' with a null TBC_APPROVED are not counted.
                        lsql = "select count(*) from theatbookresourcesdetl where TBC_TYPE in('" & appReqList & "')"
                        lsql += "    and  TB_SLNO =? "
                        lsql += "   and TBC_APPROVED='N'"
                        OleDbcommand1.Connection = OleDbConnection
                        OleDbcommand1.CommandText = lsql
                        OleDbcommand1.Parameters.Clear()
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TB_SLNO, ""))
                        ' Any pending required row makes the booking P, and none makes it F, the
                        ' value the pending-request queries filter out. Example: two required rows
                        ' still 'N' give a count of 2 and status P.
                        cnt = OleDbcommand1.ExecuteScalar()
                        If cnt >= 1 Then
                            resApprovalStatus = "P"
                        ElseIf cnt = 0 Then
                            resApprovalStatus = "F"
                        Else
                            resApprovalStatus = "N"
                        End If
                        ' The status is one of the fixed letters chosen above and is written into
                        ' the booking header row in theatbook.
                        lsql = " update theatbook SET TBC_RESAPPROVSTATUS='" & resApprovalStatus & "'"
                        lsql += "   WHERE TB_SLNO =? "

                        OleDbcommand1.CommandText = lsql
                        OleDbcommand1.Parameters.Clear()
                        OleDbcommand1.Parameters.AddWithValue("?", If(item.TB_SLNO, ""))
                        OleDbcommand1.ExecuteNonQuery()

                    End With

                Next

            End With
            ' Commits the status updates; the method returns True only after this second commit.
            OleDbTrans.Commit()
            OleDbConnection.Close()

            Return True
        Catch ex As Exception
            ' Rolls back whichever transaction is current. Before the first commit that undoes the
            ' marks; after it, only the status updates. The error is logged with class, method and
            ' request URL, and the caller sees False.
            If OleDbTrans IsNot Nothing Then OleDbTrans.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & _
                                        " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleDbcommand1.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetParamApprovalSurgery() _
                                            As DataTable
        ' Returns the hospital's five approval-required flags as stored: one row for the session's
        ' HoCode, or no rows if the code is unknown. Unlike GetApprovalEnabled, null flags come
        ' back as DBNull rather than 'N'.
        Dim appSettings As New AppSettings()
        Dim OleDbConnection As New OleDbConnection
        Dim OleDbcommand1 As New OleDbCommand
        Dim dt As New DataTable
        Dim lsql = ""
        Try
            OleDbConnection.ConnectionString = appSettings.GetConnectionString()
            OleDbConnection.Open()
            OleDbcommand1.Connection = OleDbConnection

            lsql = "SELECT MHC_SURGEONAPROVALREQD ,MHC_ANAESTHAPROVALREQD,MHC_EQUIPMENTAPROVALREQD,MHC_SCRUPNSAPROVALREQD,MHC_CIRCULNSAPROVALREQD from MULTIHOSPITAL "
            lsql += "    where MH_CODE=? "
            OleDbcommand1.CommandText = lsql
            OleDbcommand1.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")))
            Using oleDbDataReader As OleDbDataReader = OleDbcommand1.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            OleDbConnection.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close runs again after the Try already closed the connection; closing an already
            ' closed OleDbConnection does nothing, and both objects are then disposed.
            OleDbConnection.Close()
            OleDbcommand1.Dispose()
            OleDbConnection.Dispose()
            appSettings = Nothing
        End Try

    End Function
    'RA_BS Resource approval from both surgery and  book surgery if N a button will be displayed
    Public Function GetStatusInfoByTbSlno(ByVal TbSlNo As String) _
        As DataTable
        ' Looks up one booking's assessment status from its surgery request, together with its
        ' emergency flag and resource approval status, each of the latter two defaulting to 'N'
        ' when null. Because of the join on SR_SLNO and the filter on the session's hospital code,
        ' a booking whose request belongs to another hospital returns no rows.
        Dim appSettings As New AppSettings()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbcommand1 As New OleDbCommand
        Dim lsql = ""
        Dim dt As New DataTable
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbcommand1.Connection = oleDbConnection

            lsql = " SELECT PATSURREQMAST.SRC_ASSESSTATUS, "
            lsql &= "       NVL (THEATBOOK.TBC_EMERGENCY, 'N') TBC_EMERGENCY, "
            lsql &= "       NVL (THEATBOOK.TBC_RESAPPROVSTATUS, 'N') TBC_RESAPPROVSTATUS "
            lsql &= "  FROM PATSURREQMAST, THEATBOOK "
            lsql &= " WHERE     THEATBOOK.SR_SLNO = PATSURREQMAST.SR_SLNO "
            lsql &= "       AND PATSURREQMAST.MH_CODE = ?  "
            lsql &= "       AND THEATBOOK.TB_SLNO = ? "
            oleDbcommand1.CommandText = lsql
            oleDbcommand1.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")))
            ' The booking number is trimmed before binding, so padded input still matches. A
            ' Nothing argument throws here, and the method then logs and returns Nothing.
            oleDbcommand1.Parameters.AddWithValue("?", TbSlNo.Trim)
            Using oleDbDataReader As OleDbDataReader = oleDbcommand1.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbcommand1.Dispose()
            oleDbConnection.Dispose()

        End Try
    End Function

    'AC_BK Access Control booking status corded as enabled data is fetched
    Public Function GetApprovalEnabled() _
       As DataTable
        ' Same flags as GetParamApprovalSurgery, but NVL turns each null into 'N', so callers can
        ' compare against 'Y' without checking for DBNull.
        Dim appSettings As New AppSettings()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbcommand1 As New OleDbCommand
        Dim dt As New DataTable
        Dim lsql = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbcommand1.Connection = oleDbConnection


            lsql = " SELECT NVL(MHC_SURGEONAPROVALREQD,'N')MHC_SURGEONAPROVALREQD, "
            lsql &= "      NVL( MHC_ANAESTHAPROVALREQD,'N')MHC_ANAESTHAPROVALREQD, "
            lsql &= "        NVL(MHC_EQUIPMENTAPROVALREQD,'N')MHC_EQUIPMENTAPROVALREQD, "
            lsql &= "       NVL(MHC_SCRUPNSAPROVALREQD,'N')MHC_SCRUPNSAPROVALREQD, "
            lsql &= "       NVL(MHC_CIRCULNSAPROVALREQD,'N')MHC_CIRCULNSAPROVALREQD "
            lsql &= "  FROM MULTIHOSPITAL "
            lsql &= " WHERE MULTIHOSPITAL.MH_CODE = ? "
            oleDbcommand1.CommandText = lsql
            oleDbcommand1.Parameters.AddWithValue("?", CStr(HttpContext.Current.Session("HoCode")))

            Using oleDbDataReader As OleDbDataReader = oleDbcommand1.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbcommand1.Dispose()
            oleDbConnection.Dispose()

        End Try
    End Function
    Public Function GetPendingApprovalRequests() As String
        ' Counts bookings not fully approved whose date falls between now and a window set in
        ' hours. The hours come from MHN_PENDRESOURAPRVLHRS, returned by
        ' RetrieveApprovalBookingAlertParameters for the session's hospital. The Integer count is
        ' returned through the String return type, and it stays 0 when the parameter table has no
        ' rows.
        Dim appSettings As New AppSettings()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbcommand1 As New OleDbCommand
        Dim lsql = ""
        Dim dt1 As New DataTable
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbcommand1.Connection = oleDbConnection
            Dim dt As DataTable
            dt = RetrieveApprovalBookingAlertParameters(HttpContext.Current.Session("HoCode"))
            Dim cnt As Integer = 0
            If dt.Rows.Count > 0 Then
                lsql = " SELECT COUNT (*) "
                lsql &= "  FROM theatbook "
                lsql &= " WHERE     TBC_RESAPPROVSTATUS <> 'F' "
                lsql &= "       AND TBD_DATE >= SYSDATE "
                ' Oracle date arithmetic works in days, so the hours are divided by 24: a setting
                ' of 48 gives SYSDATE + 2, a two-day window. Val turns non-numeric text into 0,
                ' which shrinks the window to the current instant. Because the test is <> 'F',
                ' bookings whose status is null are not counted.
                lsql &= "       AND TBD_DATE <= SYSDATE + (" & Val(dt.Rows(0).Item("MHN_PENDRESOURAPRVLHRS")) & "/24) "
                oleDbcommand1.CommandText = lsql
                cnt = oleDbcommand1.ExecuteScalar()
            End If
            Return cnt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbcommand1.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetPendingApprovalRequestsAsDT() As DataTable
        ' Returns the list behind the count above, one row per booking with patient number,
        ' salutation, name, date, surgery description, status, booking number and emergency flag.
        ' Unlike GetPendingApprovalRequests, it drops cancelled bookings and compares dates by
        ' whole day. An empty table comes back when the parameter table has no rows.
        Dim appSettings As New AppSettings()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbcommand1 As New OleDbCommand
        Dim lsql = ""
        Dim dt1 As New DataTable
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbcommand1.Connection = oleDbConnection
            Dim dt As DataTable
            dt = RetrieveApprovalBookingAlertParameters(HttpContext.Current.Session("HoCode"))
            Dim cnt As Integer = 0
            If dt.Rows.Count > 0 Then
                lsql = "   SELECT PT_NO, "
                lsql &= "         SAC_ALIAS, "
                lsql &= "         PTC_PTNAME, "
                lsql &= "         TBD_DATE, "
                lsql &= "         SRC_DESC, "
                lsql &= "         TBC_RESAPPROVSTATUS, "
                lsql &= "         TAB.TB_SLNO ,TAB.TBC_EMERGENCY"
                lsql &= "    FROM (SELECT THEATBOOK.*, "
                lsql &= "                 PATIENT.PTC_PTNAME, "
                lsql &= "                 (SELECT SURMAST.SRC_DESC "
                lsql &= "                    FROM SURMAST "
                lsql &= "                   WHERE SURMAST.SR_CODE = THEATBOOK.SR_CODE) "
                lsql &= "                    SRC_DESC, "
                lsql &= "                 (SELECT SALUTATION.SAC_ALIAS "
                lsql &= "                    FROM SALUTATION "
                lsql &= "                   WHERE SALUTATION.SA_CODE = PATIENT.SA_CODE) "
                lsql &= "                    SAC_ALIAS  "
                lsql &= "            FROM THEATBOOK, PATIENT "
                lsql &= "           WHERE     PATIENT.PT_NO = THEATBOOK.PT_NO "
                lsql &= "                 AND TBC_RESAPPROVSTATUS <> 'F' and nvl(THEATBOOK.TB_CANCEL,'N') <> 'Y' "
                lsql &= "                 AND TRUNC (TBD_DATE) >= trunc(SYSDATE) "
                ' Both sides are truncated to midnight, so the window counts days from today.
                ' Example: 36 hours gives trunc(SYSDATE) + 1.5, which admits bookings dated today
                ' or tomorrow (tomorrow's midnight lies within 1.5 days) but not the day after.
                lsql &= "                 AND TRUNC (TBD_DATE) <= trunc(SYSDATE) + (" & Val(dt.Rows(0).Item("MHN_PENDRESOURAPRVLHRS")) & " / 24)) TAB, "

                ' Joining the resource rows and grouping by booking collapses one row per resource
                ' back to one row per booking. The inner join with HAVING COUNT > 0 keeps only
                ' bookings that have at least one resource row.
                lsql &= "         THEATBOOKRESOURCESDETL "
                lsql &= "   WHERE TAB.TB_SLNO = THEATBOOKRESOURCESDETL.TB_SLNO "
                lsql &= "GROUP BY TAB.TB_SLNO, "
                lsql &= "         PT_NO, "
                lsql &= "         SAC_ALIAS, "
                lsql &= "         PTC_PTNAME, "
                lsql &= "         TBD_DATE, "
                lsql &= "         SRC_DESC, "
                lsql &= "         TBC_RESAPPROVSTATUS, TAB.TBC_EMERGENCY"
                lsql &= "  HAVING COUNT (THEATBOOKRESOURCESDETL.TB_SLNO) > 0 "
                oleDbcommand1.CommandText = lsql
                Using oleDbDataReader As OleDbDataReader = oleDbcommand1.ExecuteReader
                    dt1.Load(oleDbDataReader)
                End Using
                ' The connection is closed only on this path; Finally disposes it on every path.
                oleDbConnection.Close()

            End If

            Return dt1

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbcommand1.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

    Public Function GetPendingApprovalRequestsDetails(ByVal tbSlno As String) As DataTable
        ' Lists every resource row of one booking with a readable role, the resource's name and an
        ' approval label, to show what each booking still waits on.
        Dim appSettings As New AppSettings()
        Dim oleDbConnection As New OleDbConnection
        Dim oleDbcommand1 As New OleDbCommand
        Dim lsql = ""
        Dim dt As New DataTable
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbcommand1.Connection = oleDbConnection


            lsql = " SELECT TB_SLNO, "
            lsql &= "TBC_TYPE, "
            lsql &= "NVL (TBC_RESOURCETYPE, 'NONE') TBC_RESOURCETYPE, "
            ' ResType maps the type, and for surgeons and anaesthetists also the role code, to a
            ' label. A role code not listed, or a type outside the six, gives null because the
            ' CASE has no ELSE.
            lsql &= "CASE TBC_TYPE "
            lsql &= "WHEN 'SR' THEN "
            lsql &= "     CASE NVL (TBC_RESOURCETYPE, 'NONE') "
            lsql &= "     WHEN 'NONE' "
            lsql &= "     THEN 'None' "
            lsql &= "     WHEN 'CHEIFSURG' "
            lsql &= "     THEN 'Chief Surgeon' "
            lsql &= "     WHEN 'GUSTSURG' "
            lsql &= "     THEN 'Guest Surgeon' "
            lsql &= "     WHEN 'ASTSURG01' "
            lsql &= "     THEN 'Assistant Surgeon 1' "
            lsql &= "     WHEN 'ASTSURG02' "
            lsql &= "     THEN 'Assistant Surgeon 2' "
            lsql &= "     WHEN 'ASTSURG03' "
            lsql &= "     THEN 'Assistant Surgeon 3' "
            lsql &= "     END "
            lsql &= "  WHEN 'AN' THEN "
            lsql &= "      CASE NVL (TBC_RESOURCETYPE, 'NONE') "
            lsql &= "    WHEN 'NONE' "
            lsql &= "     THEN 'None' "
            lsql &= "     WHEN 'FIRSTANAS' "
            lsql &= "     THEN 'First Anaesthesiologist' "
            lsql &= "     WHEN 'SECONDANAS' "
            lsql &= "     THEN 'Second Anaesthesiologist' "
            lsql &= "     END "
            lsql &= "      WHEN 'CN' THEN "
            lsql &= "      'Circulatory Nurse' "
            lsql &= "       WHEN 'SN' THEN "
            lsql &= "      'Scrub Nurse' "
            lsql &= "     WHEN 'EQ' THEN "
            lsql &= "      'Equipment' "
            lsql &= "        WHEN 'OT' THEN "
            lsql &= "      'Other Staff' "
            lsql &= "  END ResType, "
            ' TypeName looks up the name in the table matching the type, using the same key
            ' columns as UpdateSurgeryApprovalMarking. Doctors are matched by DO_CODE and get a
            ' Dr. prefix, nurses by NR_SLNO, equipment by EQ_CODE and other staff by US_CODE, each
            ' title-cased with initcap.
            lsql &= "  CASE TBC_TYPE "
            lsql &= "WHEN 'SR' THEN "
            lsql &= "'Dr.'||(select initcap(doc_name) from doctor where DOCTOR.DO_CODE=theatbookresourcesdetl.DO_CODE) "
            lsql &= "  when 'AN' then "
            lsql &= "   'Dr.'||(select initcap(doc_name) from doctor where DOCTOR.DO_CODE=theatbookresourcesdetl.DO_CODE) "
            lsql &= "      when 'CN' then "
            lsql &= " (select initcap(NR_NAME) from   nurse where NURSE.NR_SLNO=THEATBOOKRESOURCESDETL.NR_SLNO) "
            lsql &= "       when 'SN' then "
            lsql &= "    (select initcap(NR_NAME) from   nurse where NURSE.NR_SLNO=THEATBOOKRESOURCESDETL.NR_SLNO) "
            lsql &= "     when 'EQ' then "
            lsql &= "    (select initcap(EQUIPMENTS.EQ_NAME) from EQUIPMENTS where EQUIPMENTS.EQ_CODE=THEATBOOKRESOURCESDETL.EQ_CODE) "
            lsql &= "        when 'OT' then "
            lsql &= "     (select initcap(USERS.USC_NAME) from Users where USERS.US_CODE =THEATBOOKRESOURCESDETL.US_CODE ) "
            lsql &= "  end TypeName, "
            ' Only 'N' shows as Not Approved; any other value, null included, shows as Approved.
            ' This matches the status recomputation, where only 'N' rows hold a booking back.
            lsql &= "   Decode(TBC_APPROVED,'N','Not Approved','Approved') Status "
            lsql &= "    FROM theatbookresourcesdetl where THEATBOOKRESOURCESDETL.TB_SLNO=? "
            oleDbcommand1.CommandText = lsql
            ' Trimmed like GetStatusInfoByTbSlno, but no hospital filter applies here, so the
            ' booking number alone selects the rows.
            oleDbcommand1.Parameters.AddWithValue("?", tbSlno.Trim)
            Using oleDbDataReader As OleDbDataReader = oleDbcommand1.ExecuteReader
                dt.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dt

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & _
                                        " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & _
                                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbcommand1.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

End Class
