' Records when an inpatient leaves a bed and comes back. Each shift is one master row in
' IPSHIFTPOSMST, and the locations it covers are detail rows in IPSHIFTPOSDET, which point to the
' active locations in IPSHIFTLOCATION. Every public method opens its own OleDb connection using
' the connection string from AppSettings, builds Oracle SQL text by concatenation, and disposes
' the command and connection in Finally. The write methods run every statement in one transaction:
' they commit and return True, or log, roll back and return False. CheckPatientIsOut finds an open
' shift and then fills the DTO through GetPatientShiftMastDto and GetPatientShiftDetlDto, which
' the save and update methods later consume.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Public Class NSPatientTrackingEntryDAL

    ''' <summary>
    ''' Doubles each single quote so a value stays inside a '...' literal, e.g. O'Neil becomes
    ''' O''Neil; Nothing becomes an empty string, so the literal is written as ''.
    ''' </summary>
    Private Shared Function QuoteSql(ByVal sValue As String) As String
        If sValue Is Nothing Then
            Return ""
        End If
        Return sValue.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Loads only locations whose SLC_STATUS is 'Y'; nvl turns a null status into 'N', so rows with
    ''' no status are left out. Callers read the aliased columns SlnSlno, SlnDesc and SlnAlias. If
    ''' nothing matches, the result is an empty table; if an error occurs, the result is Nothing.
    ''' </summary>
    Public Function GetIPShiftLocation() As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtPL As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtPL = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            sSql = " SELECT IPSHIFTLOCATION.SLN_SLNO as SlnSlno, "
            sSql += " IPSHIFTLOCATION.SLC_DESC as SlnDesc,"
            sSql += " IPSHIFTLOCATION.SLC_ALIAS as SlnAlias, "
            sSql += " IPSHIFTLOCATION.SLC_STATUS, "
            sSql += " IPSHIFTLOCATION.SLC_ENTDATE "

            sSql += "  FROM IPSHIFTLOCATION "
            sSql += "  WHERE nvl(SLC_STATUS,'N')='Y' "
            oDbCommand.CommandText = sSql
            ' The Using block closes the reader before Finally disposes the command and
            ' connection.
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtPL.Load(objDataReader)
            End Using
            Return dtPL
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler relies on
            ' running inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return in Try, so the connection is released on both the
            ' success path and the error path.
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Shift-out in one transaction: first close the newest open ('P') shift of the same IP_NO on
    ''' another bed, then allocate a new SMN_SLNO, insert the master row, and insert one detail row
    ''' per location. There is no As clause, so the Boolean result comes back typed as Object.
    ''' </summary>
    Public Function SavePatientShiftOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto)
        Dim objAppSettings As New AppSettings
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        Dim oDbTransaction As OleDbTransaction
        Try
            Dim sClinicalUser As String = objAppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            Dim sSql As String
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            ' Every later statement reuses oDbCommand and so runs inside this transaction; Commit
            ' and Rollback therefore cover all of them together.
            oDbTransaction = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oDbTransaction
            ' Sorting by SMD_ENTDATE DESC puts the most recent open shift on another bed in row 0.
            sSql = "SELECT SMN_SLNO,SMC_INOUTSTATUS FROM IPSHIFTPOSMST WHERE IP_NO='" & QuoteSql(_NsShiftDto.IpNo) & "' AND BD_CODE<>'" & QuoteSql(_NsShiftDto.BedCode) & "' AND SMC_INOUTSTATUS='P' ORDER BY SMD_ENTDATE DESC"
            oDbCommand.CommandText = sSql
            Dim dtMast As New DataTable
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtMast.Load(objDataReader)
            End Using
            If Not IsDBNull(dtMast) Then
                If dtMast.Rows.Count > 0 Then
                    ' Only that newest row is closed. It becomes 'A', with SMD_BEDCHANGED 'Y' and
                    ' SMD_INDATE set to now, so a patient moved from bed B1 to B2 stops counting
                    ' as out from B1. Older 'P' rows are left as they are.
                    If dtMast.Rows(0)("SMC_INOUTSTATUS") = "P" Then
                        sSql = "UPDATE IPSHIFTPOSMST SET SMC_INOUTSTATUS='A' , SMD_BEDCHANGED='Y',  "
                        ' The .NET pattern with invariant culture gives text such as 02:07:09 PM.
                        ' Oracle's 'hh:mi:ss am' mask reads it back, with mi for minutes and am
                        ' accepting either AM or PM.
                        sSql += " SMD_INDATE=to_date('" & Date.Now.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')"
                        sSql = sSql & " WHERE SMN_SLNO=" & dtMast.Rows(0)("SMN_SLNO") & " AND IP_NO='" & QuoteSql(_NsShiftDto.IpNo) & "'"
                        oDbCommand.CommandText = sSql
                        oDbCommand.ExecuteNonQuery()
                    End If
                End If
            End If
            With _NsShiftDto
                ' If the table is empty, MAX is null and NVL yields 1; otherwise a top value of 41
                ' gives 42. The number is read inside the transaction before the insert that uses
                ' it.
                sSql = "SELECT NVL(MAX(SMN_SLNO)+1,'1') FROM IPSHIFTPOSMST"

                oDbCommand.CommandText = sSql
                ' The scalar is stored on the DTO, so the detail inserts below and the caller both
                ' see the new shift number. The assignment converts the Object implicitly.
                .ShiftMastSlNo = oDbCommand.ExecuteScalar()
                sSql = " INSERT INTO IPSHIFTPOSMST (SMN_SLNO, "
                sSql += "                           IP_NO, "
                sSql += "                           BD_CODE, "
                sSql += "                           DO_CODE, "
                sSql += "                           SMD_OUTDATE, "
                sSql += "                           SMC_OUT, "
                sSql += "                           SMC_OUTREASON, "
                sSql += "                           SMC_INOUTSTATUS, "
                sSql += "                           SMD_ENTDATE, "
                sSql += "                           SMC_USCODE) "
                sSql += "     VALUES (" & .ShiftMastSlNo & ", "
                sSql += "             '" & QuoteSql(.IpNo) & "', "
                sSql += "             '" & QuoteSql(.BedCode) & "', "
                sSql += "             '" & QuoteSql(.DocCode) & "', "
                ' ShiftMastOutDate is formatted the same way as the in-date above, so Oracle
                ' parses it with the same mask.
                sSql += "             to_date('" & .ShiftMastOutDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                sSql += "             '" & QuoteSql(.ShiftMastOut) & "', "
                ' The reason is quoted with String.Replace directly rather than QuoteSql, so
                ' ShiftMastOutReason must not be Nothing. A Nothing here throws into Catch and
                ' rolls everything back.
                sSql += "             '" & .ShiftMastOutReason.Replace("'", "''") & "', "
                sSql += "             '" & QuoteSql(.ShiftMastInOutStatus) & "', "
                ' SMD_ENTDATE takes the database server's sysdate, while the out-date comes from
                ' the DTO.
                sSql += "             sysdate, "
                sSql += "             '" & QuoteSql(.UserCode) & "') "
            End With
            oDbCommand.CommandText = sSql
            oDbCommand.ExecuteNonQuery()

            ' SMN_CNT is taken from each entry's ShiftDetlCnt exactly as the caller set it. An
            ' empty list leaves a master row with no detail rows.
            For Each objShiftPostDetl As NSPatShiftPostDetl In _NsShiftDto.ShiftDetlList
                sSql = " INSERT INTO IPSHIFTPOSDET (SMN_SLNO, "
                sSql += "                           SMN_CNT, "
                sSql += "                           SLN_SLNO, "
                sSql += "                           SDD_ENTDATE, "
                sSql += "                           SDC_USCODE) "
                sSql += "     VALUES (" & _NsShiftDto.ShiftMastSlNo & " , "
                sSql += "             " & objShiftPostDetl.ShiftDetlCnt & ", "
                sSql += "             " & objShiftPostDetl.LocSlNo & ", "
                sSql += "             sysdate, "
                sSql += "             '" & QuoteSql(_NsShiftDto.UserCode) & "') "
                oDbCommand.CommandText = sSql
                oDbCommand.ExecuteNonQuery()
            Next
            ' Commit happens only after every insert succeeds. Any exception before this point
            ' also undoes the closing of the earlier shift.
            oDbTransaction.Commit()
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' If Open or BeginTransaction fails, oDbTransaction is still Nothing, so there is
            ' nothing to roll back.
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()
            Return False
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Edits an existing shift, identified by IpNo and ShiftMastSlNo. It rewrites the master's out
    ''' details, deletes detail rows for locations no longer in ShiftDetlList, then updates or
    ''' inserts a row for each listed location. All of this happens in one transaction.
    ''' </summary>
    Public Function UpdatePatientShiftOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto)
        Dim objAppSettings As New AppSettings
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        Dim oDbTransaction As OleDbTransaction
        Try

            Dim sClinicalUser As String = objAppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            Dim sSql As String
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            oDbTransaction = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            With _NsShiftDto
                sSql = " UPDATE IPSHIFTPOSMST "
                sSql += "   SET SMD_OUTDATE = to_date('" & .ShiftMastOutDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am'), "
                sSql += "       SMC_OUT ='" & QuoteSql(.ShiftMastOut) & "' , "
                sSql += "       SMC_OUTREASON = '" & .ShiftMastOutReason.Replace("'", "''") & "', "
                sSql += "       SMC_INOUTSTATUS = '" & QuoteSql(.ShiftMastInOutStatus) & "', "
                sSql += "       SMC_USCODE = '" & QuoteSql(.UserCode) & "' "
                sSql += " WHERE IP_NO='" & QuoteSql(.IpNo) & "'"
                ' SMN_SLNO is compared to a quoted value here; Oracle converts it implicitly for
                ' the comparison.
                sSql += " AND SMN_SLNO='" & .ShiftMastSlNo & "'"
            End With
            oDbCommand.CommandText = sSql
            oDbCommand.ExecuteNonQuery()
            ' Builds a comma list of the kept locations, e.g. locations 3 and 7 give "3,7,", and
            ' the trailing comma is removed below.
            Dim sLocslno As String = ""
            For Each objShiftPostDetl As NSPatShiftPostDetl In _NsShiftDto.ShiftDetlList
                sLocslno = sLocslno & objShiftPostDetl.LocSlNo & ","
            Next
            sSql = "DELETE FROM IPSHIFTPOSDET WHERE SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
            ' With an empty ShiftDetlList the string is "", so Remove(-1) throws. The method then
            ' rolls back and returns False, which means at least one location is required.
            sSql += " AND SLN_SLNO NOT IN (" & sLocslno.Remove(sLocslno.Length - 1) & ")"
            oDbCommand.CommandText = sSql
            oDbCommand.ExecuteNonQuery()
            For Each objShiftPostDetl As NSPatShiftPostDetl In _NsShiftDto.ShiftDetlList
                ' A count above zero means this location already has a detail row under the shift.
                sSql = "SELECT COUNT(*) FROM IPSHIFTPOSDET WHERE SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
                sSql += " AND SLN_SLNO =" & objShiftPostDetl.LocSlNo
                oDbCommand.CommandText = sSql
                Dim iCnt As Integer = oDbCommand.ExecuteScalar()
                If iCnt > 0 Then
                    ' The row is addressed by the entry's ShiftDetlCnt, not by location. The entry
                    ' must therefore carry the count of the existing row for this location, as
                    ' loaded by GetPatientShiftDetlDto.
                    sSql = " UPDATE IPSHIFTPOSDET "
                    sSql += "   SET SLN_SLNO =" & objShiftPostDetl.LocSlNo & ", SDC_USCODE = '" & QuoteSql(_NsShiftDto.UserCode) & "' "
                    sSql += " WHERE SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
                    sSql += " AND SMN_CNT=" & objShiftPostDetl.ShiftDetlCnt
                    oDbCommand.CommandText = sSql
                    oDbCommand.ExecuteNonQuery()
                Else
                    ' The counter runs per shift: existing counts 1 and 2 give 3, and no rows give
                    ' 1. The new count is written back into the caller's list entry.
                    sSql = "SELECT NVL(MAX(SMN_CNT)+1,'1') FROM IPSHIFTPOSDET WHERE  SMN_SLNO= " & _NsShiftDto.ShiftMastSlNo
                    oDbCommand.CommandText = sSql
                    objShiftPostDetl.ShiftDetlCnt = oDbCommand.ExecuteScalar()
                    sSql = " INSERT INTO IPSHIFTPOSDET (SMN_SLNO, "
                    sSql += "                           SMN_CNT, "
                    sSql += "                           SLN_SLNO, "
                    sSql += "                           SDD_ENTDATE, "
                    sSql += "                           SDC_USCODE) "
                    sSql += "     VALUES (" & _NsShiftDto.ShiftMastSlNo & " , "
                    sSql += "             " & objShiftPostDetl.ShiftDetlCnt & ", "
                    sSql += "             " & objShiftPostDetl.LocSlNo & ", "
                    sSql += "             sysdate, "
                    sSql += "             '" & QuoteSql(_NsShiftDto.UserCode) & "') "
                    oDbCommand.CommandText = sSql
                    oDbCommand.ExecuteNonQuery()
                End If
            Next
            oDbTransaction.Commit()
            Return True

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()
            Return False
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Shift-in: updates status, in-reason and in-date on the master row matched by SMN_SLNO alone.
    ''' SMC_INREASON is filled from ShiftMastOutReason, so the DTO's single reason field serves both
    ''' directions. Detail rows are not touched.
    ''' </summary>
    Public Function SavePatientShiftIn(ByVal _NsShiftDto As NSPatientTrackingEntryDto)
        Dim objAppSettings As New AppSettings
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        Dim oDbTransaction As OleDbTransaction
        Try

            Dim sClinicalUser As String = objAppSettings.GetClinicalUser()
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            Dim sSql As String
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            oDbTransaction = oDbConnection.BeginTransaction
            oDbCommand.Transaction = oDbTransaction

            With _NsShiftDto
                sSql = " UPDATE IPSHIFTPOSMST "
                sSql += " SET SMC_INOUTSTATUS = '" & QuoteSql(.ShiftMastInOutStatus) & "',SMC_INREASON='" & QuoteSql(.ShiftMastOutReason) & "',"
                ' VB names are case-insensitive, so shiftMastInDate binds to the DTO's in-date
                ' member. It is formatted for the same Oracle mask as the other dates.
                sSql += " SMD_INDATE = to_date('" & .shiftMastInDate.ToString("dd/MM/yyyy hh:mm:ss tt", Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am') "
                sSql += " WHERE SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
            End With
            oDbCommand.CommandText = sSql
            oDbCommand.ExecuteNonQuery()
            oDbTransaction.Commit()
            Return True
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            If oDbTransaction IsNot Nothing Then oDbTransaction.Rollback()
            Return False
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the latest master row for this IP_NO and bed. An open 'P' row returns the DTO
    ''' filled with that shift's master fields and locations. Any other status returns the caller's
    ''' DTO with status 'A'. No rows returns a new empty DTO, and an error returns Nothing.
    ''' </summary>
    Public Function CheckPatientIsOut(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As NSPatientTrackingEntryDto
        Dim objAppSettings As New AppSettings
        Dim dtTeam As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtTeam = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' nvl makes a null status read as 'A', so a row with no status counts as not out.
            sSql = "SELECT nvl(SMC_INOUTSTATUS,'A') as InOut,SMN_SLNO,IP_NO,BD_CODE FROM IPSHIFTPOSMST"
            sSql = sSql & " WHERE IP_NO='" & QuoteSql(_NsShiftDto.IpNo) & "'"
            sSql = sSql & " AND BD_CODE='" & QuoteSql(_NsShiftDto.BedCode) & "'"
            sSql = sSql & " ORDER BY SMD_ENTDATE DESC"
            oDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtTeam.Load(objDataReader)
            End Using
            If dtTeam.Rows.Count > 0 Then
                Dim InOutstatus As String
                ' Only the newest row decides; Trim strips any padding from the status column
                ' before the comparison.
                InOutstatus = dtTeam.Rows(0)("InOut").ToString.Trim
                If InOutstatus = "P" Then
                    With _NsShiftDto
                        ' The status is set to 'P' before the call below, so
                        ' GetPatientShiftMastDto filters on the same shift number, IP, bed and 'P'
                        ' status and finds this row.
                        .ShiftMastInOutStatus = InOutstatus
                        .ShiftMastSlNo = dtTeam.Rows(0)("SMN_SLNO")
                        .IpNo = dtTeam.Rows(0)("IP_NO")
                        .BedCode = dtTeam.Rows(0)("BD_CODE")
                    End With
                    ' Either helper returns Nothing on error, and that Nothing is passed straight
                    ' back to the caller. GetPatientShiftDetlDto appends to ShiftDetlList rather
                    ' than replacing it.
                    _NsShiftDto = GetPatientShiftMastDto(_NsShiftDto)
                    _NsShiftDto = GetPatientShiftDetlDto(_NsShiftDto)
                    Return _NsShiftDto
                End If
                _NsShiftDto.ShiftMastInOutStatus = "A"
                Return _NsShiftDto
            Else
                Return New NSPatientTrackingEntryDto
            End If
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the shift master rows as a table, joined to BED and DOCTOR. Because these are inner
    ''' joins, a shift whose bed or doctor code has no match is left out. Filters apply only when
    ''' ShiftMastSlNo is above zero or IpNo is non-empty. Rows are ordered by out-date, oldest
    ''' first.
    ''' </summary>
    Public Function GetDtPatientShiftMast(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtTeam As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtTeam = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            sSql = " SELECT IPSHIFTPOSMST.SMN_SLNO as SMSlno, "
            sSql += "       IPSHIFTPOSMST.IP_NO as IpNo, "
            sSql += "       IPSHIFTPOSMST.BD_CODE as BdCode, "
            sSql += "       BED.BDC_NO as BdNo, "
            sSql += "       IPSHIFTPOSMST.DO_CODE as DoCode, "
            sSql += "       DOCTOR.DOC_NAME as DocName, "
            sSql += "       to_char(IPSHIFTPOSMST.SMD_OUTDATE,'dd/MM/yyyy hh:mi:ss am') as SMOutDate, "
            sSql += "       IPSHIFTPOSMST.SMC_OUT as SMOut, "
            sSql += "       IPSHIFTPOSMST.SMC_OUTREASON as SMOutReason, "
            sSql += "       IPSHIFTPOSMST.SMC_INOUTSTATUS as SMInOutStatus, "
            ' SMIndate is a single space, not null, while the patient has not come back.
            sSql += "       nvl(to_char(IPSHIFTPOSMST.SMD_INDATE,'dd/MM/yyyy hh:mi:ss am'),' ') as SMIndate, "
            sSql += "       IPSHIFTPOSMST.SMD_BEDCHANGED as SMbedChanged "

            sSql += " FROM IPSHIFTPOSMST, DOCTOR, BED "
            sSql += " WHERE (IPSHIFTPOSMST.BD_CODE = BED.BD_CODE) "
            sSql += " AND (IPSHIFTPOSMST.DO_CODE = DOCTOR.DO_CODE) "

            If _NsShiftDto.ShiftMastSlNo > 0 Then
                sSql += " AND IPSHIFTPOSMST.SMN_SLNO = " & _NsShiftDto.ShiftMastSlNo
            End If
            If Not String.IsNullOrEmpty(_NsShiftDto.IpNo) Then
                sSql += " AND IPSHIFTPOSMST.IP_NO = '" & QuoteSql(_NsShiftDto.IpNo.Trim()) & "'"
            End If

            sSql += " ORDER BY SMD_OUTDATE"
            oDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtTeam.Load(objDataReader)
            End Using
            Return dtTeam
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the locations of a shift together with their descriptions. When ShiftMastSlNo is 0
    ''' or less, no filter applies and detail rows of all shifts are returned. There is no ORDER BY,
    ''' so row order is left to the database.
    ''' </summary>
    Public Function GetDtPatientShiftDetl(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtTeam As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtTeam = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            sSql = " SELECT IPSHIFTPOSDET.SMN_SLNO as SMSlno, "
            sSql += "       IPSHIFTPOSDET.SMN_CNT as SDCnt, "
            sSql += "       IPSHIFTPOSDET.SLN_SLNO as LocSlNo, "
            sSql += "       IPSHIFTLOCATION.SLC_DESC as SDLocDesc, "
            sSql += "       IPSHIFTPOSDET.SDC_CHECKIN as SDCheckIn, "
            sSql += "       to_char(IPSHIFTPOSDET.SDD_ENTDATE,'dd/MM/yyyy hh:mi:ss am') as SDEntrDate "
            sSql += "  FROM IPSHIFTPOSDET, IPSHIFTLOCATION "
            sSql += " WHERE (IPSHIFTPOSDET.SLN_SLNO = IPSHIFTLOCATION.SLN_SLNO) "
            If _NsShiftDto.ShiftMastSlNo > 0 Then
                sSql += "  AND IPSHIFTPOSDET.SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
            End If
            oDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtTeam.Load(objDataReader)
            End Using
            Return dtTeam
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fills the DTO's out-date, out flag and out-reason from the first master row that matches
    ''' whichever of shift number, IP, bed and status are set. If no row matches, Rows(0) throws and
    ''' the method returns Nothing.
    ''' </summary>
    Public Function GetPatientShiftMastDto(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As NSPatientTrackingEntryDto
        Dim objAppSettings As New AppSettings
        Dim dtTeam As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtTeam = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            sSql = " SELECT IPSHIFTPOSMST.SMN_SLNO as SMSlno, "
            sSql += "       IPSHIFTPOSMST.IP_NO as IpNo, "
            sSql += "       IPSHIFTPOSMST.BD_CODE as BdCode, "
            sSql += "       BED.BDC_NO as BdNo, "
            sSql += "       IPSHIFTPOSMST.DO_CODE as DoCode, "
            sSql += "       DOCTOR.DOC_NAME as DocName, "
            sSql += "       to_char(IPSHIFTPOSMST.SMD_OUTDATE,'dd/MM/yyyy hh:mi:ss am') as SMOutDate, "
            sSql += "       IPSHIFTPOSMST.SMC_OUT as SMOut, "
            sSql += "       IPSHIFTPOSMST.SMC_OUTREASON as SMOutReason, "
            sSql += "       IPSHIFTPOSMST.SMC_INOUTSTATUS as SMInOutStatus, "
            sSql += "       nvl(to_char(IPSHIFTPOSMST.SMD_INDATE,'dd/MM/yyyy hh:mi:ss am'),' ') as SMIndate, "
            sSql += "       IPSHIFTPOSMST.SMD_BEDCHANGED as SMbedChanged "
            sSql += " FROM IPSHIFTPOSMST, DOCTOR, BED "
            sSql += " WHERE (IPSHIFTPOSMST.BD_CODE = BED.BD_CODE) "
            sSql += " AND (IPSHIFTPOSMST.DO_CODE = DOCTOR.DO_CODE) "

            If _NsShiftDto.ShiftMastSlNo > 0 Then
                sSql += " AND IPSHIFTPOSMST.SMN_SLNO = " & _NsShiftDto.ShiftMastSlNo
            End If
            If Not String.IsNullOrEmpty(_NsShiftDto.IpNo) Then
                sSql += " AND IPSHIFTPOSMST.IP_NO = '" & QuoteSql(_NsShiftDto.IpNo) & "'"
            End If
            If Not String.IsNullOrEmpty(_NsShiftDto.BedCode) Then
                sSql += " AND IPSHIFTPOSMST.BD_CODE = '" & QuoteSql(_NsShiftDto.BedCode) & "'"
            End If
            If Not String.IsNullOrEmpty(_NsShiftDto.ShiftMastInOutStatus) Then
                sSql += " AND IPSHIFTPOSMST.SMC_INOUTSTATUS = '" & QuoteSql(_NsShiftDto.ShiftMastInOutStatus) & "'"
            End If
            oDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtTeam.Load(objDataReader)
            End Using
            With _NsShiftDto
                ' The property is passed ByRef, so VB copies the parsed value back into
                ' ShiftMastOutDate. The to_char text is in the same 12-hour am/pm form that the
                ' format string expects.
                ConvertToDate(dtTeam.Rows(0)("SMOutDate").ToString(), .ShiftMastOutDate, "dd/MM/yyyy hh:mm:ss tt")
                .ShiftMastOut = dtTeam.Rows(0)("SMOut")
                ' A null reason leaves the DTO's existing ShiftMastOutReason unchanged.
                If Not IsDBNull(dtTeam.Rows(0)("SMOutReason")) Then
                    .ShiftMastOutReason = dtTeam.Rows(0)("SMOutReason")
                End If
            End With
            Return _NsShiftDto
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the same detail query as GetDtPatientShiftDetl and appends one NSPatShiftPostDetl per
    ''' row, carrying its count, location and entry date. It adds to whatever ShiftDetlList already
    ''' holds.
    ''' </summary>
    Public Function GetPatientShiftDetlDto(ByVal _NsShiftDto As NSPatientTrackingEntryDto) As NSPatientTrackingEntryDto
        Dim objAppSettings As New AppSettings
        Dim dtTeam As DataTable
        Dim oDbCommand As New OleDbCommand
        Dim oDbConnection As New OleDbConnection
        dtTeam = New DataTable
        Dim sSql As String = ""
        Try
            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            sSql = " SELECT IPSHIFTPOSDET.SMN_SLNO as SMSlno, "
            sSql += "       IPSHIFTPOSDET.SMN_CNT as SDCnt, "
            sSql += "       IPSHIFTPOSDET.SLN_SLNO as LocSlNo, "
            sSql += "       IPSHIFTLOCATION.SLC_DESC as SDLocDesc, "
            sSql += "       IPSHIFTPOSDET.SDC_CHECKIN as SDCheckIn, "
            sSql += "       to_char(IPSHIFTPOSDET.SDD_ENTDATE,'dd/MM/yyyy hh:mi:ss am') as SDEntrDate "
            sSql += "  FROM IPSHIFTPOSDET, IPSHIFTLOCATION "
            sSql += " WHERE (IPSHIFTPOSDET.SLN_SLNO = IPSHIFTLOCATION.SLN_SLNO) "
            If _NsShiftDto.ShiftMastSlNo > 0 Then
                sSql += "  AND IPSHIFTPOSDET.SMN_SLNO=" & _NsShiftDto.ShiftMastSlNo
            End If
            oDbCommand.CommandText = sSql
            Using objDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
                dtTeam.Load(objDataReader)
            End Using
            For Each objDR As DataRow In dtTeam.Rows
                Dim objPostDetl As New NSPatShiftPostDetl
                ' The numeric columns are converted to Int64 for the count and location fields.
                objPostDetl.ShiftDetlCnt = Convert.ToInt64(objDR("SDCnt"))
                objPostDetl.LocSlNo = Convert.ToInt64(objDR("LocSlNo"))
                ConvertToDate(objDR("SDEntrDate").ToString(), objPostDetl.ShiftDetlEntDate, "dd/MM/yyyy hh:mm:ss tt")
                _NsShiftDto.ShiftDetlList.Add(objPostDetl)
            Next
            Return _NsShiftDto
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Pads a one-digit day or month with a leading zero, turns dashes into slashes, then parses
    ''' exactly with sDateFormat under invariant culture. For example, day 5 and month 3 become 05
    ''' and 03. The time part has no slashes, so it stays in the third piece together with the year.
    ''' Input with fewer than three pieces throws and returns False.
    ''' </summary>
    Public Function ConvertToDate(ByVal sDate As String, ByRef dReturnDate As Date, Optional ByVal sDateFormat As String = "dd/MM/yyyy") As Boolean
        ' if error return as false
        Dim sDateTime() As String
        Try
            sDate = sDate.Replace("-", "/")
            sDateTime = sDate.Split("/")
            If sDateTime(0).Length = 1 Then
                sDate = "0" & sDateTime(0) & "/"
            Else
                sDate = sDateTime(0) & "/"
            End If
            If sDateTime(1).Length = 1 Then
                sDate = sDate & "0" & sDateTime(1) & "/"
            Else
                sDate = sDate & sDateTime(1) & "/"
            End If
            sDate = sDate & sDateTime(2)
            ' Callers reading database text pass "dd/MM/yyyy hh:mm:ss tt"; the default format
            ' expects a date alone. If parsing fails, TryParseExact sets dReturnDate to its
            ' minimum value.
            If Date.TryParseExact(sDate, sDateFormat, Globalization.CultureInfo.InvariantCulture, Globalization.DateTimeStyles.AdjustToUniversal, dReturnDate) Then
                Return True
            Else
                Return False
            End If
        Catch ex As Exception
            Return False
        End Try
    End Function
End Class
