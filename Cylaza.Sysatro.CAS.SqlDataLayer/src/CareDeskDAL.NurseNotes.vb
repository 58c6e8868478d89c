' Saves nurse assessments taken at the care desk and in the ER. Both public methods open a
' connection and a transaction and hand the command to SaveNurseAssessmentRow. That method inserts
' or updates the NURSE_ASSESSMENT row, replaces its pain and functional lines and moves a pending
' visit to status 'B'. The ER path also stores complaint, triage and arrival data and writes
' nursing report lines on the same transaction. Table names are prefixed with the clinical user
' from AppSettings, and the hospital code is read from the session key "HoCode".
Imports System.Web

Partial Public Class CareDeskDAL
    ''' <summary>
    ''' Saves a care desk nurse assessment: the NURSE_ASSESSMENT row (new under the next NA_SLNO,
    ''' or the one NASlno names) with its vitals, notes, pain and triage, its pain lines
    ''' (NURSE_ASSES_PAIN) and functional lines (NURSE_ASSES_FUNCTIONAL), the rows GetNurseNotes,
    ''' LoadPrevNextAsssessments, GetPainAssessments and GetPeadiacAssessments read. A pending visit
    ''' moves to 'B'. One transaction; False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveCareDeskNurseNote(ByVal CDNurseNotedto As Core.CareDeskdto) As Boolean
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Trans As OleDb.OleDbTransaction = Nothing
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            _Trans = _Conn.BeginTransaction()
            _comm.Transaction = _Trans
            ' Passing False leaves NAC_COMPLAINT, TRIAGE_DATE and ARRIVALTIME untouched.
            SaveNurseAssessmentRow(_comm, _Db.GetClinicalUser, CDNurseNotedto, False)
            _Trans.Commit()
            _Conn.Close()
            Return True
        Catch ex As Exception
            If _Trans IsNot Nothing Then _Trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves an ER nurse note: the same NURSE_ASSESSMENT row as SaveCareDeskNurseNote with the
    ''' chief complaint (NAC_COMPLAINT, which GetERNursesNotes and the ER reads look for), triage
    ''' and arrival time, plus its nursing report lines (NURSINGREPORT, read by GetERNursesNotes),
    ''' in one transaction; then the physician assessment when one is given. False after rollback
    ''' and logging on failure.
    ''' </summary>
    Public Function SaveERCareDeskNote(ByVal ERCDNurseNotesdto As Core.CareDeskdto, Optional ByVal _PhyAssDto As Core.PhysicianAssesmentDto = Nothing, Optional ByVal callFrom As String = "") As Boolean
        Dim _Db As New AppSettings
        Dim _comm As New OleDb.OleDbCommand
        Dim _Conn As New OleDb.OleDbConnection
        Dim _Trans As OleDb.OleDbTransaction = Nothing
        Dim user As String = ""
        Try
            _Conn.ConnectionString = _Db.GetConnectionString()
            _Conn.Open()
            _comm.Connection = _Conn
            _Trans = _Conn.BeginTransaction()
            _comm.Transaction = _Trans
            ' The value is prepended verbatim to table names, so any separator must be part of the
            ' value itself.
            user = _Db.GetClinicalUser
            ' Runs first so that NASlno and NACode are already set on the DTO when the report rows
            ' below reference them.
            SaveNurseAssessmentRow(_comm, user, ERCDNurseNotesdto, True)
            With ERCDNurseNotesdto
                For Each report As Core.NursingReportsDto In .lstNurseReports
                    _comm.Parameters.Clear()
                    ' A report with a positive NRN_SLNO is an existing row; only its description
                    ' and user are updated.
                    If report.NRN_SLNO > 0 Then
                        _comm.CommandText = "UPDATE " & user & "NURSINGREPORT SET NRC_DESC = ?, US_CODE = ? WHERE NRN_SLNO = ?"
                        _comm.Parameters.AddWithValue("?", If(report.NRC_DESC, ""))
                        ' The user code falls back from the report to the assessment DTO, then to
                        ' "".
                        _comm.Parameters.AddWithValue("?", If(report.us_code, If(.UserCode, "")))
                        _comm.Parameters.AddWithValue("?", report.NRN_SLNO)
                    Else
                        _comm.CommandText = "SELECT NVL(MAX(NRN_SLNO),0)+1 FROM " & user & "NURSINGREPORT"
                        ' The parameters were cleared above, so the SELECT runs with none. The new
                        ' number is written back onto the report DTO, which lets a later save
                        ' update the row instead of inserting it again.
                        report.NRN_SLNO = _comm.ExecuteScalar()
                        _comm.CommandText = "INSERT INTO " & user & "NURSINGREPORT (NRN_SLNO, NA_CODE, NA_SLNO, OPN_KEY, NRC_DESC, NRD_DATE, US_CODE, MH_CODE, NRC_ER) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?)"
                        _comm.Parameters.AddWithValue("?", report.NRN_SLNO)
                        _comm.Parameters.AddWithValue("?", .NACode)
                        _comm.Parameters.AddWithValue("?", .NASlno)
                        _comm.Parameters.AddWithValue("?", .OpnKey)
                        _comm.Parameters.AddWithValue("?", If(report.NRC_DESC, ""))
                        _comm.Parameters.AddWithValue("?", If(report.NRD_DATE = Date.MinValue, DateTime.Now, report.NRD_DATE))
                        _comm.Parameters.AddWithValue("?", If(report.us_code, If(.UserCode, "")))
                        ' The report's own hospital code wins; otherwise the session's "HoCode" is
                        ' used.
                        _comm.Parameters.AddWithValue("?", If(report.NRC_MHCODE, HttpContext.Current.Session("HoCode")))
                        _comm.Parameters.AddWithValue("?", CStr(report.FromER))
                    End If
                    ' Executes whichever UPDATE or INSERT the branch prepared.
                    _comm.ExecuteNonQuery()
                Next
            End With
            Dim phyAssExists As Boolean = False
            If _PhyAssDto IsNot Nothing Then
                _comm.Parameters.Clear()
                _comm.CommandText = "SELECT COUNT(*) FROM " & user & "ER_PHYASSMAST WHERE OPN_KEY = ?"
                _comm.Parameters.AddWithValue("?", _PhyAssDto.OpnKey)
                ' The existence check runs inside the transaction, keyed only by the consultation
                ' key, before the nurse data is committed.
                phyAssExists = CInt(_comm.ExecuteScalar()) > 0
            End If
            _Trans.Commit()
            _Conn.Close()
            ' The physician assessment goes through PhysicianAssesmentDAL, which writes it in its
            ' own transaction: an existing assessment of the consultation is updated, else added.
            If _PhyAssDto IsNot Nothing Then
                Dim _PhyAssDAL As New PhysicianAssesmentDAL
                ' The physician DAL's result becomes this method's result. False here can
                ' therefore mean the nurse note and reports were committed but the physician
                ' assessment was not saved.
                Return If(phyAssExists, _PhyAssDAL.UpdatePhysicianAssessment(_PhyAssDto), _PhyAssDAL.InsertPhysicianAssessment(_PhyAssDto))
            End If
            Return True
        Catch ex As Exception
            If _Trans IsNot Nothing Then _Trans.Rollback()
            _Db.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _comm.Dispose()
            _Conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the NURSE_ASSESSMENT row and its pain and functional lines on the caller's
    ''' transaction. A DTO without NASlno gets the next NA_SLNO (and NA_CODE 1 when unset), both set
    ''' back on the DTO.
    ''' </summary>
    Private Sub SaveNurseAssessmentRow(ByVal _comm As OleDb.OleDbCommand, ByVal user As String, ByVal dto As Core.CareDeskdto, ByVal fromER As Boolean)
        Dim cmdText As String = ""
        ' Read once and reused for the row, for pain lines and for functional lines.
        Dim hoCode As Object = HttpContext.Current.Session("HoCode")
        With dto
            ' A serial of zero or less means a new assessment. NA_CODE defaults to 1 only in that
            ' case.
            If .NASlno <= 0 Then
                _comm.Parameters.Clear()
                _comm.CommandText = "SELECT NVL(MAX(NA_SLNO),0)+1 FROM " & user & "NURSE_ASSESSMENT"
                ' Storing the new serial on the DTO before the insert gives the ER update, the
                ' pain lines, the functional lines and the caller the same NA_SLNO.
                .NASlno = _comm.ExecuteScalar()
                If .NACode <= 0 Then .NACode = 1
                cmdText = "INSERT INTO " & user & "NURSE_ASSESSMENT (OPN_TEMPRATURE, OPN_RESPIRATION, OPN_SBP, OPN_DBP, OPN_WEIGHT, OPN_HEIGHT, OPN_PULSE, "
                cmdText &= "OPN_BIRTHWEIGHT, HC, BMI, NURSE_NOTES, PAIN, TRIAGE, BG_CODE, INJ_CODE, NEE_CODE, IN_CODE, EDT_DATE, "
                cmdText &= "NA_SLNO, NA_CODE, VSC_SLNO, DO_CODE, PT_NO, VSD_DATE, OPN_KEY, US_CODE, ENT_DATE, NAC_MHCODE) "
                cmdText &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?)"
            Else
                cmdText = "UPDATE " & user & "NURSE_ASSESSMENT SET OPN_TEMPRATURE = ?, OPN_RESPIRATION = ?, OPN_SBP = ?, OPN_DBP = ?, OPN_WEIGHT = ?, OPN_HEIGHT = ?, "
                cmdText &= "OPN_PULSE = ?, OPN_BIRTHWEIGHT = ?, HC = ?, BMI = ?, NURSE_NOTES = ?, PAIN = ?, TRIAGE = ?, BG_CODE = ?, INJ_CODE = ?, NEE_CODE = ?, "
                cmdText &= "IN_CODE = ?, EDT_DATE = SYSDATE WHERE NA_SLNO = ?"
            End If
            ' Both statements start with the same 17 value parameters followed by NASlno. NASlno
            ' fills the WHERE clause in the UPDATE and the NA_SLNO column in the INSERT, because
            ' that column follows the SYSDATE EDT_DATE in the insert list.
            _comm.Parameters.Clear()
            _comm.Parameters.AddWithValue("?", .Temperature)
            _comm.Parameters.AddWithValue("?", .Respiration)
            _comm.Parameters.AddWithValue("?", .SBP)
            _comm.Parameters.AddWithValue("?", .DBP)
            _comm.Parameters.AddWithValue("?", .Weight)
            _comm.Parameters.AddWithValue("?", .Height)
            _comm.Parameters.AddWithValue("?", .Pulse)
            _comm.Parameters.AddWithValue("?", .BirthWeight)
            _comm.Parameters.AddWithValue("?", .HC)
            _comm.Parameters.AddWithValue("?", .BMI)
            _comm.Parameters.AddWithValue("?", If(.NurseNotes, ""))
            _comm.Parameters.AddWithValue("?", If(.Pain, ""))
            _comm.Parameters.AddWithValue("?", If(.TRIAGE, ""))
            _comm.Parameters.AddWithValue("?", .BG_CODE)
            _comm.Parameters.AddWithValue("?", .INJ_CODE)
            _comm.Parameters.AddWithValue("?", .NEE_CODE)
            _comm.Parameters.AddWithValue("?", .IN_CODE)
            _comm.Parameters.AddWithValue("?", .NASlno)
            ' The remaining eight parameters exist only for the INSERT, which is detected from the
            ' statement text itself.
            If cmdText.StartsWith("INSERT") Then
                _comm.Parameters.AddWithValue("?", .NACode)
                _comm.Parameters.AddWithValue("?", If(.VisltSlNo, ""))
                _comm.Parameters.AddWithValue("?", If(.DocCode, ""))
                _comm.Parameters.AddWithValue("?", If(.PatientNo, ""))
                ' An unset visit date (Date.MinValue) is stored as now.
                _comm.Parameters.AddWithValue("?", If(.VisitDate = Date.MinValue, DateTime.Now, .VisitDate))
                _comm.Parameters.AddWithValue("?", .OpnKey)
                _comm.Parameters.AddWithValue("?", If(.UserCode, ""))
                _comm.Parameters.AddWithValue("?", hoCode)
            End If
            _comm.CommandText = cmdText
            _comm.ExecuteNonQuery()

            If fromER Then
                _comm.Parameters.Clear()
                ' Only the ER path writes these columns, as a second statement on the same row
                ' after the insert or update.
                _comm.CommandText = "UPDATE " & user & "NURSE_ASSESSMENT SET NAC_COMPLAINT = ?, TRIAGE_DATE = ?, ARRIVALTIME = ? WHERE NA_SLNO = ?"
                _comm.Parameters.AddWithValue("?", If(.Complaints, ""))
                ' Dates left at Date.MinValue become NULL.
                _comm.Parameters.AddWithValue("?", If(.TRIAGE_DATE = Date.MinValue, DBNull.Value, CObj(.TRIAGE_DATE)))
                _comm.Parameters.AddWithValue("?", If(.ARRIVALTIME = Date.MinValue, DBNull.Value, CObj(.ARRIVALTIME)))
                _comm.Parameters.AddWithValue("?", .NASlno)
                _comm.ExecuteNonQuery()
            End If

            _comm.Parameters.Clear()
            ' Pain lines are replaced on every save: all old lines are deleted and the list is
            ' reinserted. An empty list therefore leaves none.
            _comm.CommandText = "DELETE FROM " & user & "NURSE_ASSES_PAIN WHERE NA_SLNO = ?"
            _comm.Parameters.AddWithValue("?", .NASlno)
            _comm.ExecuteNonQuery()
            Dim npSlno As Integer = 0
            For Each pain As Core.NurseAssesPain In .lstNursePain
                ' NP_SLNO is renumbered 1..n on each save, so line numbers from an earlier save
                ' are not kept.
                npSlno += 1
                _comm.Parameters.Clear()
                _comm.CommandText = "INSERT INTO " & user & "NURSE_ASSES_PAIN (NP_SLNO, NA_CODE, NA_SLNO, NCH_CODE, NP_LOCATION, NP_INTENSITY, NP_RADIATION, NP_FREQ, NP_DURATION, NPC_MHCODE) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                _comm.Parameters.AddWithValue("?", npSlno)
                _comm.Parameters.AddWithValue("?", .NACode)
                _comm.Parameters.AddWithValue("?", .NASlno)
                _comm.Parameters.AddWithValue("?", pain.NCHCode)
                _comm.Parameters.AddWithValue("?", If(pain.NpLocation, ""))
                _comm.Parameters.AddWithValue("?", If(pain.NpIntensity, ""))
                _comm.Parameters.AddWithValue("?", If(pain.NPRadiation, ""))
                _comm.Parameters.AddWithValue("?", If(pain.NpFrequency, ""))
                _comm.Parameters.AddWithValue("?", If(pain.NpDuration, ""))
                _comm.Parameters.AddWithValue("?", hoCode)
                _comm.ExecuteNonQuery()
            Next

            _comm.Parameters.Clear()
            ' Functional lines are replaced the same way.
            _comm.CommandText = "DELETE FROM " & user & "NURSE_ASSES_FUNCTIONAL WHERE NA_SLNO = ?"
            _comm.Parameters.AddWithValue("?", .NASlno)
            _comm.ExecuteNonQuery()
            For Each func As Core.NurseAssesFunctionality In .lstNurseAssessFun
                _comm.Parameters.Clear()
                _comm.CommandText = "INSERT INTO " & user & "NURSE_ASSES_FUNCTIONAL (NF_SLNO, NA_CODE, NA_SLNO, NC_CODE, NFN_SCORE, NFC_DESC, NFC_MHCODE) VALUES (?, ?, ?, ?, ?, ?, ?)"
                ' Unlike pain lines, functional lines keep the NFSlno carried on their DTOs.
                _comm.Parameters.AddWithValue("?", func.NFSlno)
                _comm.Parameters.AddWithValue("?", .NACode)
                _comm.Parameters.AddWithValue("?", .NASlno)
                _comm.Parameters.AddWithValue("?", func.NCCode)
                _comm.Parameters.AddWithValue("?", func.NFScore)
                _comm.Parameters.AddWithValue("?", If(func.NFDesc, ""))
                _comm.Parameters.AddWithValue("?", hoCode)
                _comm.ExecuteNonQuery()
            Next

            _comm.Parameters.Clear()
            ' Only a visit still pending (status 'P' or NULL) for this serial and doctor moves to
            ' 'B'. Later statuses are left alone, so repeated saves do not change the status
            ' again.
            _comm.CommandText = "UPDATE VISITDETL SET VSC_STATUS = 'B' WHERE VSC_SLNO = ? AND DO_CODE = ? AND NVL(VSC_STATUS,'P') = 'P'"
            _comm.Parameters.AddWithValue("?", If(.VisltSlNo, ""))
            _comm.Parameters.AddWithValue("?", If(.DocCode, ""))
            _comm.ExecuteNonQuery()
        End With
    End Sub
End Class
