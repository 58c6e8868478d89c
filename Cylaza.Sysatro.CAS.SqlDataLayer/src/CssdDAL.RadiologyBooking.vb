' Saves radiology bookings, checks a proposed slot against existing bookings, equipment blocks and
' break times, and lists equipment blocks. SaveRadiologyBooking does an insert or an update, then
' links the booking to a procedure request row, all in one transaction, and sends an SMS only
' after the commit. It writes the new serial number back into the DTO, so later steps and the
' caller see it. CheckRadiologyTimeDuplication runs six COUNT queries and turns their results into
' a code from 0 to 6. Each method opens and disposes its own connection and shares no state with
' the others.
Imports System.Data.SqlClient
Partial Public Class CssdDAL

    ''' <summary>
    ''' Returns True after a commit and False after a rollback. The connection is opened and the
    ''' transaction started before the Try, so a failure there reaches the caller as an exception
    ''' and is not logged.
    ''' </summary>
    Public Function SaveRadiologyBooking(ByVal RadDto As Cylaza.Sysatro.CAS.Core.RadiologyDTO) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conSQL As New OleDb.OleDbConnection
        Dim cmdSQL As New OleDb.OleDbCommand
        Dim IpNo As Object
        Dim sqlTransaction As OleDb.OleDbTransaction
        Dim sqlInsertCmd As String = ""
        Dim sqlRADParameterCmd As String = ""
        conSQL.ConnectionString = objAppSettings.GetConnectionString
        conSQL.Open()
        cmdSQL.Connection = conSQL
        sqlTransaction = conSQL.BeginTransaction
        cmdSQL.Transaction = sqlTransaction
        Try
            ' Only "E" selects the update path. Any other value, including an empty string,
            ' inserts a new booking.
            If RadDto.EditMode <> "E" Then
                ' The exclusive lock lasts until commit or rollback. No other session can insert
                ' between reading MAX and writing the row, so two bookings never get the same
                ' number. For example, an empty table gives 1 through NVL, and a highest BK_SLNO
                ' of 41 gives 42.
                cmdSQL.CommandText = "LOCK TABLE RADIOLOGYBOOKING IN EXCLUSIVE MODE"
                cmdSQL.ExecuteNonQuery()
                sqlInsertCmd = "SELECT NVL (MAX (BK_SLNO) + 1, 1) AS MAXSLNO FROM RADIOLOGYBOOKING"
                cmdSQL.CommandText = sqlInsertCmd
                ' The serial goes into the DTO before the INSERT is built. The INSERT writes it as
                ' a literal, and the request-linking update later binds it.
                RadDto.BK_SlNo = cmdSQL.ExecuteScalar
                sqlInsertCmd = "SELECT FIND_ADMIT_IPNO(?,?) FROM DUAL"
                cmdSQL.CommandText = sqlInsertCmd
                ' A Nothing patient number or session hospital code is sent as an empty string.
                cmdSQL.Parameters.AddWithValue("?", If(RadDto.PatientNo, ""))
                cmdSQL.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
                ' The function is run twice, once to test for a database null and once to take the
                ' value. A null result becomes an empty string.
                IpNo = If(IsDBNull(cmdSQL.ExecuteScalar), "", cmdSQL.ExecuteScalar)
                ' The INSERT binds its own placeholders by position from the first one, so the
                ' lookup's two parameters must be removed first.
                cmdSQL.Parameters.Clear()
                With RadDto
                    sqlInsertCmd = "INSERT INTO RADIOLOGYBOOKING ("
                    sqlInsertCmd = sqlInsertCmd + " BK_SLNO,EQ_CODE,EQ_TYPE_CODE, "
                    sqlInsertCmd = sqlInsertCmd + " REF_DOCODE,RD_CODE,PTC_NAME, "
                    sqlInsertCmd = sqlInsertCmd + " PT_NO,PTC_ADD1,PTC_ADD2, "
                    sqlInsertCmd = sqlInsertCmd + " PTC_MOBILE,PTC_EMAIL,PTC_SEX, "
                    sqlInsertCmd = sqlInsertCmd + " PTC_PREFIX,PTC_DOB,PTN_DAYAGE, "
                    sqlInsertCmd = sqlInsertCmd + " PTN_MONTHAGE,PTN_YEARAGE,REMARKS, "
                    sqlInsertCmd = sqlInsertCmd + " RD_NOTES,BOOK_DATE,BOOK_FRMTIME, "
                    sqlInsertCmd = sqlInsertCmd + " BOOK_TOTIME, BOOK_STATUS,RH_CODE, "
                    sqlInsertCmd = sqlInsertCmd + " PD_CODE,ENT_DATE,US_CODE,ADV_EDDATE, "
                    sqlInsertCmd = sqlInsertCmd + " DOD_EDDATE,DO_CODE,BC_CODE,OU_CODE, "
                    sqlInsertCmd = sqlInsertCmd + " PROC_REQ,REF_APPMT,PTC_CONFIRM,CONFIRMREMARKS, "
                    sqlInsertCmd = sqlInsertCmd + " BOOK_CANCEL,SA_CODE,IP_NO,RBN_ORALCHARGE, "
                    sqlInsertCmd = sqlInsertCmd + " RBN_IVCHARGE,BMC_MHCODE,RDN_TOKEN,RBC_PRIORITY "
                    sqlInsertCmd = sqlInsertCmd + "  )"
                    sqlInsertCmd = sqlInsertCmd + " VALUES ("
                    ' Each piece of the VALUES text is followed by the AddWithValue calls for its
                    ' placeholders, in the same order. The 25 placeholders and 25 parameters must
                    ' stay paired, and the pieces must line up with the 44-column list above.
                    sqlInsertCmd = sqlInsertCmd + "" & .BK_SlNo & ",?,?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.EquipmentCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.EquipmentTypeCode, ""))
                    ' The literal '' fills RD_CODE, so this second placeholder binds PTC_NAME.
                    sqlInsertCmd = sqlInsertCmd + "?,'',?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.RefDoctorCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.PatientName, ""))
                    sqlInsertCmd = sqlInsertCmd + "?,?,?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.Address1, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.Address2, ""))
                    sqlInsertCmd = sqlInsertCmd + "?,?,?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.Mobile, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.Email, ""))
                    cmdSQL.Parameters.AddWithValue("?", CStr(.Gender))
                    ' DayAge and the age values after it are joined into the text as literals, not
                    ' bound. DOB uses the invariant culture, so its text matches the 'dd/MM/yyyy'
                    ' mask.
                    sqlInsertCmd = sqlInsertCmd + "?,TO_DATE('" & .DOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy')," & .DayAge & ", "
                    cmdSQL.Parameters.AddWithValue("?", If(.Salutation, ""))
                    sqlInsertCmd = sqlInsertCmd + "" & .MonthAge & "," & .YearAge & ",?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.Remarks, ""))
                    ' The leading '' fills RD_NOTES. The from time uses a 12-hour clock with a
                    ' marker, so 14:05 becomes "02:05:00 PM", which the HH12 and AM mask reads
                    ' back as 14:05.
                    sqlInsertCmd = sqlInsertCmd + "'',TO_DATE('" & .BookDate.ToString("dd/MM/yyyy") & "','dd/MM/yyyy'),TO_DATE('" & .FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), "
                    ' The '' after the to time fills BOOK_STATUS, and the placeholder then binds
                    ' RH_CODE.
                    sqlInsertCmd = sqlInsertCmd + "TO_DATE('" & .ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yy HH12:MI:SS AM'),'',?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.RefHospCode, ""))
                    ' ENT_DATE, ADV_EDDATE and, on the next line, DOD_EDDATE all take the database
                    ' clock. Only the procedure, user and doctor codes are bound here.
                    sqlInsertCmd = sqlInsertCmd + "?,SYSDATE,?,SYSDATE, "
                    cmdSQL.Parameters.AddWithValue("?", If(.ProcCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.UserCode, ""))
                    sqlInsertCmd = sqlInsertCmd + "SYSDATE,?,?,?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.DoCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.BillCounterCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", If(.OutletCode, ""))
                    ' PROC_REQ and BOOK_CANCEL start as 'N'. The duplication checks count only
                    ' bookings with BOOK_CANCEL='N', so a new booking blocks its slot at once.
                    sqlInsertCmd = sqlInsertCmd + "'N',?,?,?,'N', "
                    cmdSQL.Parameters.AddWithValue("?", If(.Reference, ""))
                    cmdSQL.Parameters.AddWithValue("?", CStr(.PTC_CONFIRM))
                    cmdSQL.Parameters.AddWithValue("?", If(.ConfirmationRemarks, ""))
                    sqlInsertCmd = sqlInsertCmd + "?,?," & .OralChanrge & "," & .IVCharge & ", "
                    cmdSQL.Parameters.AddWithValue("?", If(.SalutationCode, ""))
                    cmdSQL.Parameters.AddWithValue("?", IpNo)
                    ' Val reads only the leading digits of the token, so "12A" is stored as 12 and
                    ' an empty token as 0.
                    sqlInsertCmd = sqlInsertCmd + "?," & Val(.RadToken) & ",?)"
                    cmdSQL.Parameters.AddWithValue("?", If(.MultiHospitalCode, ""))
                    ' An empty priority is stored as NULL, not as an empty string.
                    cmdSQL.Parameters.AddWithValue("?", IIf(.Priority <> "", .Priority, DBNull.Value))
                End With
            Else
                sqlInsertCmd = "SELECT FIND_ADMIT_IPNO(?,?) FROM DUAL"
                cmdSQL.CommandText = sqlInsertCmd
                cmdSQL.Parameters.AddWithValue("?", If(RadDto.PatientNo, ""))
                cmdSQL.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))
                IpNo = If(IsDBNull(cmdSQL.ExecuteScalar), "", cmdSQL.ExecuteScalar)
                cmdSQL.Parameters.Clear()
                With RadDto
                    ' The update changes only the fields listed here, plus EDIT_DATE. Patient
                    ' name, address, equipment, booking date and hospital codes stay as they were
                    ' inserted.
                    sqlInsertCmd = "UPDATE RADIOLOGYBOOKING SET "
                    sqlInsertCmd = sqlInsertCmd + " REF_DOCODE=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.RefDoctorCode, ""))
                    sqlInsertCmd = sqlInsertCmd + " PTC_MOBILE=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.Mobile, ""))
                    sqlInsertCmd = sqlInsertCmd + " PTC_EMAIL = ?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.Email, ""))
                    sqlInsertCmd = sqlInsertCmd + " PTC_SEX = ?,"
                    cmdSQL.Parameters.AddWithValue("?", CStr(.Gender))
                    sqlInsertCmd = sqlInsertCmd + " PTC_DOB=TO_DATE('" & .DOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"

                    sqlInsertCmd = sqlInsertCmd + " PTN_DAYAGE = " & .DayAge & ","
                    sqlInsertCmd = sqlInsertCmd + " PTN_MONTHAGE = " & .MonthAge & ","
                    sqlInsertCmd = sqlInsertCmd + " PTN_YEARAGE = " & .YearAge & ","

                    sqlInsertCmd = sqlInsertCmd + " REMARKS=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.Remarks, ""))
                    sqlInsertCmd = sqlInsertCmd + " BOOK_FRMTIME=TO_DATE('" & .FromTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    sqlInsertCmd = sqlInsertCmd + " BOOK_TOTIME=TO_DATE('" & .ToTime.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'),"
                    sqlInsertCmd = sqlInsertCmd + " PTC_CONFIRM=?,"
                    cmdSQL.Parameters.AddWithValue("?", CStr(.PTC_CONFIRM))

                    sqlInsertCmd = sqlInsertCmd + " PD_CODE=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.ProcCode, ""))
                    sqlInsertCmd = sqlInsertCmd + " DO_CODE=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.DoCode, ""))
                    sqlInsertCmd = sqlInsertCmd + " REF_APPMT=?,"
                    cmdSQL.Parameters.AddWithValue("?", If(.Reference, ""))
                    sqlInsertCmd = sqlInsertCmd + " CONFIRMREMARKS=?, "
                    cmdSQL.Parameters.AddWithValue("?", If(.ConfirmationRemarks, ""))
                    sqlInsertCmd = sqlInsertCmd + " EDIT_DATE=SYSDATE, "
                    sqlInsertCmd = sqlInsertCmd + " RBN_ORALCHARGE=" & .OralChanrge & ", "
                    sqlInsertCmd = sqlInsertCmd + " RBN_IVCHARGE=" & .IVCharge & ", "
                    sqlInsertCmd = sqlInsertCmd + " RDN_TOKEN=? "
                    cmdSQL.Parameters.AddWithValue("?", .RadToken)
                    sqlInsertCmd = sqlInsertCmd + " WHERE "
                    sqlInsertCmd = sqlInsertCmd + " BK_SLNO=? "
                    cmdSQL.Parameters.AddWithValue("?", .BK_SlNo)
                    ' In Visual Basic a Nothing patient number compares equal to "", so the row is
                    ' matched by serial number alone. Otherwise the patient must match too, and a
                    ' mismatch updates no row. The row count is not checked, so the save still
                    ' commits and returns True.
                    If .PatientNo <> "" Then
                        sqlInsertCmd = sqlInsertCmd + "AND PT_NO=?"
                        cmdSQL.Parameters.AddWithValue("?", .PatientNo)
                    End If
                End With
            End If
            cmdSQL.CommandText = sqlInsertCmd
            cmdSQL.ExecuteNonQuery()
            ' A Nothing SerialNo or ProcCode fails on Trim here, which rolls back the booking as
            ' well. An empty serial skips the linking step.
            If RadDto.SerialNo.Trim.Length > 0 Then
                ' "Y" stores the booking number on the INSPROCREQDETL row. Any other value uses
                ' the PATPROCDREQDET row. Both rows are found by request serial and procedure
                ' code.
                If RadDto.Insindication = "Y" Then
                    sqlInsertCmd = "update INSPROCREQDETL set RAD_BKSLNO =? where  PR_SLNO=?  and PD_CODE=?"
                    cmdSQL.Parameters.Clear()
                    cmdSQL.Parameters.AddWithValue("?", RadDto.BK_SlNo)
                    cmdSQL.Parameters.AddWithValue("?", RadDto.SerialNo.Trim)
                    cmdSQL.Parameters.AddWithValue("?", RadDto.ProcCode.Trim)
                    cmdSQL.CommandText = sqlInsertCmd
                    cmdSQL.ExecuteNonQuery()
                Else
                    sqlInsertCmd = "update PATPROCDREQDET set RAD_BKSLNO =? where  PR_SLNO=? and PD_CODE=?"
                    cmdSQL.Parameters.Clear()
                    cmdSQL.Parameters.AddWithValue("?", RadDto.BK_SlNo)
                    cmdSQL.Parameters.AddWithValue("?", RadDto.SerialNo.Trim)
                    cmdSQL.Parameters.AddWithValue("?", RadDto.ProcCode.Trim)
                    cmdSQL.CommandText = sqlInsertCmd
                    cmdSQL.ExecuteNonQuery()
                End If
            End If


            sqlTransaction.Commit()
            conSQL.Close()
            ' The SMS goes out only for new bookings that have a mobile number. It is sent after
            ' the commit and close, so the booking is already saved.
            If RadDto.EditMode <> "E" AndAlso RadDto.Mobile <> "" Then
                Me.CheckAndSendSMSOnBooking(RadDto.Mobile, RadDto.PatientName, RadDto.BookDate.ToString("dd/MM/yyyy"), RadDto.FromTime.ToString("hh:mm tt", System.Globalization.CultureInfo.InvariantCulture), RadDto.ProcCode, RadDto.DoCode, RadDto.MultiHospitalCode)
            End If
            Return True
        Catch ex As Exception
            sqlTransaction.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmdSQL.Dispose()
            conSQL.Dispose()

        End Try


    End Function
    ''' <summary>
    ''' Returns 0 when the slot is free. Otherwise it returns a code for the first kind of clash
    ''' found. Every probe narrows the slot by one second at each end, FrmTime+1s and ToTime-1s,
    ''' because BETWEEN is inclusive. This lets back-to-back slots touch: with an existing
    ''' 10:00–10:30 booking, a new 10:30–11:00 slot probes 10:30:01 and 10:59:59, and neither falls
    ''' inside.
    ''' </summary>
    Public Function CheckRadiologyTimeDuplication(ByVal EQ_Code As String, ByVal FrmTime As Date, ByVal ToTime As Date, Optional ByVal EQType_Code As String = "", Optional ByVal EditMode As String = "") As Integer
        Dim objAppSettings As New AppSettings
        Dim conSQL As New OleDb.OleDbConnection
        Dim cmdSQL As New OleDb.OleDbCommand
        Dim bookcount As Integer
        Dim Eq_blockcount As Object
        Dim daycount As Object
        Dim Eq_blockdaycount As Object
        Dim Eq_daycount As Object
        Dim Eq_blockDfaycount As Object
        conSQL.ConnectionString = objAppSettings.GetConnectionString
        conSQL.Open()
        cmdSQL.Connection = conSQL
        Dim SQLCmd As String = ""
        Try
            bookcount = 0
            ' Only when EditMode is empty does this check look for a booking that covers the new
            ' start or lies inside the new slot. In edit mode bookcount stays 0, so a booking hit
            ' can only give code 2.
            If EditMode = "" Then
                SQLCmd = "SELECT COUNT (*) "
                SQLCmd = SQLCmd + " FROM RADIOLOGYBOOKING "
                SQLCmd = SQLCmd + " WHERE (TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
                SQLCmd = SQLCmd + "  AND BOOK_TOTIME "
                ' The second condition finds an existing booking that lies fully inside the new
                ' slot, which neither endpoint probe alone would catch.
                SQLCmd = SQLCmd + "  OR BOOK_FRMTIME BETWEEN TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') AND TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM')) "
                SQLCmd = SQLCmd + "AND EQ_CODE = ? AND BOOK_CANCEL='N'"
                cmdSQL.Parameters.Clear()
                cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
                cmdSQL.CommandText = SQLCmd
                bookcount = cmdSQL.ExecuteScalar

            End If
            ' Counts uncancelled bookings on this equipment that cover the probe just before the
            ' new end time. This runs in both modes.
            SQLCmd = "SELECT COUNT (*) "
            SQLCmd = SQLCmd + " FROM RADIOLOGYBOOKING "
            SQLCmd = SQLCmd + " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN BOOK_FRMTIME "
            SQLCmd = SQLCmd + "  AND BOOK_TOTIME "
            SQLCmd = SQLCmd + "AND EQ_CODE = ? AND BOOK_CANCEL='N'"
            cmdSQL.Parameters.Clear()
            cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
            cmdSQL.CommandText = SQLCmd
            daycount = cmdSQL.ExecuteScalar

            ' The next two queries repeat the start and end probes against uncancelled equipment
            ' blocks instead of bookings.
            SQLCmd = "SELECT COUNT (*) "
            SQLCmd = SQLCmd + " FROM EQUIPMENTBLOCK "
            SQLCmd = SQLCmd + " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            SQLCmd = SQLCmd + "  AND EQ_BLOCKTOTIME "
            SQLCmd = SQLCmd + "AND EQ_CODE = ? AND BLOCK_CANCEL='N'"
            cmdSQL.Parameters.Clear()
            cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
            cmdSQL.CommandText = SQLCmd
            Eq_blockcount = cmdSQL.ExecuteScalar


            SQLCmd = "SELECT COUNT (*) "
            SQLCmd = SQLCmd + " FROM EQUIPMENTBLOCK "
            SQLCmd = SQLCmd + " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN EQ_BLOCKFROMTIME "
            SQLCmd = SQLCmd + "  AND EQ_BLOCKTOTIME "
            SQLCmd = SQLCmd + "AND EQ_CODE = ? AND BLOCK_CANCEL='N' "
            cmdSQL.Parameters.Clear()
            cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
            cmdSQL.CommandText = SQLCmd
            Eq_blockdaycount = cmdSQL.ExecuteScalar

            ' The last two probes test the start and end against the equipment's own
            ' SCH_BREAK_FROM to SCH_BREAK_TO window.
            SQLCmd = " SELECT COUNT (*)  "
            SQLCmd = SQLCmd + " FROM EQUIPMENTS  "
            SQLCmd = SQLCmd + " WHERE TO_DATE ('" & FrmTime.AddSeconds(1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            SQLCmd = SQLCmd + "  AND SCH_BREAK_TO  "
            SQLCmd = SQLCmd + "AND EQ_CODE = ?"
            cmdSQL.Parameters.Clear()
            cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
            cmdSQL.CommandText = SQLCmd
            Eq_daycount = cmdSQL.ExecuteScalar

            SQLCmd = " SELECT COUNT (*)  "
            SQLCmd = SQLCmd + " FROM EQUIPMENTS  "
            SQLCmd = SQLCmd + " WHERE TO_DATE ('" & ToTime.AddSeconds(-1).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy HH12:MI:SS AM') BETWEEN SCH_BREAK_FROM  "
            SQLCmd = SQLCmd + "  AND SCH_BREAK_TO  "
            SQLCmd = SQLCmd + "AND EQ_CODE = ?"
            cmdSQL.Parameters.Clear()
            cmdSQL.Parameters.AddWithValue("?", EQ_Code.Trim)
            cmdSQL.CommandText = SQLCmd
            Eq_blockDfaycount = cmdSQL.ExecuteScalar

            ' The checks run in a fixed order: bookings give 1 or 2, then blocks give 3 or 4, then
            ' breaks give 5 or 6. A code ending in 1, 3 or 5 means both probes hit, and 2, 4 or 6
            ' means one did. For example, a new 10:15–10:45 slot against an existing 10:00–10:30
            ' booking hits at 10:15:01 but not at 10:44:59, so the result is 2.
            If bookcount >= 1 AndAlso daycount >= 1 Then
                Return 1
            End If
            If (bookcount = 0 And daycount >= 1) Or (bookcount >= 1 And daycount = 0) Then
                Return 2
            End If
            If Eq_blockcount >= 1 AndAlso Eq_blockdaycount >= 1 Then
                Return 3
            End If
            If (Eq_blockcount = 0 And Eq_blockdaycount >= 1) Or (Eq_blockcount >= 1 And Eq_blockdaycount = 0) Then
                Return 4
            End If
            If Eq_daycount >= 1 AndAlso Eq_blockDfaycount >= 1 Then
                Return 5
            End If
            If (Eq_daycount = 0 And Eq_blockDfaycount >= 1) Or (Eq_daycount >= 1 And Eq_blockDfaycount = 0) Then
                Return 6
            End If
            Return 0
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The exception is logged and rethrown, so callers get no code on failure.
            Throw
        Finally
            cmdSQL.Dispose()
            conSQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists every equipment block, or only those matching sFilterConditions. Returns Nothing on
    ''' failure.
    ''' </summary>
    Public Function GetBlockDatatable(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim conSQL As New OleDb.OleDbConnection
        Dim cmdSQL As New OleDb.OleDbCommand
        Dim objUserGroup As New List(Of Cylaza.Sysatro.CAS.Core.UserGroupDto)
        Dim dtRecords = New DataTable()
        Dim SQLCmd As String = ""
        Try
            conSQL.ConnectionString = objAppSettings.GetConnectionString
            conSQL.Open()
            cmdSQL.Connection = conSQL
            SQLCmd = " SELECT EQ_BLOCK_NO,EQ_CODE, "
            SQLCmd = SQLCmd + "       EQ_TYPE_CODE, "
            SQLCmd = SQLCmd + "       EQ_BLOCKDATE, "
            SQLCmd = SQLCmd + "       EQ_BLOCKFROMTIME, "
            SQLCmd = SQLCmd + "       EQ_BLOCKTOTIME, "
            SQLCmd = SQLCmd + "       REMARKS, "
            ' A null cancel flag is reported as 'N', which is the same value the duplication
            ' checks treat as active.
            SQLCmd = SQLCmd + "       NVL (BLOCK_CANCEL, 'N') BLOCK_CANCEL, "
            SQLCmd = SQLCmd + "       US_CODE, "
            SQLCmd = SQLCmd + "       ENT_DATE "
            SQLCmd = SQLCmd + "  FROM EQUIPMENTBLOCK "
            ' The caller's text follows the WHERE keyword exactly as given, so it must be a
            ' complete condition without WHERE. An empty string lists all rows, and a Nothing
            ' filter fails here, so the method returns Nothing.
            If sFilterConditions.Length > 0 Then
                SQLCmd = SQLCmd & " where " & sFilterConditions
            End If
            cmdSQL.CommandText = SQLCmd
            Using drUserGroup As OleDb.OleDbDataReader = cmdSQL.ExecuteReader
                dtRecords.Load(drUserGroup)
            End Using
            conSQL.Close()

            Return dtRecords
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdSQL.Dispose()
            conSQL.Dispose()

        End Try

    End Function
End Class
