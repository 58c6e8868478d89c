' Saves an inpatient discharge using the class's connection, command and transaction fields
' instead of locals. Because of this, the command's parameters are cleared before each statement,
' and the connection is disposed when the call ends. The steps run in a fixed order inside one
' transaction. On an edit, the old discharge date is read first. Then the admission is updated,
' its bed allocations are released, the death registration is inserted or rewritten, and finally
' the edit is logged with its before and after values. OleDb binds the ? placeholders by position,
' so each list of AddWithValue calls follows the column order of its statement.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class DischargeEntryDAL
    ''' <summary>
    ''' Records a discharge in one transaction, the rows DeleteDischargeEntry undoes: the admission
    ''' gets its discharge date, status and user (IPC_CURSTATUS 'DIS'); its bed allocations (RMALL)
    ''' are released on that date with type 'D'; a death discharge (DeathEntryDto with a death date)
    ''' is registered in DEATHREGMAST, new under gen_dr_slno or rewriting the admission's
    ''' registration; an edit is logged in APPLOG with its reason. Returns the admission number;
    ''' on failure it rolls back, logs and rethrows.
    ''' </summary>
    Public Function SaveDischargeEntry(ByVal _deathEntryDto As DeathEntryDto, ByVal status As String, ByVal Uscode As String, ByVal ipno As String, ByVal Slno As String, ByVal Dischargedate As DateTime, ByVal docode As String, ByVal bdcode As String, ByVal mhcode As String, Optional ByVal isedit As Boolean = False, Optional ByVal ptno As String = "", Optional ByVal reason As String = "") As String
        Try
            ' Holds the discharge date stored before this save. It stays Nothing unless isedit is
            ' set.
            Dim before As Object = Nothing
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _oleDbCommand.Connection = _sqlCon
            _oleDbTrans = _sqlCon.BeginTransaction
            _oleDbCommand.Transaction = _oleDbTrans

            ' The old date is read before the update below overwrites IPD_DISC, so the audit row
            ' can show the previous value.
            If isedit Then
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.CommandText = "Select Ipd_Disc From Ipadmiss Where Ip_No = ? "
                _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
                before = _oleDbCommand.ExecuteScalar()
            End If

            ' IPC_CURSTATUS is always set to DIS, while IPC_STATUS takes whatever status the
            ' caller passes.
            ssql = " UPDATE IPADMISS SET IPD_DISC = ?, IPC_STATUS = ?, DIS_USCODE = ?, IPC_CURSTATUS = 'DIS' WHERE IP_NO = ? "
            _oleDbCommand.CommandText = ssql
            _oleDbCommand.Parameters.Clear()
            _oleDbCommand.Parameters.AddWithValue("?", Dischargedate)
            _oleDbCommand.Parameters.AddWithValue("?", If(status, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(Uscode, ""))
            _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
            _oleDbCommand.ExecuteNonQuery()

            ' The allocation lookup is given the open connection and transaction, so it runs
            ' inside this same unit of work.
            _dt = GetRmallDetailsForDischargeEntrySave(ipno, _sqlCon, _oleDbTrans)
            For i As Integer = 0 To _dt.Rows.Count - 1
                ' Only allocations that are still open, or that were already released by a
                ' discharge, are changed. Re-saving an edited discharge moves their release date
                ' to the new one. An allocation released with another type keeps its date.
                ssql = " UPDATE RMALL SET RMD_RELESEDATE = ?, RMC_RELESETYPE = 'D' WHERE RM_SLNO = ? AND IP_NO = ? AND (RMD_RELESEDATE IS NULL OR RMC_RELESETYPE = 'D') "
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.Parameters.AddWithValue("?", Dischargedate)
                _oleDbCommand.Parameters.AddWithValue("?", _dt.Rows(i)("RM_SLNO"))
                _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
                _oleDbCommand.ExecuteNonQuery()
            Next

            ' Date.MinValue marks an unset death date, so a DTO without one records no death.
            If _deathEntryDto IsNot Nothing AndAlso _deathEntryDto.DRD_DEATH <> Date.MinValue Then
                With _deathEntryDto
                    ' A missing hospital code or admission number is filled from the arguments and
                    ' written back onto the DTO. The later parameters read these values from the
                    ' DTO.
                    If String.IsNullOrEmpty(.DRC_MHCODE) Then .DRC_MHCODE = If(mhcode, "")
                    If String.IsNullOrEmpty(.IP_No) Then .IP_No = If(ipno, "")
                    _oleDbCommand.Parameters.Clear()
                    ' The first registration found for the admission decides the path. If one
                    ' exists, it is rewritten under its own serial; otherwise a new serial is
                    ' drawn.
                    _oleDbCommand.CommandText = " select dr_slno from deathregmast where ip_no = ? "
                    _oleDbCommand.Parameters.AddWithValue("?", .IP_No)
                    Dim drSlno As String = _oleDbCommand.ExecuteScalar & ""
                    If drSlno = "" Then
                        _oleDbCommand.Parameters.Clear()
                        _oleDbCommand.CommandText = "select gen_dr_slno(?,?) from dual"
                        ' The serial is drawn for the current year and the hospital code, not for
                        ' the year of death or discharge.
                        _oleDbCommand.Parameters.AddWithValue("?", Date.Today.Year.ToString)
                        _oleDbCommand.Parameters.AddWithValue("?", .DRC_MHCODE)
                        .DR_SLNO = _oleDbCommand.ExecuteScalar & ""
                        ssql = "INSERT INTO DEATHREGMAST (DR_NO, DRD_DATE, PT_NO, SA_CODE, PTC_PTNAME, DRC_SEX, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, DRD_ADMN, DRD_DEATH, "
                        ssql &= "BD_CODE, DRC_ADDOCODE, DRC_DECDOCODE, DRC_TYPE, IPOP, US_CODE, DRC_MHCODE, IP_NO, DRC_MLC, DR_SLNO) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    Else
                        .DR_SLNO = drSlno
                        ssql = "UPDATE DEATHREGMAST SET DR_NO = ?, DRD_DATE = ?, PT_NO = ?, SA_CODE = ?, PTC_PTNAME = ?, DRC_SEX = ?, PTN_YEARAGE = ?, PTN_MONTHAGE = ?, "
                        ssql &= "PTN_DAYAGE = ?, DRD_ADMN = ?, DRD_DEATH = ?, BD_CODE = ?, DRC_ADDOCODE = ?, DRC_DECDOCODE = ?, DRC_TYPE = ?, IPOP = ?, US_CODE = ?, "
                        ssql &= "DRC_MHCODE = ?, IP_NO = ?, DRC_MLC = ? WHERE DR_SLNO = ?"
                    End If
                    ' Both statements take the same 21 values in the same order. DR_SLNO comes
                    ' last because it is the final column of the insert and the key of the update,
                    ' so one binding list serves either statement.
                    _oleDbCommand.Parameters.Clear()
                    _oleDbCommand.CommandText = ssql
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.DR_NO))
                    ' A registration date left unset falls back to the discharge date.
                    _oleDbCommand.Parameters.AddWithValue("?", If(.DRD_DATE = Date.MinValue, Dischargedate, .DRD_DATE))
                    ' The patient, bed, admitting doctor and user fields fall back to the method's
                    ' arguments when the DTO leaves them empty.
                    _oleDbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(.PT_NO), If(ptno, ""), AsEntered(.PT_NO)))
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.SA_CODE))
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.PTC_PTNAME))
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.DRC_SEX))
                    ' Val turns the age text into a number, so blank text gives 0.
                    _oleDbCommand.Parameters.AddWithValue("?", Val(.PTN_YEARAGE))
                    _oleDbCommand.Parameters.AddWithValue("?", Val(.PTN_MONTHAGE))
                    _oleDbCommand.Parameters.AddWithValue("?", Val(.PTN_DAYAGE))
                    ' CObj gives both branches the type Object, so If can return either DBNull or
                    ' the date. An unset admission date is therefore stored as NULL.
                    _oleDbCommand.Parameters.AddWithValue("?", If(.DRD_ADMN = Date.MinValue, DBNull.Value, CObj(.DRD_ADMN)))
                    _oleDbCommand.Parameters.AddWithValue("?", .DRD_DEATH)
                    _oleDbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(.BD_CODE), If(bdcode, ""), AsEntered(.BD_CODE)))
                    _oleDbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(.DRC_ADDOCODE), If(docode, ""), AsEntered(.DRC_ADDOCODE)))
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.DRC_DECDOCODE))
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.DRC_TYPE))
                    ' A registration with no IPOP value is stored as IP.
                    _oleDbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(.IPOP), "IP", AsEntered(.IPOP)))
                    _oleDbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(.US_CODE), If(Uscode, ""), AsEntered(.US_CODE)))
                    _oleDbCommand.Parameters.AddWithValue("?", .DRC_MHCODE)
                    _oleDbCommand.Parameters.AddWithValue("?", .IP_No)
                    _oleDbCommand.Parameters.AddWithValue("?", AsEntered(.DRC_MLC))
                    _oleDbCommand.Parameters.AddWithValue("?", .DR_SLNO)
                    _oleDbCommand.ExecuteNonQuery()
                End With
            End If

            ' Only edits are logged; a first discharge writes no APPLOG row.
            If isedit Then
                ssql = " INSERT INTO APPLOG (APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO,US_CODE,APC_REASON,CREATED_US_CODE,APC_MHCODE) "
                ssql &= "VALUES ('IP',Sysdate,?,?,'DISCHARGE ENTRY',?,'M',?,?,?,?,?,?)"
                _oleDbCommand.Parameters.Clear()
                _oleDbCommand.CommandText = ssql
                _oleDbCommand.Parameters.AddWithValue("?", If(ipno, ""))
                _oleDbCommand.Parameters.AddWithValue("?", Dischargedate)
                ' The before and after values are stored as text in one date format. A missing or
                ' NULL old discharge date is logged as blank.
                _oleDbCommand.Parameters.AddWithValue("?", If(IsNothing(before) OrElse IsDBNull(before), "", _genFunction.GetDateString(before, "dd/MM/yyyy hh:mm tt")))
                _oleDbCommand.Parameters.AddWithValue("?", _genFunction.GetDateString(Dischargedate, "dd/MM/yyyy hh:mm tt"))
                _oleDbCommand.Parameters.AddWithValue("?", If(ptno, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Uscode, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(reason, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(Uscode, ""))
                _oleDbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
                _oleDbCommand.ExecuteNonQuery()
            End If

            ' The admission number passed in is returned as the result, after the commit succeeds.
            _oleDbTrans.Commit()
            _sqlCon.Close()
            Return ipno
        Catch ex As Exception
            ' Rollback runs only if the transaction was begun.
            If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The failure is rethrown wrapped in a new exception, with the original kept as its
            ' inner exception, so callers see an exception rather than a result value.
            Throw New Exception("Failed to Save Patient Discharge entry", ex)
        Finally
            ' Only the connection is disposed here; the command and transaction stay in their
            ' fields.
            _sqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' DischargeEntryBLL doubles the quotes in the DTO's strings, as for SQL literals. Bound as
    ''' parameters they would be stored doubled, so the doubling is undone: D''SOUZA is D'SOUZA.
    ''' </summary>
    Private Shared Function AsEntered(ByVal value As String) As String
        ' A null value becomes blank text, a lone quote is left as it is, and each pair of quotes
        ' collapses to one, so four quotes in a row become two.
        Return If(value, "").Replace("''", "'")
    End Function
End Class
