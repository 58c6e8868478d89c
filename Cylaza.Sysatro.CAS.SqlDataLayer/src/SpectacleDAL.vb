' Reads and updates rows of the eye_examination table for spectacle prescriptions and the wider
' eye examination form, and joins in patient, doctor, user, department and hospital lookups. Each
' data method opens its own OleDb connection from AppSettings and refreshes the table prefix in
' the shared sClinicalUser field. It then builds one Oracle SQL string by concatenation and
' disposes the command and connection in Finally. Save, SaveEye and UpdateEyeExamination first
' make sure an outpatient consultation exists through OpConsultDAL, then update an existing row
' keyed by EYE_CODE; none of them inserts an examination row. Save sets status 'P' and SaveStatus
' writes caller-supplied codes, which GetspectacleRequestList later filters on. Errors are logged
' through App.SaveTextToFile and returned as False or Nothing instead of being rethrown.
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Data.OleDb
Imports System.Web

''' <summary>
''' Holds no connection between calls. The only instance state is sClinicalUser, which each data
''' method overwrites before use. One instance can serve successive calls, but calls running at the
''' same time on one instance share that field.
''' </summary>
Public Class SpectacleDAL
  ''' <summary>
  ''' Table-name prefix from AppSettings.GetClinicalUser. It is concatenated directly in front of
  ''' eye_examination, so any separator between prefix and table must already be part of the
  ''' returned value.
  ''' </summary>
  Private sClinicalUser As String

  ''' <summary>
  ''' Starts the prefix empty. Every data method replaces it before building SQL, so this value
  ''' never reaches a query.
  ''' </summary>
  Public Sub New()

    sClinicalUser = ""

  End Sub

  ''' <summary>
  ''' Turns any value into text for a single-quoted SQL literal. Nothing becomes an empty string;
  ''' anything else goes through CStr and has every single quote doubled, so O'Neil is written as
  ''' O''Neil and stays inside its quotes. CStr rejects DBNull, so a DBNull value raises an
  ''' exception, which the calling method's Catch logs.
  ''' </summary>
  Private Shared Function SqlText(ByVal value As Object) As String
    If value Is Nothing Then
      Return ""
    End If
    ' Replace works on the already converted text, so numbers and dates are quoted in whatever
    ' form CStr gives them under the current culture.
    Return CStr(value).Replace("'", "''")
  End Function

#Region "Save"
  ''' <summary>
  ''' Updates the prescription columns of the row identified by _spDto.eye_code and moves its status
  ''' to 'P'. Returns True only after that update is committed. Returns False without writing when
  ''' the stored status is 'B' or 'D', and False after logging when any step throws. With Type
  ''' "Old", powers are stored as separate sign and magnitude columns; with any other Type, the raw
  ''' text values go into the eec_/een_ columns.
  ''' </summary>
  Public Function Save(ByVal _spDto As SpectacleDto, ByVal _OpConsultDto As OpConsultDto, Optional ByVal _from As String = "", Optional ByVal _Pagefrom As String = "", Optional ByVal Type As String = "") As Boolean
    Dim oTrans As OleDbTransaction
    Dim App As New AppSettings
    Dim oDbConnection As New OleDbConnection
    Dim oDbCommand As New OleDbCommand
    Dim dtExists As New DataTable
    Dim intCount As Integer
    Dim sExists As String = ""
    Dim OpContDto As New OpConsultDto
    Dim OpContDal As New OpConsultDAL
    ' Becomes True only after a new consultation has been saved with this connection and
    ' transaction passed in. The Catch uses it to decide whether to roll back.
    Dim bool As Boolean = False
    Try
      ' Read on every call, so the prefix always follows the current AppSettings value rather than
      ' a value from an earlier call.
      sClinicalUser = App.GetClinicalUser()

      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      ' The status read and the update both run on this transaction. ADO.NET requires a command on
      ' a connection with a pending local transaction to carry that transaction, which is why it
      ' is assigned to the command next.
      oTrans = oDbConnection.BeginTransaction()
      oDbCommand.Transaction = oTrans

      ' Reads the stored status of the row about to be saved; the result decides below whether the
      ' update may run at all.
      sExists = "select eec_status from " & sClinicalUser & "eye_examination where  EYE_CODE='" & SqlText(_spDto.eye_code) & "'"
      oDbCommand.CommandText = sExists


      ' ExecuteScalar returns the first column of the first row, or Nothing when no row matches.
      ' CStr keeps Nothing as Nothing, so the Trim calls further down throw and a missing EYE_CODE
      ' ends in the Catch with False. A DBNull status makes CStr throw right here, with the same
      ' outcome.
      Dim chkex As String = CStr(oDbCommand.ExecuteScalar)
      ' Pages that pass "CD" skip the consultation step. For any other page, an outpatient exam
      ' (Pat_type "O") needs a consultation for its visit serial, patient and doctor before the
      ' exam row is updated.
      If _Pagefrom <> "CD" Then
        If _spDto.Pat_type = "O" Then
          ' Looks up an existing consultation for the visit, patient and doctor. The last argument
          ' "N" is passed through as given, and an OpnKey of 0 is treated as none found.
          OpContDto = OpContDal.GetOpConsultation(_spDto.VisitSlNo, _spDto.ptno, _spDto.docode, "N")
          If OpContDto.OpnKey = 0 Then
            ' No consultation exists, so one is saved, receiving this connection and transaction.
            ' bool is raised so that a later failure rolls the transaction back.
            _OpConsultDto = OpContDal.Save(_OpConsultDto, oDbConnection, oTrans, "")
            bool = True
          Else
            ' An existing consultation is reused. Closing the connection ends the transaction
            ' begun above, so the connection is reopened, a fresh transaction begun, and the
            ' command pointed at both before the update runs.
            _OpConsultDto = OpContDto
            oDbConnection.Close()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection
            oTrans = oDbConnection.BeginTransaction()
            oDbCommand.Transaction = oTrans
          End If

        End If
      End If


      ' Only rows whose trimmed status is neither 'B' nor 'D' are updated. Any other value,
      ' including 'N', 'P' or blank, goes ahead and ends as 'P'. Trimming means a padded 'B '
      ' still counts as B.
      If chkex.Trim <> "B" And chkex.Trim <> "D" Then
        ' Patient number, doctor, the edit timestamp (database sysdate) and the user code are
        ' rewritten on every save, whichever Type branch follows.
        sExists = "update " & sClinicalUser & "eye_examination set "
        sExists = sExists & "pt_no='" & SqlText(_spDto.ptno) & "',do_code='" & SqlText(_spDto.docode) & "',eye_eddate=sysdate,"
        sExists = sExists & " us_code='" & SqlText(_spDto.us_code) & "', "
        ' With Type "Old", each power is split into a sign column holding '+', '-' or '' and a
        ' magnitude column holding its absolute value. For example, sphdvR_value "-1.25" gives
        ' SPHRIGHT_PLUS '-' and SP_RIGHT_VAL '1.25', and "0" gives '' and '0'.
        If Type = "Old" Then
          ' Val reads leading numeric text and returns 0 for empty or non-numeric input, so a
          ' blank entry always takes the third branch and clears the sign. For any number exactly
          ' one branch matches.
          If Val(_spDto.sphdvR_value) > 0 Then
            sExists = sExists & " SPHRIGHT_PLUS='+', "
          ElseIf Val(_spDto.sphdvR_value) < 0 Then
            sExists = sExists & " SPHRIGHT_PLUS='-', "
          ElseIf Val(_spDto.sphdvR_value) = 0 Then
            sExists = sExists & " SPHRIGHT_PLUS='', "
          End If
          ' The magnitude is written only when the text is non-empty, so a blank entry keeps the
          ' stored SP_RIGHT_VAL while its sign is cleared. Convert.ToDecimal is stricter than Val:
          ' "1.5x" passes Val as 1.5 but throws here, sending the save to the Catch.
          If _spDto.sphdvR_value.Length > 0 Then
            sExists = sExists & " SP_RIGHT_VAL='" & Math.Abs(Convert.ToDecimal(_spDto.sphdvR_value)) & "',"
          End If
          ' Cylinder uses the same sign and magnitude rule as sphere, so "-0.75" stores
          ' CYLRIGHT_PLUS '-' and CYL_RIGHT_VAL '0.75'.
          If Val(_spDto.cyldvR_value) > 0 Then
            sExists = sExists & " CYLRIGHT_PLUS='+', "
          ElseIf Val(_spDto.cyldvR_value) < 0 Then
            sExists = sExists & " CYLRIGHT_PLUS='-', "
          ElseIf Val(_spDto.cyldvR_value) = 0 Then
            sExists = sExists & " CYLRIGHT_PLUS='', "
          End If
          If _spDto.cyldvR_value.Length > 0 Then
            sExists = sExists & " CYL_RIGHT_VAL='" & Math.Abs(Convert.ToDecimal(_spDto.cyldvR_value)) & "',"
          End If
          ' The axis has no sign split. It is quoted through SqlText and, like the magnitudes,
          ' written only when non-empty, so a blank axis leaves the stored one.
          If _spDto.AxisDVR.Length > 0 Then
            sExists = sExists & " CYL_RIGHT_AXIS='" & SqlText(_spDto.AxisDVR) & "',"
          End If
          ' Near power for the right eye is split the same way, into NEAR_RIGHT_PLUS and
          ' RIGHT_NEAR; this branch writes no near cylinder or near axis.
          If Val(_spDto.sphnvR_value) > 0 Then
            sExists = sExists & " NEAR_RIGHT_PLUS='+', "
          ElseIf Val(_spDto.sphnvR_value) < 0 Then
            sExists = sExists & " NEAR_RIGHT_PLUS='-', "
          ElseIf Val(_spDto.sphnvR_value) = 0 Then
            sExists = sExists & " NEAR_RIGHT_PLUS='', "
          End If
          If _spDto.sphnvR_value.Length > 0 Then
            sExists = sExists & " RIGHT_NEAR='" & Math.Abs(Convert.ToDecimal(_spDto.sphnvR_value)) & "',"
          End If

          ' The left eye repeats the right-eye steps field for field, into the LEFT columns, with
          ' the same blank and non-numeric behaviour.
          If Val(_spDto.sphdvL_value) > 0 Then
            sExists = sExists & " SPHLEFT_PLUS='+', "
          ElseIf Val(_spDto.sphdvL_value) < 0 Then
            sExists = sExists & " SPHLEFT_PLUS='-', "
          ElseIf Val(_spDto.sphdvL_value) = 0 Then
            sExists = sExists & " SPHLEFT_PLUS='', "
          End If
          If _spDto.sphdvL_value.Length > 0 Then
            sExists = sExists & " SP_LEFT_VAL='" & Math.Abs(Convert.ToDecimal(_spDto.sphdvL_value)) & "',"
          End If
          If Val(_spDto.cyldvL_value) > 0 Then
            sExists = sExists & " CYLLEFT_PLUS='+', "
          ElseIf Val(_spDto.cyldvL_value) < 0 Then
            sExists = sExists & " CYLLEFT_PLUS='-', "
          ElseIf Val(_spDto.cyldvL_value) = 0 Then
            sExists = sExists & " CYLLEFT_PLUS='', "
          End If
          If _spDto.cyldvL_value.Length > 0 Then
            sExists = sExists & " CYL_LEFT_VAL='" & Math.Abs(Convert.ToDecimal(_spDto.cyldvL_value)) & "',"
          End If
          If _spDto.AxisDVL.Length > 0 Then
            sExists = sExists & " CYL_LEFT_AXIS='" & SqlText(_spDto.AxisDVL) & "',"
          End If
          If Val(_spDto.sphnvL_value) > 0 Then
            sExists = sExists & " NEAR_LEFT_PLUS='+', "
          ElseIf Val(_spDto.sphnvL_value) < 0 Then
            sExists = sExists & " NEAR_LEFT_PLUS='-', "
          ElseIf Val(_spDto.sphnvL_value) = 0 Then
            sExists = sExists & " NEAR_LEFT_PLUS='', "
          End If
          If _spDto.sphnvL_value.Length > 0 Then
            sExists = sExists & " LEFT_NEAR='" & Math.Abs(Convert.ToDecimal(_spDto.sphnvL_value)) & "',"
          End If
          ' Vision text for all four positions is always written in this branch, so a blank vision
          ' overwrites the stored value even where the powers were kept.
          sExists = sExists & " eec_dvrVision='" & SqlText(_spDto.visionDVR) & "', eec_nvrVision='" & SqlText(_spDto.visionNVR) & "',"
          sExists = sExists & "  eec_dvlVision='" & SqlText(_spDto.visionDVL) & "' ,eec_nvlVision='" & SqlText(_spDto.visionNVL) & "' ,"

        Else
          ' Any Type other than "Old" stores each value as entered, with no sign split and no
          ' blank check. Blanks overwrite stored values, and near cylinder and near axis are
          ' included here, unlike the "Old" branch.
          sExists = sExists & " eec_dvrsph='" & SqlText(_spDto.sphdvR_value) & "', eec_dvrcyl='" & SqlText(_spDto.cyldvR_value) & "',"
          sExists = sExists & " een_dvrAxis='" & SqlText(_spDto.AxisDVR) & "', eec_dvrVision='" & SqlText(_spDto.visionDVR) & "',eec_nvrsph='" & SqlText(_spDto.sphnvR_value) & "',"
          sExists = sExists & " eec_nvrcyl='" & SqlText(_spDto.cylnvR_value) & "', een_nvrAxis='" & SqlText(_spDto.AxisNVR) & "', eec_nvrVision='" & SqlText(_spDto.visionNVR) & "',"
          sExists = sExists & " eec_dvlsph='" & SqlText(_spDto.sphdvL_value) & "', eec_dvlcyl='" & SqlText(_spDto.cyldvL_value) & "', een_dvlAxis='" & SqlText(_spDto.AxisDVL) & "',"
          sExists = sExists & " eec_dvlVision='" & SqlText(_spDto.visionDVL) & "', eec_nvlsph='" & SqlText(_spDto.sphnvL_value) & "', eec_nvlcyl='" & SqlText(_spDto.cylnvL_value) & "',"
          sExists = sExists & " een_nvlAxis='" & SqlText(_spDto.AxisNVL) & "', eec_nvlVision='" & SqlText(_spDto.visionNVL) & "',"

        End If
        ' Shared by both branches: increase factor, bifocals, advice, IPD and tint, then the
        ' status forced to 'P'. The last assignment has no trailing comma because the WHERE
        ' follows at once.
        sExists = sExists & " eec_IncreaseFact='" & SqlText(_spDto.IncrFactor) & "',"
        sExists = sExists & "eec_Bifocals='" & SqlText(_spDto.Bifical) & "', eec_Advice='" & SqlText(_spDto.Advice) & "', eec_ipd='" & SqlText(_spDto.IPD) & "',"
        sExists = sExists & " eec_Tint='" & SqlText(_spDto.Tint) & "',eec_status='P'  where  "
        ' The WHERE uses the same EYE_CODE as the status read, so the row checked is the row
        ' changed.
        sExists = sExists & "EYE_CODE='" & SqlText(_spDto.eye_code) & "'"
        oDbCommand.CommandText = sExists
        oDbCommand.ExecuteNonQuery()
        ' The commit makes the update permanent. The False path below commits nothing, and
        ' disposing the connection in Finally ends any transaction still open.
        oTrans.Commit()
        oDbConnection.Close()
        Return True
      Else
        ' A row already at 'B' or 'D' is left untouched. The caller receives the same False as for
        ' an error, so the two cases cannot be told apart from the result alone.
        Return False
      End If

    Catch ex As Exception
      ' An explicit rollback happens only after a consultation was saved in this call. Otherwise
      ' disposing the connection in Finally ends the open transaction.
      If bool Then
        If oTrans IsNot Nothing Then oTrans.Rollback()
      End If
      ' The log entry names this class and method and adds the current request's raw URL, so the
      ' methods of this class expect HttpContext.Current to be available when they fail.
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                   " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

      Return False
    Finally
      ' Finally runs on every exit, including the early Return statements inside the Try block.
      oDbCommand.Dispose()
      oDbConnection.Dispose()
    End Try
  End Function
  ''' <summary>
  ''' Rewrites the long list of examination form columns of the row keyed by _spDto.eye_code. It
  ''' neither checks nor changes eec_status, unlike Save. Returns True when the update statement
  ''' completes without an exception, whether or not a row matched.
  ''' </summary>
  Public Function SaveEye(ByVal _spDto As SpectacleDto, ByVal _OpConsultDto As OpConsultDto, Optional ByVal _from As String = "", Optional ByVal _Pagefrom As String = "") As Boolean
    Dim oTrans As OleDbTransaction
    Dim App As New AppSettings
    Dim oDbConnection As New OleDbConnection
    Dim oDbCommand As New OleDbCommand
    Dim dtExists As New DataTable
    Dim intCount As Integer
    Dim sExists As String = ""
    Dim OpContDto As New OpConsultDto
    Dim OpContDal As New OpConsultDAL
    ' Stays False unless the update and close both complete. The single Return after Finally hands
    ' back whichever value it holds.
    Dim bool As Boolean
    Try
      sClinicalUser = App.GetClinicalUser()

      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      ' Same consultation rule as Save: skipped for "CD"; for outpatients, an existing
      ' consultation is reused or a new one saved.
      If _Pagefrom <> "CD" Then
        If _spDto.Pat_type = "O" Then
          OpContDto = OpContDal.GetOpConsultation(_spDto.VisitSlNo, _spDto.ptno, _spDto.docode, "N")
          If OpContDto.OpnKey = 0 Then
            _OpConsultDto = OpContDal.Save(_OpConsultDto, oDbConnection, oTrans, "")

          Else
            _OpConsultDto = OpContDto
          End If

        End If
      End If
      ' The connection is closed and reopened before the update, and no transaction is begun on
      ' it, so the update commits on its own as soon as it runs.
      oDbConnection.Close()

      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection

      ' No status check precedes this update, so rows at 'B' or 'D' are rewritten too; the status
      ' column itself is not part of the SET list.
      sExists = "update " & sClinicalUser & "eye_examination set "
      sExists = sExists & "pt_no='" & SqlText(_spDto.ptno) & "',do_code='" & SqlText(_spDto.docode) & "',eye_eddate=sysdate,"
      ' The user code goes to a different column depending on the page: us_code from
      ' _spDto.us_code normally, and EYC_USCODE from _spDto.NSUS_code when the page is "CD".
      If _Pagefrom <> "CD" Then
        sExists = sExists & " us_code='" & SqlText(_spDto.us_code) & "',"
      Else
        sExists = sExists & " EYC_USCODE='" & SqlText(_spDto.NSUS_code) & "',"
      End If
      ' Every value from here on passes through SqlText. A Nothing property writes an empty
      ' literal, an apostrophe in free text is doubled, and a blank form field overwrites the
      ' stored value.
      sExists = sExists & "eec_covertestleft='" & SqlText(_spDto.CtestL) & "',eec_covertestright='" & SqlText(_spDto.CTestR) & "',"
      sExists = sExists & "eec_occumoveleft='" & SqlText(_spDto.OMoveL) & "',eec_occumoveright='" & SqlText(_spDto.OMoveR) & "',"
      ' SQL does not depend on the order of SET assignments, so these lines can be regrouped,
      ' provided every assignment but the last ends with a comma.
      sExists = sExists & "eec_pupreactionleft='" & SqlText(_spDto.PReactionL) & "',eec_pupreactionright='" & SqlText(_spDto.PReactionR) & "',eec_armodsph='" & SqlText(_spDto.armSphR) & "',eec_armodcyl='" & SqlText(_spDto.armCylR) & "',"
      sExists = sExists & "eec_armodaxis='" & SqlText(_spDto.armAxisR) & "',eec_armossph='" & SqlText(_spDto.armSphL) & "',eec_armoscyl='" & SqlText(_spDto.armCylL) & "',eec_armosaxis='" & SqlText(_spDto.armAxisL) & "',eec_pgpodsph='" & SqlText(_spDto.PgpSphR) & "',"
      sExists = sExists & "eec_pgpodcyl='" & SqlText(_spDto.PgpCylR) & "',eec_pgpodaxis='" & SqlText(_spDto.PgpAxisR) & "',eec_pgpod4='" & SqlText(_spDto.PgpVisionR) & "',eec_pgpossph='" & SqlText(_spDto.PgpSphL) & "',eec_pgposcyl='" & SqlText(_spDto.PgpCylL) & "',"
      sExists = sExists & "eec_pgposaxis='" & SqlText(_spDto.PgpAxisL) & "',eec_pgpos4='" & SqlText(_spDto.PgpVisionL) & "',eec_uavod1='" & SqlText(_spDto.UavSPhR) & "',eec_uavod2='" & SqlText(_spDto.UavCylR) & "',eec_uavos1='" & SqlText(_spDto.UavSphL) & "',"
      sExists = sExists & "eec_uavos2='" & SqlText(_spDto.UavCylL) & "',eec_phod='" & SqlText(_spDto.UavPhR) & "',eec_phos='" & SqlText(_spDto.UavPhL) & "',eec_subcorrectionodsph='" & SqlText(_spDto.SubcSphR) & "',eec_subcorrectionodcyl='" & SqlText(_spDto.SubcCylR) & "',"
      sExists = sExists & "eec_subcorrectionodaxis='" & SqlText(_spDto.SubcAxisR) & "',eec_subcorrectionod='" & SqlText(_spDto.SubcVisionR) & "',eec_subcorrectionossph='" & SqlText(_spDto.SubcSphL) & "',"
      sExists = sExists & "eec_subcorrectionoscyl='" & SqlText(_spDto.SubcCylL) & "',eec_subcorrectionosaxis='" & SqlText(_spDto.SubcAxisL) & "',eec_subcorrectionos ='" & SqlText(_spDto.SubcVisionL) & "',"
      sExists = sExists & "eec_pmtodsph='" & SqlText(_spDto.PmtSphR) & "',eec_pmtodcyl='" & SqlText(_spDto.PmtCylR) & "',eec_pmtodaxis='" & SqlText(_spDto.PmtAxisR) & "',eec_pmtod='" & SqlText(_spDto.PmtVisionR) & "', eec_pmtossph='" & SqlText(_spDto.PmtSphL) & "',"
      sExists = sExists & " eec_pmtoscyl='" & SqlText(_spDto.PmtCylL) & "',eec_pmtosaxis='" & SqlText(_spDto.PmtAxisL) & "', eec_pmtos='" & SqlText(_spDto.PmtVisionL) & "', eec_retinoscopyodv='" & SqlText(_spDto.RetinoRV) & "',"
      sExists = sExists & "eec_retinoscopyodh ='" & SqlText(_spDto.RetinoRH) & "', eec_retinoscopyosv='" & SqlText(_spDto.RetinoLV) & "', eec_retinoscopyosh ='" & SqlText(_spDto.RetinoLH) & "',eec_accodsph ='" & SqlText(_spDto.AccSphR) & "',"
      sExists = sExists & " eec_accodcyl='" & SqlText(_spDto.AccCylR) & "',eec_accodaxis='" & SqlText(_spDto.AccAxisR) & "',eec_accod='" & SqlText(_spDto.AccVisionR) & "',eec_accossph='" & SqlText(_spDto.AccSphL) & "', eec_accoscyl='" & SqlText(_spDto.AccCylL) & "',"
      ' The two duration columns come from separate properties, PgDurationtxt and PgDurationddl,
      ' and are stored side by side without being combined.
      sExists = sExists & "eec_accosaxis='" & SqlText(_spDto.AccAxisL) & "',eec_accos='" & SqlText(_spDto.AccVisionL) & "',eec_pgduration1='" & SqlText(_spDto.PgDurationtxt) & "',eec_pgduration2='" & SqlText(_spDto.PgDurationddl) & "',eec_pgpaddod1='" & SqlText(_spDto.PgpAddR) & "',"
      sExists = sExists & "eec_pgpaddod2='" & SqlText(_spDto.PgpAddVisionR) & "',eec_pgpaddos1='" & SqlText(_spDto.PgpAddL) & "',eec_pgpaddos2='" & SqlText(_spDto.PgpAddVisionL) & "',eec_drugdialation='" & SqlText(_spDto.Drug) & "',"
      sExists = sExists & "eec_subcorrectionaddod1='" & SqlText(_spDto.SubcAddR) & "',eec_subcorrectionaddod2='" & SqlText(_spDto.SubcAddVisionR) & "',eec_subcorrectionaddos1='" & SqlText(_spDto.SubcAddL) & "',"
      sExists = sExists & "eec_subcorrectionaddos2='" & SqlText(_spDto.SubcAddVisionL) & "',eec_pmtaddod1='" & SqlText(_spDto.PmtAddR) & "',eec_pmtaddod2='" & SqlText(_spDto.PmtAddVisionR) & "',eec_pmtaddos1='" & SqlText(_spDto.PmtAddL) & "',"
      sExists = sExists & "eec_pmtaddos2='" & SqlText(_spDto.PmtAddVisionL) & "',eec_accaddod1='" & SqlText(_spDto.AccAddR) & "',eec_accaddod2='" & SqlText(_spDto.AccAddVisionR) & "',eec_accaddos1='" & SqlText(_spDto.AccAddL) & "',eec_accaddos2='" & SqlText(_spDto.AccAddVisionL) & "',"
      sExists = sExists & "eec_iopnctod1='" & SqlText(_spDto.IopNctR) & "',eec_iopnctod2='" & SqlText(_spDto.IopVisionR) & "',eec_iopnctos1='" & SqlText(_spDto.IopNctL) & "',eec_iopnctos2='" & SqlText(_spDto.IopVisionL) & "',eec_iopschod1='" & SqlText(_spDto.IopSphR) & "',"
      sExists = sExists & "eec_iopschod2='" & SqlText(_spDto.IopSphL) & "',eec_iopschos1='" & SqlText(_spDto.IopsphVisionR) & "',eec_iopschos2='" & SqlText(_spDto.IopsphVisionL) & "',eec_iopatod1='" & SqlText(_spDto.IopAtR) & "',eec_iopatod2='" & SqlText(_spDto.IopAtVisionR) & "',"
      sExists = sExists & "eec_iopatos1='" & SqlText(_spDto.IopAtL) & "',eec_iopatos2='" & SqlText(_spDto.IopAtVisionL) & "',eec_service='" & SqlText(_spDto.Service) & "',eec_comment ='" & SqlText(_spDto.Comment) & "',"
      ' The EEN_ values are still sent as quoted text. GetEyeExamination reads many of these
      ' columns back through nvl(...,0), so a stored null is returned to readers as 0.
      sExists = sExists & "EEN_SCHIOTZRE='" & SqlText(_spDto.EEN_SCHIOTZRE) & "',EEN_SCHIOTZLE='" & SqlText(_spDto.EEN_SCHIOTZLE) & "',EEN_DUCTRE='" & SqlText(_spDto.EEN_DUCTRE) & "',"
      sExists = sExists & "EEN_DUCTLE='" & SqlText(_spDto.EEN_DUCTLE) & "',EEN_CCTRE='" & SqlText(_spDto.EEN_CCTRE) & "',EEN_CCTLE='" & SqlText(_spDto.EEN_CCTLE) & "',"
      sExists = sExists & "EEN_ACONST='" & SqlText(_spDto.EEN_ACONST) & "',EEN_VRE='" & SqlText(_spDto.EEN_VRE) & "',EEN_VLE='" & SqlText(_spDto.EEN_VLE) & "',"
      sExists = sExists & "EEN_HRE='" & SqlText(_spDto.EEN_HRE) & "',EEN_HLE='" & SqlText(_spDto.EEN_HLE) & "',EEN_AXILENGTHRE='" & SqlText(_spDto.EEN_AXILENGTHRE) & "',"
      sExists = sExists & "EEN_AXILENGTHLE='" & SqlText(_spDto.EEN_AXILENGTHLE) & "',EEC_PCIOLPRE='" & SqlText(_spDto.EEC_PCIOLPRE) & "',EEC_PCIOLPLE='" & SqlText(_spDto.EEC_PCIOLPLE) & "',"
      sExists = sExists & "EEC_ACIOLPRE='" & SqlText(_spDto.EEC_ACIOLPRE) & "',EEC_ACIOLPLE='" & SqlText(_spDto.EEC_ACIOLPLE) & "',EEC_ACONSTRE='" & SqlText(_spDto.EEC_ACONSTRE) & "',"
      sExists = sExists & "EEN_IOLPOWER='" & SqlText(_spDto.EEN_IOLPOWER) & "',EEN_COLORVISIONRE='" & SqlText(_spDto.EEN_COLORVISIONRE) & "',EEN_COLORVISIONLE='" & SqlText(_spDto.EEN_COLORVISIONLE) & "', "
      ' The EEC_DIAL block writes paired OD and OS columns per test group, one assignment per
      ' line. A new field needs a line here and a matching entry in the GetEyeExamination select
      ' list if it is to be read back.
      sExists = sExists & "EEC_DIALWetretODV ='" & SqlText(_spDto.EEC_DIALWetretODV) & "',"
      sExists = sExists & "EEC_DIALWetretODH ='" & SqlText(_spDto.EEC_DIALWetretODH) & "',"
      sExists = sExists & "EEC_DIALWetretOSV ='" & SqlText(_spDto.EEC_DIALWetretOSV) & "',"
      sExists = sExists & "EEC_DIALWetretOSH ='" & SqlText(_spDto.EEC_DIALWetretOSH) & "',"
      sExists = sExists & "EEC_DIALSubjODSPH ='" & SqlText(_spDto.EEC_DIALSubjODSPH) & "',"
      sExists = sExists & "EEC_DIALSubjOSSPH ='" & SqlText(_spDto.EEC_DIALSubjOSSPH) & "',"
      sExists = sExists & "EEC_DIALSubjODCYL ='" & SqlText(_spDto.EEC_DIALSubjODCYL) & "',"
      sExists = sExists & "EEC_DIALSubjOSCYL ='" & SqlText(_spDto.EEC_DIALSubjOSCYL) & "',"
      sExists = sExists & "EEC_DIALSubjODAxis ='" & SqlText(_spDto.EEC_DIALSubjODAxis) & "',"
      sExists = sExists & "EEC_DIALSubjOSAxis ='" & SqlText(_spDto.EEC_DIALSubjOSAxis) & "',"
      sExists = sExists & "EEC_DIALSubjADDOD ='" & SqlText(_spDto.EEC_DIALSubjADDOD) & "',"
      sExists = sExists & "EEC_DIALSubjADDOS ='" & SqlText(_spDto.EEC_DIALSubjADDOS) & "',"
      sExists = sExists & "EEC_DIALPMTODSPH ='" & SqlText(_spDto.EEC_DIALPMTODSPH) & "',"
      sExists = sExists & "EEC_DIALPMTOSSPH ='" & SqlText(_spDto.EEC_DIALPMTOSSPH) & "',"
      sExists = sExists & "EEC_DIALPMTODCYL ='" & SqlText(_spDto.EEC_DIALPMTODCYL) & "',"
      sExists = sExists & "EEC_DIALPMTOSCYL ='" & SqlText(_spDto.EEC_DIALPMTOSCYL) & "',"
      sExists = sExists & "EEC_DIALPMTODAxis ='" & SqlText(_spDto.EEC_DIALPMTODAxis) & "',"
      sExists = sExists & "EEC_DIALPMTOSAxis ='" & SqlText(_spDto.EEC_DIALPMTOSAxis) & "',"
      sExists = sExists & "EEC_DIALPMTADDOD ='" & SqlText(_spDto.EEC_DIALPMTADDOD) & "',"
      sExists = sExists & "EEC_DIALPMTADDOS ='" & SqlText(_spDto.EEC_DIALPMTADDOS) & "',"
      sExists = sExists & "EEC_DIALACCODSPH ='" & SqlText(_spDto.EEC_DIALACCODSPH) & "',"
      sExists = sExists & "EEC_DIALACCOSSPH ='" & SqlText(_spDto.EEC_DIALACCOSSPH) & "',"
      sExists = sExists & "EEC_DIALACCODCYL ='" & SqlText(_spDto.EEC_DIALACCODCYL) & "',"
      sExists = sExists & "EEC_DIALACCOSCYL ='" & SqlText(_spDto.EEC_DIALACCOSCYL) & "',"
      sExists = sExists & "EEC_DIALACCODAxis ='" & SqlText(_spDto.EEC_DIALACCODAxis) & "',"
      sExists = sExists & "EEC_DIALACCOSAxis ='" & SqlText(_spDto.EEC_DIALACCOSAxis) & "',"
      sExists = sExists & "EEC_DIALACCADDOD ='" & SqlText(_spDto.EEC_DIALACCADDOD) & "',"
      sExists = sExists & "EEC_DIALACCADDOS ='" & SqlText(_spDto.EEC_DIALACCADDOS) & "',"
      ' The ...sel columns are stored apart from the values they accompany and are written
      ' unconditionally, like every other column in this statement except EEC_DIPCHART.
      sExists = sExists & "EEC_DIALSubjODSel ='" & SqlText(_spDto.EEC_DIALSubjODSel) & "',"
      sExists = sExists & "EEC_DIALSubjOSsel ='" & SqlText(_spDto.EEC_DIALSubjOSsel) & "',"
      sExists = sExists & "EEC_DIALSubjADDODSel ='" & SqlText(_spDto.EEC_DIALSubjADDODSel) & "',"
      sExists = sExists & "EEC_DIALSubjADDOSSel ='" & SqlText(_spDto.EEC_DIALSubjADDOSSel) & "',"
      sExists = sExists & "EEC_DIALPMTODsel ='" & SqlText(_spDto.EEC_DIALPMTODsel) & "',"
      sExists = sExists & "EEC_DIALPMTOSsel ='" & SqlText(_spDto.EEC_DIALPMTOSsel) & "',"
      sExists = sExists & "EEC_DIALPMTADDODsel ='" & SqlText(_spDto.EEC_DIALPMTADDODsel) & "',"
      sExists = sExists & "EEC_DIALPMTADDOSsel ='" & SqlText(_spDto.EEC_DIALPMTADDOSsel) & "',"
      sExists = sExists & "EEC_DIALACCODsel ='" & SqlText(_spDto.EEC_DIALACCODsel) & "',"
      sExists = sExists & "EEC_DIALACCOSsel ='" & SqlText(_spDto.EEC_DIALACCOSsel) & "',"
      sExists = sExists & "EEC_DIALACCADDODsel ='" & SqlText(_spDto.EEC_DIALACCADDODsel) & "',"
      sExists = sExists & "EEC_DIALACCADDOSsel ='" & SqlText(_spDto.EEC_DIALACCADDOSsel) & "',"
      sExists = sExists & "EEC_DIALODDV ='" & SqlText(_spDto.EEC_DIALODDV) & "',"
      sExists = sExists & "EEC_DIALODNV ='" & SqlText(_spDto.EEC_DIALODNV) & "',"
      sExists = sExists & "EEC_DIALODsel ='" & SqlText(_spDto.EEC_DIALODsel) & "',"
      sExists = sExists & "EEC_DIALOSDV ='" & SqlText(_spDto.EEC_DIALOSDV) & "',"
      sExists = sExists & "EEC_DIALOSNV ='" & SqlText(_spDto.EEC_DIALOSNV) & "',"
      sExists = sExists & "EEC_DIALOSsel ='" & SqlText(_spDto.EEC_DIALOSsel) & "',"
      sExists = sExists & "EEC_DIALService ='" & SqlText(_spDto.EEC_DIALService) & "',"
      sExists = sExists & "EEC_DIALcomment='" & SqlText(_spDto.EEC_DIALcomment) & "',"
      ' The DialArm columns each have a matching entry in the GetEyeExamination select list, so
      ' renaming one here means renaming it there as well.
      sExists = sExists & "EEC_DialArmSphOD='" & SqlText(_spDto.EEC_DialArmSphOD) & "',"
      sExists = sExists & "EEC_DialArmCylOD='" & SqlText(_spDto.EEC_DialArmCylOD) & "',"
      sExists = sExists & "EEC_DialArmSphOS='" & SqlText(_spDto.EEC_DialArmSphOS) & "',"
      sExists = sExists & "EEC_DialArmCylOS='" & SqlText(_spDto.EEC_DialArmCylOS) & "',"
      sExists = sExists & "EEC_DialArmAxisOD='" & SqlText(_spDto.EEC_DialArmAxisOD) & "',"
      sExists = sExists & "EEC_DialArmAxisOS='" & SqlText(_spDto.EEC_DialArmAxisOS) & "', "
      ' EEN_SchimerTestOD/OS and EEN_TonoNPC/NPL are among the columns GetEyeExamination wraps in
      ' nvl(...,0); the EEC_ text columns around them come back as stored.
      sExists = sExists & "EEC_AConstplus='" & SqlText(_spDto.EEC_AConstplus) & "',"
      sExists = sExists & "EEN_SchimerTestOD='" & SqlText(_spDto.EEN_SchimerTestOD) & "',"
      sExists = sExists & "EEN_SchimerTestOS='" & SqlText(_spDto.EEN_SchimerTestOS) & "',"
      sExists = sExists & "EEC_ConealSensOD='" & SqlText(_spDto.EEC_ConealSensOD) & "',"
      sExists = sExists & "EEC_ConealSensOS='" & SqlText(_spDto.EEC_ConealSensOS) & "',"
      sExists = sExists & "EEC_TonoOM='" & SqlText(_spDto.EEC_TonoOM) & "',"
      sExists = sExists & "EEC_TonoCT='" & SqlText(_spDto.EEC_TonoCT) & "',"
      sExists = sExists & "EEN_TonoNPC='" & SqlText(_spDto.EEN_TonoNPC) & "',"
      sExists = sExists & "EEN_TonoNPL='" & SqlText(_spDto.EEN_TonoNPL) & "',"
      sExists = sExists & "EEC_TonoComments='" & SqlText(_spDto.EEC_TonoComments) & "',"
      sExists = sExists & "EEC_ContraSensOD='" & SqlText(_spDto.EEC_ContraSensOD) & "',"
      sExists = sExists & "EEC_ContraSensOS='" & SqlText(_spDto.EEC_ContraSensOS) & "',"
      sExists = sExists & "EEC_ConfrontOD='" & SqlText(_spDto.EEC_ConfrontOD) & "',"
      sExists = sExists & "EEC_ConfrontOS='" & SqlText(_spDto.EEC_ConfrontOS) & "', "
      ' Property names and column names differ in this group (AidedavSPhR goes to EEC_AVOD1,
      ' AidedavPhL to EEC_APHOS), so the mapping has to be read line by line rather than inferred
      ' from names.
      sExists = sExists & " EEC_AVOD1='" & SqlText(_spDto.AidedavSPhR) & "',EEC_AVOD2='" & SqlText(_spDto.AidedavCylR) & "',EEC_AVOS1 ='" & SqlText(_spDto.AidedavSphL) & "',"
      sExists = sExists & "EEC_AVOS2='" & SqlText(_spDto.AidedavCylL) & "',EEC_APHOD='" & SqlText(_spDto.AidedavPhR) & "',EEC_APHOS ='" & SqlText(_spDto.AidedavPhL) & "',"
      ' From here the property names match the column names exactly; L-prefixed columns take the L
      ' properties and R-prefixed columns the R properties.
      sExists = sExists & "  EEC_LANTESEGMENT= '" & SqlText(_spDto.EEC_LANTESEGMENT) & "',"
      sExists = sExists & "  EEC_RANTESEGMENT='" & SqlText(_spDto.EEC_RANTESEGMENT) & "',"
      sExists = sExists & "  EEC_LEFTLENS='" & SqlText(_spDto.EEC_LEFTLENS) & "',"
      sExists = sExists & "  EEC_RIGHTLENS ='" & SqlText(_spDto.EEC_RIGHTLENS) & "',"
      sExists = sExists & "  EEC_LEXTRAOCMOVEMENT ='" & SqlText(_spDto.EEC_LEXTRAOCMOVEMENT) & "',"
      sExists = sExists & "  EEC_REXTRAOCMOVEMENT ='" & SqlText(_spDto.EEC_REXTRAOCMOVEMENT) & "',"
      sExists = sExists & "  EEC_LFUNEXAMDILATED ='" & SqlText(_spDto.EEC_LFUNEXAMDILATED) & "' ,"
      sExists = sExists & "  EEC_RFUNEXAMDILATED ='" & SqlText(_spDto.EEC_RFUNEXAMDILATED) & "',"
      sExists = sExists & "  EEC_LFUNEXAMUNDILATED ='" & SqlText(_spDto.EEC_LFUNEXAMUNDILATED) & "',"
      sExists = sExists & "  EEC_RFUNEXAMUNDILATED ='" & SqlText(_spDto.EEC_RFUNEXAMUNDILATED) & "',"
      sExists = sExists & "  EEC_LINDIRCTOPH ='" & SqlText(_spDto.EEC_LINDIRCTOPH) & "',"
      sExists = sExists & "  EEC_RINDIRCTOPH ='" & SqlText(_spDto.EEC_RINDIRCTOPH) & "',"
      sExists = sExists & "  EEC_LGONIOSCOPY ='" & SqlText(_spDto.EEC_LGONIOSCOPY) & "',"
      sExists = sExists & "  EEC_RGONIOSCOPY='" & SqlText(_spDto.EEC_RGONIOSCOPY) & "', "
      sExists = sExists & "  EEC_AnteriorChambR  ='" & SqlText(_spDto.EEC_AnteriorChambR) & "',"
      sExists = sExists & "  EEC_AnteriorChambL ='" & SqlText(_spDto.EEC_AnteriorChambL) & "', "
      sExists = sExists & "  EEC_CorneaR  ='" & SqlText(_spDto.EEC_CorneaR) & "',"
      sExists = sExists & "  EEC_CorneaL  ='" & SqlText(_spDto.EEC_CorneaL) & "',"
      sExists = sExists & "  EEC_pgtype   ='" & SqlText(_spDto.EEC_pgtype) & "',"
      sExists = sExists & "  EEC_dry ='" & SqlText(_spDto.EEC_dry) & "',"
      sExists = sExists & "  EEC_dialted ='" & SqlText(_spDto.EEC_dialted) & "',"
      sExists = sExists & "  EEC_ATTR ='" & SqlText(_spDto.EEC_ATTR) & "',"
      sExists = sExists & "  EEC_ATTL ='" & SqlText(_spDto.EEC_ATTL) & "',"
      ' Six columns pair R and L values for sph, cyl and axis under the R11/L11 names used on both
      ' the property and the column side.
      sExists = sExists & "  EEC_armSphR11  ='" & SqlText(_spDto.EEC_armSphR11) & "',"
      sExists = sExists & "  EEC_spharmL11  ='" & SqlText(_spDto.EEC_spharmL11) & "',"
      sExists = sExists & "  EEC_cylarmR11  ='" & SqlText(_spDto.EEC_cylarmR11) & "',"
      sExists = sExists & "  EEC_cylarmL11  ='" & SqlText(_spDto.EEC_cylarmL11) & "',"
      sExists = sExists & "  EEC_axisarmR11  ='" & SqlText(_spDto.EEC_axisarmR11) & "',"
      sExists = sExists & "  EEC_axisarmL11  ='" & SqlText(_spDto.EEC_axisarmL11) & "',"
      ' The DA and DAL columns mirror each other for the two sides, from EEC_spDA and EEC_sphDAL
      ' through EEC_dialacctR and EEC_dialacctL.
      sExists = sExists & "  EEC_spDA ='" & SqlText(_spDto.EEC_spDA) & "',"
      sExists = sExists & "  EEC_cylDA ='" & SqlText(_spDto.EEC_cylDA) & "',"
      sExists = sExists & "  EEC_pwrDA ='" & SqlText(_spDto.EEC_pwrDA) & "',"
      sExists = sExists & "  EEC_dialaccR ='" & SqlText(_spDto.EEC_dialaccR) & "',"
      sExists = sExists & "  EEC_addDA ='" & SqlText(_spDto.EEC_addDA) & "',"
      sExists = sExists & "  EEC_dialacctR ='" & SqlText(_spDto.EEC_dialacctR) & "',"
      sExists = sExists & "  EEC_sphDAL ='" & SqlText(_spDto.EEC_sphDAL) & "',"
      sExists = sExists & "  EEC_cylDAL ='" & SqlText(_spDto.EEC_cylDAL) & "',"
      sExists = sExists & "  EEC_pwrDAL ='" & SqlText(_spDto.EEC_pwrDAL) & "',"
      sExists = sExists & "  EEC_dialaccL ='" & SqlText(_spDto.EEC_dialaccL) & "',"
      sExists = sExists & "  EEC_addDAL ='" & SqlText(_spDto.EEC_addDAL) & "',"
      sExists = sExists & "  EEC_dialacctL ='" & SqlText(_spDto.EEC_dialacctL) & "',"
      ' Eight R and eight L Retino columns, numbered 1 to 8. Each is independent, so any subset
      ' can be blank without affecting the others.
      sExists = sExists & "  EEC_RetinoR1 ='" & SqlText(_spDto.EEC_RetinoR1) & "',"
      sExists = sExists & "  EEC_RetinoR2 ='" & SqlText(_spDto.EEC_RetinoR2) & "',"
      sExists = sExists & "  EEC_RetinoR3 ='" & SqlText(_spDto.EEC_RetinoR3) & "',"
      sExists = sExists & "  EEC_RetinoR4 ='" & SqlText(_spDto.EEC_RetinoR4) & "',"
      sExists = sExists & "  EEC_RetinoR5 ='" & SqlText(_spDto.EEC_RetinoR5) & "',"
      sExists = sExists & "  EEC_RetinoR6 ='" & SqlText(_spDto.EEC_RetinoR6) & "',"
      sExists = sExists & "  EEC_RetinoR7 ='" & SqlText(_spDto.EEC_RetinoR7) & "',"
      sExists = sExists & "  EEC_RetinoR8 ='" & SqlText(_spDto.EEC_RetinoR8) & "',"
      sExists = sExists & "  EEC_RetinoL1 ='" & SqlText(_spDto.EEC_RetinoL1) & "',"
      sExists = sExists & "  EEC_RetinoL2 ='" & SqlText(_spDto.EEC_RetinoL2) & "',"
      sExists = sExists & "  EEC_RetinoL3 ='" & SqlText(_spDto.EEC_RetinoL3) & "',"
      sExists = sExists & "  EEC_RetinoL4 ='" & SqlText(_spDto.EEC_RetinoL4) & "',"
      sExists = sExists & "  EEC_RetinoL5 ='" & SqlText(_spDto.EEC_RetinoL5) & "',"
      sExists = sExists & "  EEC_RetinoL6 ='" & SqlText(_spDto.EEC_RetinoL6) & "',"
      sExists = sExists & "  EEC_RetinoL7 ='" & SqlText(_spDto.EEC_RetinoL7) & "',"
      sExists = sExists & "  EEC_RetinoL8 ='" & SqlText(_spDto.EEC_RetinoL8) & "',"
      sExists = sExists & "  EEC_DRYACCEPTANCEOD  ='" & SqlText(_spDto.EEC_DRYACCEPTANCEOD) & "',"
      sExists = sExists & "  EEC_DRYACCEPTANCEOS  ='" & SqlText(_spDto.EEC_DRYACCEPTANCEOS) & "',"
      sExists = sExists & "  EEC_DRYACCEPTANCEADDOD ='" & SqlText(_spDto.EEC_DRYACCEPTANCEADDOD) & "',"
      sExists = sExists & "  EEC_DRYACCEPTANCEADDOS  ='" & SqlText(_spDto.EEC_DRYACCEPTANCEADDOS) & "',"
      ' k1 and k2 each have m, dio and axis values, stored once unsuffixed and once with an L
      ' suffix, giving twelve columns.
      sExists = sExists & "  EEC_k1m   ='" & SqlText(_spDto.EEC_k1m) & "',"
      sExists = sExists & "  EEC_k1dio    ='" & SqlText(_spDto.EEC_k1dio) & "',"
      sExists = sExists & "  EEC_k1axis    ='" & SqlText(_spDto.EEC_k1axis) & "',"
      sExists = sExists & "  EEC_k1mL    ='" & SqlText(_spDto.EEC_k1mL) & "',"
      sExists = sExists & "  EEC_k1dioL    ='" & SqlText(_spDto.EEC_k1dioL) & "',"
      sExists = sExists & "  EEC_k1axisL   ='" & SqlText(_spDto.EEC_k1axisL) & "',"
      sExists = sExists & "  EEC_k2m    ='" & SqlText(_spDto.EEC_k2m) & "',"
      sExists = sExists & "  EEC_k2dio   ='" & SqlText(_spDto.EEC_k2dio) & "',"
      sExists = sExists & "  EEC_k2axis    ='" & SqlText(_spDto.EEC_k2axis) & "',"
      sExists = sExists & "  EEC_k2mL  ='" & SqlText(_spDto.EEC_k2mL) & "',"
      sExists = sExists & "  EEC_k2dioL  ='" & SqlText(_spDto.EEC_k2dioL) & "',"
      sExists = sExists & "  EEC_k2axisL   ='" & SqlText(_spDto.EEC_k2axisL) & "',"
      sExists = sExists & "  EEC_cylpwr   ='" & SqlText(_spDto.EEC_cylpwr) & "',"
      sExists = sExists & "  EEC_cylaxis   ='" & SqlText(_spDto.EEC_cylaxis) & "',"
      sExists = sExists & "  EEC_cylpwrL   ='" & SqlText(_spDto.EEC_cylpwrL) & "',"
      sExists = sExists & "  EEC_cylaxisL   ='" & SqlText(_spDto.EEC_cylaxisL) & "',"
      sExists = sExists & "  EEC_RAMOD   ='" & SqlText(_spDto.EEC_RAMOD) & "',"
      sExists = sExists & "  EEC_RAMOS   ='" & SqlText(_spDto.EEC_RAMOS) & "',"
      sExists = sExists & "  EEC_POTOD   ='" & SqlText(_spDto.EEC_POTOD) & "',"
      sExists = sExists & "  EEC_POTOS   ='" & SqlText(_spDto.EEC_POTOS) & "',"
      sExists = sExists & "  EEC_POPUDiameterOD   ='" & SqlText(_spDto.EEC_POPUDiameterOD) & "',"
      sExists = sExists & "  EEC_POPUDiameterOS   ='" & SqlText(_spDto.EEC_POPUDiameterOS) & "',"
      sExists = sExists & "  EEC_pachymetryOD   ='" & SqlText(_spDto.EEC_pachymetryOD) & "',"
      sExists = sExists & "  EEC_pachymetryOS   ='" & SqlText(_spDto.EEC_pachymetryOS) & "',"
      sExists = sExists & "  EEC_pachymetryCOD   ='" & SqlText(_spDto.EEC_pachymetryCOD) & "',"
      sExists = sExists & "  EEC_pachymetryCOS   ='" & SqlText(_spDto.EEC_pachymetryCOS) & "',"
      sExists = sExists & "  EEC_syringingOD   ='" & SqlText(_spDto.EEC_syringingOD) & "',"
      sExists = sExists & "  EEC_syringingOS   ='" & SqlText(_spDto.EEC_syringingOS) & "',"
      sExists = sExists & "  EEC_amslerOD   ='" & SqlText(_spDto.EEC_amslerOD) & "',"
      sExists = sExists & "  EEC_amslerOS   ='" & SqlText(_spDto.EEC_amslerOS) & "',"
      sExists = sExists & "  EEC_prelcomment   ='" & SqlText(_spDto.EEC_prelcomment) & "',"
      ' Slit lamp, dilated and undilated, and ophthalmology entries follow, still with a comma
      ' after each because further assignments always come after them.
      sExists = sExists & "  EEC_SlitLampR   ='" & SqlText(_spDto.EEC_SlitLampR) & "',"
      sExists = sExists & "  EEC_SlitLampL   ='" & SqlText(_spDto.EEC_SlitLampL) & "',"
      sExists = sExists & "  EEC_dialated    ='" & SqlText(_spDto.EEC_dialated) & "',"
      sExists = sExists & "  EEC_undialated   ='" & SqlText(_spDto.EEC_undialated) & "',"
      sExists = sExists & "  EEC_OphthalmologyDR   ='" & SqlText(_spDto.EEC_OphthalmologyDR) & "',"
      sExists = sExists & "  EEC_OphthalmologyDL   ='" & SqlText(_spDto.EEC_OphthalmologyDL) & "',"
      sExists = sExists & "  EEC_CornealReflex  ='" & SqlText(_spDto.EEC_CornealReflex) & "',"
      sExists = sExists & "  EEC_covertestdis  ='" & SqlText(_spDto.EEC_covertestdis) & "',"
      sExists = sExists & "  EEC_covertestnear  ='" & SqlText(_spDto.EEC_covertestnear) & "',"
      sExists = sExists & "  EEC_npcrcvrypoint ='" & SqlText(_spDto.EEC_npcrcvrypoint) & "',"
      sExists = sExists & "  EEC_npaR ='" & SqlText(_spDto.EEC_npaR) & "',"
      sExists = sExists & "  EEC_npaL  ='" & SqlText(_spDto.EEC_npaL) & "',"
      sExists = sExists & "  EEC_blurR  ='" & SqlText(_spDto.EEC_blurR) & "',"
      sExists = sExists & "  EEC_blurL  ='" & SqlText(_spDto.EEC_blurL) & "',"
      sExists = sExists & "  EEC_clrR  ='" & SqlText(_spDto.EEC_clrR) & "',"
      sExists = sExists & "  EEC_clrL  ='" & SqlText(_spDto.EEC_clrL) & "',"
      sExists = sExists & "  EEC_synapFR  ='" & SqlText(_spDto.EEC_synapFR) & "',"
      sExists = sExists & "  EEC_synapFL  ='" & SqlText(_spDto.EEC_synapFL) & "',"
      sExists = sExists & "  EEN_smp  ='" & SqlText(_spDto.EEN_smp) & "',"
      sExists = sExists & "  EEC_synapADD ='" & SqlText(_spDto.EEC_synapADD) & "',"
      sExists = sExists & "  EEC_synapABD  ='" & SqlText(_spDto.EEC_synapABD) & "',"
      sExists = sExists & "  EEN_fusion ='" & SqlText(_spDto.EEN_fusion) & "',"
      sExists = sExists & "  EEN_Stereopsis  ='" & SqlText(_spDto.EEN_Stereopsis) & "',"
      sExists = sExists & "  EEC_flytestR  ='" & SqlText(_spDto.EEC_flytestR) & "',"
      sExists = sExists & "  EEC_flytestL  ='" & SqlText(_spDto.EEC_flytestL) & "',"
      sExists = sExists & "  EEC_randomR  ='" & SqlText(_spDto.EEC_randomR) & "',"
      sExists = sExists & "  EEC_randomL  ='" & SqlText(_spDto.EEC_randomL) & "',"
      sExists = sExists & "  EEC_pbctDis  ='" & SqlText(_spDto.EEC_pbctDis) & "',"
      sExists = sExists & "  EEC_pbctNear  ='" & SqlText(_spDto.EEC_pbctNear) & "',"
      sExists = sExists & "  EEC_worthdot  ='" & SqlText(_spDto.EEC_worthdot) & "',"
      ' Eight extroc columns per side, numbered 1 to 8, mirroring the Retino layout and read back
      ' by GetEyeExamination under the same names.
      sExists = sExists & "  EEC_extrocR1  ='" & SqlText(_spDto.EEC_extrocR1) & "',"
      sExists = sExists & "  EEC_extrocR2  ='" & SqlText(_spDto.EEC_extrocR2) & "',"
      sExists = sExists & "  EEC_extrocR3  ='" & SqlText(_spDto.EEC_extrocR3) & "',"
      sExists = sExists & "  EEC_extrocR4 ='" & SqlText(_spDto.EEC_extrocR4) & "',"
      sExists = sExists & "  EEC_extrocR5  ='" & SqlText(_spDto.EEC_extrocR5) & "',"
      sExists = sExists & "  EEC_extrocR6  ='" & SqlText(_spDto.EEC_extrocR6) & "',"
      sExists = sExists & "  EEC_extrocR7  ='" & SqlText(_spDto.EEC_extrocR7) & "',"
      sExists = sExists & "  EEC_extrocR8  ='" & SqlText(_spDto.EEC_extrocR8) & "',"
      sExists = sExists & "  EEC_extrocL1  ='" & SqlText(_spDto.EEC_extrocL1) & "',"
      sExists = sExists & "  EEC_extrocL2  ='" & SqlText(_spDto.EEC_extrocL2) & "',"
      sExists = sExists & "  EEC_extrocL3  ='" & SqlText(_spDto.EEC_extrocL3) & "',"
      sExists = sExists & "  EEC_extrocL4  ='" & SqlText(_spDto.EEC_extrocL4) & "',"
      sExists = sExists & "  EEC_extrocL5  ='" & SqlText(_spDto.EEC_extrocL5) & "',"
      sExists = sExists & "  EEC_extrocL6  ='" & SqlText(_spDto.EEC_extrocL6) & "',"
      sExists = sExists & "  EEC_extrocL7  ='" & SqlText(_spDto.EEC_extrocL7) & "',"
      sExists = sExists & "  EEC_extrocL8  ='" & SqlText(_spDto.EEC_extrocL8) & "',"
      sExists = sExists & "  EEC_hesschart  ='" & SqlText(_spDto.EEC_hesschart) & "',"
      sExists = sExists & "  EEC_orthcmnt   ='" & SqlText(_spDto.EEC_orthcmnt) & "',"
      ' EEC_DIPCHART is the one optional assignment in this statement. It is added only when the
      ' property has non-blank text, so an empty value keeps the chart already stored instead of
      ' clearing it.
      If Not _spDto.EEC_DIPCHART.Trim() = "" Then
        sExists = sExists & "  EEC_DIPCHART   ='" & SqlText(_spDto.EEC_DIPCHART) & "',"
      End If
      ' Brand, base, power and diameter are stored in R and L pairs here, a layout repeated below
      ' for the soft and rosek column sets.
      sExists = sExists & "  EEC_LENSTYPE   = '" & SqlText(_spDto.EEC_LENSTYPE) & "',"
      sExists = sExists & "  EEC_lenscmp    ='" & SqlText(_spDto.EEC_lenscmp) & "',"
      sExists = sExists & "  EEC_brndR      ='" & SqlText(_spDto.EEC_brndR) & "',"
      sExists = sExists & " EEC_baseR = '" & SqlText(_spDto.EEC_baseR) & "',"
      sExists = sExists & " EEC_powerR = '" & SqlText(_spDto.EEC_powerR) & "',"
      sExists = sExists & " EEC_diamtrR = '" & SqlText(_spDto.EEC_diamtrR) & "',"
      sExists = sExists & " EEC_brndL = '" & SqlText(_spDto.EEC_brndL) & "',"
      sExists = sExists & " EEC_baseL = '" & SqlText(_spDto.EEC_baseL) & "',"
      sExists = sExists & " EEC_powerL = '" & SqlText(_spDto.EEC_powerL) & "',"
      sExists = sExists & " EEC_diamtrL = '" & SqlText(_spDto.EEC_diamtrL) & "',"
      sExists = sExists & " EEC_disposibility = '" & SqlText(_spDto.EEC_disposibility) & "',"
      sExists = sExists & " EEC_wearinghr = '" & SqlText(_spDto.EEC_wearinghr) & "',"
      sExists = sExists & " EEC_typsolution = '" & SqlText(_spDto.EEC_typsolution) & "',"
      ' The SAR and SAL sets each carry sph, cyl, power, va, acc, add power and add va, written in
      ' the same order for both sides.
      sExists = sExists & " EEC_sphSAR = '" & SqlText(_spDto.EEC_sphSAR) & "',"
      sExists = sExists & " EEC_cylSAR = '" & SqlText(_spDto.EEC_cylSAR) & "',"
      sExists = sExists & " EEC_pwrSAR = '" & SqlText(_spDto.EEC_pwrSAR) & "',"
      sExists = sExists & " EEC_vaSAR = '" & SqlText(_spDto.EEC_vaSAR) & "',"
      sExists = sExists & " EEC_subaccR = '" & SqlText(_spDto.EEC_subaccR) & "',"
      sExists = sExists & " EEC_addpwrSAR = '" & SqlText(_spDto.EEC_addpwrSAR) & "',"
      sExists = sExists & " EEC_addvaSAR = '" & SqlText(_spDto.EEC_addvaSAR) & "',"
      sExists = sExists & " EEC_sphSAL = '" & SqlText(_spDto.EEC_sphSAL) & "',"
      sExists = sExists & " EEC_cylSAL = '" & SqlText(_spDto.EEC_cylSAL) & "',"
      sExists = sExists & " EEC_pwrSAL = '" & SqlText(_spDto.EEC_pwrSAL) & "',"
      sExists = sExists & " EEC_vaSAL = '" & SqlText(_spDto.EEC_vaSAL) & "',"
      sExists = sExists & " EEC_subaccL ='" & SqlText(_spDto.EEC_subaccL) & "',"
      sExists = sExists & " EEC_addpwrSAL ='" & SqlText(_spDto.EEC_addpwrSAL) & "',"
      sExists = sExists & " EEC_addvaSAL ='" & SqlText(_spDto.EEC_addvaSAL) & "',"
      sExists = sExists & " EEN_lenssug = '" & SqlText(_spDto.EEN_lenssug) & "',"
      sExists = sExists & " EEC_softR = '" & SqlText(_spDto.EEC_softR) & "',"
      sExists = sExists & " EEC_softoricR = '" & SqlText(_spDto.EEC_softoricR) & "',"
      sExists = sExists & " EEC_softL = '" & SqlText(_spDto.EEC_softL) & "',"
      sExists = sExists & " EEC_softoricL = '" & SqlText(_spDto.EEC_softoricL) & "',"
      ' Trial values per side follow the same sph, cyl, power, va pattern, plus a lens and add
      ' pair for each side.
      sExists = sExists & " EEC_sphtrialR = '" & SqlText(_spDto.EEC_sphtrialR) & "',"
      sExists = sExists & " EEC_cyltrialR = '" & SqlText(_spDto.EEC_cyltrialR) & "',"
      sExists = sExists & " EEC_pwrtrialR = '" & SqlText(_spDto.EEC_pwrtrialR) & "',"
      sExists = sExists & " EEC_vatrialR = '" & SqlText(_spDto.EEC_vatrialR) & "',"
      sExists = sExists & " EEC_lensOD = '" & SqlText(_spDto.EEC_lensOD) & "',"
      sExists = sExists & " EEC_addpwrR = '" & SqlText(_spDto.EEC_addpwrR) & "',"
      sExists = sExists & " EEC_addvaR = '" & SqlText(_spDto.EEC_addvaR) & "',"
      sExists = sExists & " EEC_sphtrialL = '" & SqlText(_spDto.EEC_sphtrialL) & "',"
      sExists = sExists & " EEC_cyltrialL = '" & SqlText(_spDto.EEC_cyltrialL) & "',"
      sExists = sExists & " EEC_pwrtrialL = '" & SqlText(_spDto.EEC_pwrtrialL) & "',"
      sExists = sExists & " EEC_vatrialL = '" & SqlText(_spDto.EEC_vatrialL) & "',"
      sExists = sExists & " EEC_lensOS = '" & SqlText(_spDto.EEC_lensOS) & "',"
      sExists = sExists & " EEC_addpwrL = '" & SqlText(_spDto.EEC_addpwrL) & "',"
      sExists = sExists & " EEC_addvaL = '" & SqlText(_spDto.EEC_addvaL) & "',"
      sExists = sExists & " EEC_centR = '" & SqlText(_spDto.EEC_centR) & "',"
      sExists = sExists & " EEC_centL = '" & SqlText(_spDto.EEC_centL) & "',"
      sExists = sExists & " EEC_coverageR = '" & SqlText(_spDto.EEC_coverageR) & "',"
      sExists = sExists & " EEC_coverageL = '" & SqlText(_spDto.EEC_coverageL) & "',"
      sExists = sExists & " EEC_movementR = '" & SqlText(_spDto.EEC_movementR) & "',"
      sExists = sExists & " EEC_movementL = '" & SqlText(_spDto.EEC_movementL) & "',"
      sExists = sExists & " EEC_lenscommnt = '" & SqlText(_spDto.EEC_lenscommnt) & "',"
      sExists = sExists & " EEC_softbrndR = '" & SqlText(_spDto.EEC_softbrndR) & "',"
      sExists = sExists & " EEC_softbaseR = '" & SqlText(_spDto.EEC_softbaseR) & "',"
      sExists = sExists & " EEC_softpowerR = '" & SqlText(_spDto.EEC_softpowerR) & "',"
      sExists = sExists & " EEC_softdiamtrR = '" & SqlText(_spDto.EEC_softdiamtrR) & "',"
      sExists = sExists & " EEC_softbrndL = '" & SqlText(_spDto.EEC_softbrndL) & "',"
      sExists = sExists & " EEC_softbaseL = '" & SqlText(_spDto.EEC_softbaseL) & "',"
      sExists = sExists & " EEC_softpowerL = '" & SqlText(_spDto.EEC_softpowerL) & "',"
      sExists = sExists & " EEC_softdiamtrL = '" & SqlText(_spDto.EEC_softdiamtrL) & "',"
      ' RoseK cent, stab, mov and stat are stored per side, with one shared comment column for
      ' both.
      sExists = sExists & " EEC_RoseKcentR = '" & SqlText(_spDto.EEC_RoseKcentR) & "',"
      sExists = sExists & " EEC_RoseKcentL = '" & SqlText(_spDto.EEC_RoseKcentL) & "',"
      sExists = sExists & " EEC_RoseKstabR = '" & SqlText(_spDto.EEC_RoseKstabR) & "',"
      sExists = sExists & " EEC_RoseKstabL = '" & SqlText(_spDto.EEC_RoseKstabL) & "',"
      sExists = sExists & " EEC_RoseKmovR = '" & SqlText(_spDto.EEC_RoseKmovR) & "',"
      sExists = sExists & " EEC_RoseKmovL = '" & SqlText(_spDto.EEC_RoseKmovL) & "',"
      sExists = sExists & " EEC_RoseKstatR = '" & SqlText(_spDto.EEC_RoseKstatR) & "',"
      sExists = sExists & " EEC_RoseKstatL = '" & SqlText(_spDto.EEC_RoseKstatL) & "',"
      sExists = sExists & " EEC_RoseKcomment = '" & SqlText(_spDto.EEC_RoseKcomment) & "',"
      sExists = sExists & " EEC_sphOverR = '" & SqlText(_spDto.EEC_sphOverR) & "',"
      sExists = sExists & " EEC_cylOverR = '" & SqlText(_spDto.EEC_cylOverR) & "',"
      sExists = sExists & " EEC_pwrOverR = '" & SqlText(_spDto.EEC_pwrOverR) & "',"
      sExists = sExists & " EEC_vaOverR = '" & SqlText(_spDto.EEC_vaOverR) & "',"
      sExists = sExists & " EEC_addpwroverR = '" & SqlText(_spDto.EEC_addpwroverR) & "',"
      sExists = sExists & " EEC_addvaoverR = '" & SqlText(_spDto.EEC_addvaoverR) & "',"
      sExists = sExists & " EEC_sphOverL = '" & SqlText(_spDto.EEC_sphOverL) & "',"
      sExists = sExists & " EEC_cylOverL = '" & SqlText(_spDto.EEC_cylOverL) & "',"
      sExists = sExists & " EEC_pwrOverL = '" & SqlText(_spDto.EEC_pwrOverL) & "',"
      sExists = sExists & " EEC_vaOverL = '" & SqlText(_spDto.EEC_vaOverL) & "',"
      sExists = sExists & " EEC_addpwroverL = '" & SqlText(_spDto.EEC_addpwroverL) & "',"
      sExists = sExists & " EEC_addvaoverL = '" & SqlText(_spDto.EEC_addvaoverL) & "',"
      sExists = sExists & " EEC_rosekbrndR = '" & SqlText(_spDto.EEC_rosekbrndR) & "',"
      sExists = sExists & " EEC_rosekbaseR = '" & SqlText(_spDto.EEC_rosekbaseR) & "',"
      sExists = sExists & " EEC_rosekpowerR = '" & SqlText(_spDto.EEC_rosekpowerR) & "',"
      sExists = sExists & " EEC_rosekdiamtrR = '" & SqlText(_spDto.EEC_rosekdiamtrR) & "',"
      sExists = sExists & " EEC_rosekbrndL = '" & SqlText(_spDto.EEC_rosekbrndL) & "',"
      sExists = sExists & " EEC_rosekbaseL = '" & SqlText(_spDto.EEC_rosekbaseL) & "',"
      sExists = sExists & " EEC_rosekpowerL = '" & SqlText(_spDto.EEC_rosekpowerL) & "',"
      sExists = sExists & " EEC_rosekdiamtrL = '" & SqlText(_spDto.EEC_rosekdiamtrL) & "',"
      ' Tear and staining results are stored per side, followed by a single free-text comment that
      ' SqlText quotes like the rest.
      sExists = sExists & " EEC_tbutR = '" & SqlText(_spDto.EEC_tbutR) & "',"
      sExists = sExists & " EEC_tbutL = '" & SqlText(_spDto.EEC_tbutL) & "',"
      sExists = sExists & " EEC_lissamineR = '" & SqlText(_spDto.EEC_lissamineR) & "',"
      sExists = sExists & " EEC_lissamineL = '" & SqlText(_spDto.EEC_lissamineL) & "',"
      sExists = sExists & " EEC_schirmerR = '" & SqlText(_spDto.EEC_schirmerR) & "',"
      sExists = sExists & " EEC_schirmerL = '" & SqlText(_spDto.EEC_schirmerL) & "',"
      sExists = sExists & " EEC_dryeyecomment = '" & SqlText(_spDto.EEC_dryeyecomment) & "',"
      sExists = sExists & " EEC_oculardiagR = '" & SqlText(_spDto.EEC_oculardiagR) & "',"
      sExists = sExists & " EEC_oculardiagL = '" & SqlText(_spDto.EEC_oculardiagL) & "',"
      sExists = sExists & " EEC_mobility = '" & SqlText(_spDto.EEC_mobility) & "',"
      sExists = sExists & " EEC_patientneed = '" & SqlText(_spDto.EEC_patientneed) & "',"
      sExists = sExists & " EEC_trialdis = '" & SqlText(_spDto.EEC_trialdis) & "',"
      sExists = sExists & " EEC_trialnear = '" & SqlText(_spDto.EEC_trialnear) & "',"
      sExists = sExists & " EEC_finalpres = '" & SqlText(_spDto.EEC_finalpres) & "',"
      sExists = sExists & " EEC_lvadispened = '" & SqlText(_spDto.EEC_lvadispened) & "',"
      sExists = sExists & " EEC_lvacomments = '" & SqlText(_spDto.EEC_lvacomments) & "',"
      ' Height, width, mrd1, mrd2 and lps are stored in R and L pairs, followed by the remaining
      ' per-side observations.
      sExists = sExists & " EEC_heightR = '" & SqlText(_spDto.EEC_heightR) & "',"
      sExists = sExists & " EEC_heightL = '" & SqlText(_spDto.EEC_heightL) & "',"
      sExists = sExists & " EEC_widthR = '" & SqlText(_spDto.EEC_widthR) & "',"
      sExists = sExists & " EEC_widthL = '" & SqlText(_spDto.EEC_widthL) & "',"
      sExists = sExists & " EEC_mrd1R = '" & SqlText(_spDto.EEC_mrd1R) & "',"
      sExists = sExists & " EEC_mrd1L = '" & SqlText(_spDto.EEC_mrd1L) & "',"
      sExists = sExists & " EEC_mrd2R = '" & SqlText(_spDto.EEC_mrd2R) & "',"
      sExists = sExists & " EEC_mrd2L = '" & SqlText(_spDto.EEC_mrd2L) & "',"
      sExists = sExists & " EEC_lpsR = '" & SqlText(_spDto.EEC_lpsR) & "',"
      sExists = sExists & " EEC_lpsL = '" & SqlText(_spDto.EEC_lpsL) & "',"
      sExists = sExists & " EEC_contrastsensR = '" & SqlText(_spDto.EEC_contrastsensR) & "',"
      sExists = sExists & " EEC_contrastsensL = '" & SqlText(_spDto.EEC_contrastsensL) & "',"
      sExists = sExists & " EEC_colourvisionR = '" & SqlText(_spDto.EEC_colourvisionR) & "',"
      sExists = sExists & " EEC_colourvisionL = '" & SqlText(_spDto.EEC_colourvisionL) & "',"
      sExists = sExists & " EEC_eomR = '" & SqlText(_spDto.EEC_eomR) & "',"
      sExists = sExists & " EEC_eomL = '" & SqlText(_spDto.EEC_eomL) & "',"
      sExists = sExists & " EEC_hertelexopthR = '" & SqlText(_spDto.EEC_hertelexopthR) & "',"
      sExists = sExists & " EEC_hertelexopthL = '" & SqlText(_spDto.EEC_hertelexopthL) & "',"
      sExists = sExists & " EEC_pupilReacR = '" & SqlText(_spDto.EEC_pupilReacR) & "',"
      ' The last assignment has no trailing comma because " where" follows directly. A column
      ' added after it needs a comma appended to this line.
      sExists = sExists & " EEC_pupilReacL = '" & SqlText(_spDto.EEC_pupilReacL) & "'"

      sExists = sExists & " where  "
      ' Only the row with this EYE_CODE is changed. If none matches, the statement affects no rows
      ' and the method still returns True.
      sExists = sExists & "EYE_CODE='" & SqlText(_spDto.eye_code) & "'"
      oDbCommand.CommandText = sExists
      oDbCommand.ExecuteNonQuery()
      oDbConnection.Close()

      ' bool is set only after both the update and the close succeed, so any exception before this
      ' point leaves the result False.
      bool = True
    Catch ex As Exception
      ' Same logging shape as Save. The exception is swallowed here and reported to the caller
      ' only through the False result.
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                         " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      bool = False
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()
    End Try
    Return bool
  End Function
#End Region

#Region "GetSpectaclePrescription"
  ''' <summary>
  ''' Returns the spectacle prescription columns for rows matching sFilter in the session's
  ''' hospital, together with the recording user's name. Both the raw text columns and the
  ''' sign/magnitude columns are included. Returns an empty table when nothing matches and Nothing
  ''' after logging an error.
  ''' </summary>
  Public Function GetSpectaclePrescription(Optional ByVal sFilter As String = "") As DataTable
    Dim oDbCommand As New OleDbCommand
    Dim oDbConnection As New OleDbConnection
    Dim App As New AppSettings
    Dim sSqlString As String = ""
    Dim dt As New DataTable
    Try
      oDbConnection.ConnectionString = App.GetConnectionString()

      oDbConnection.Open()
      ' The prefix is refreshed after the connection opens; the SQL that uses it is built
      ' afterwards, so this order has no effect on the result.
      sClinicalUser = App.GetClinicalUser()
      oDbCommand.Connection = oDbConnection
      sSqlString = " SELECT "
      sSqlString = sSqlString & "eye_code,"
      sSqlString = sSqlString & "pt_no,"
      sSqlString = sSqlString & " vsc_slno,"
      sSqlString = sSqlString & " eye_examination.do_code,"
      sSqlString = sSqlString & " eye_date, "
      sSqlString = sSqlString & "eye_examination.us_code,"
      sSqlString = sSqlString & " pat_type,"
      sSqlString = sSqlString & " eec_dvrsph,"
      sSqlString = sSqlString & " eec_dvrcyl, "
      sSqlString = sSqlString & "een_dvrAxis,"
      sSqlString = sSqlString & " eec_dvrVision,"
      sSqlString = sSqlString & "eec_nvrsph,"
      sSqlString = sSqlString & " eec_nvrcyl,"
      sSqlString = sSqlString & " een_nvrAxis,"
      sSqlString = sSqlString & " eec_nvrVision,"
      sSqlString = sSqlString & " eec_dvlsph,"
      sSqlString = sSqlString & " eec_dvlcyl,"
      sSqlString = sSqlString & " een_dvlAxis,"
      sSqlString = sSqlString & " eec_dvlVision,"
      sSqlString = sSqlString & " eec_nvlsph,"
      sSqlString = sSqlString & " eec_nvlcyl,"
      sSqlString = sSqlString & " een_nvlAxis,"
      sSqlString = sSqlString & " eec_nvlVision, "
      sSqlString = sSqlString & "eec_IncreaseFact,"
      sSqlString = sSqlString & " eec_Bifocals,"
      sSqlString = sSqlString & " eec_Advice, "
      sSqlString = sSqlString & " eec_ipd,"
      ' Accommodation add columns and the opn_key and eec_status columns are selected alongside
      ' the prescription, so one row carries both the values and the exam's status.
      sSqlString += "eec_accaddod1, eec_accaddod2, eec_accaddos1, eec_accaddos2,"
      sSqlString = sSqlString & "eec_Tint,eec_accodsph,eec_accossph,eec_accodcyl,eec_accoscyl,eec_accodaxis,eec_accosaxis,eec_accod,eec_accos,"
      sSqlString = sSqlString & "opn_key,eec_status,"
      sSqlString = sSqlString & "eyc_mhcode,"

      ' The sign and magnitude columns written by Save with Type "Old" are selected next to the
      ' raw eec_ text columns, so a reader can show either form for the same exam.
      sSqlString = sSqlString & " PL_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_RIGHT ,"
      sSqlString = sSqlString & " HMCF_RIGHT ,"
      sSqlString = sSqlString & " VA_RIGHT_WG ,"
      sSqlString = sSqlString & " VA_RIGHT_WOG ,"
      sSqlString = sSqlString & " VA_RIGHT_WPH ,"
      sSqlString = sSqlString & " VA_RIGHT_WPG ,"
      sSqlString = sSqlString & " SPHRIGHT_PLUS ,"
      sSqlString = sSqlString & " SP_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYLRIGHT_PLUS ,"
      sSqlString = sSqlString & " CYL_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYL_RIGHT_AXIS ,"
      sSqlString = sSqlString & " NEAR_RIGHT_PLUS ,"
      sSqlString = sSqlString & " RIGHT_NEAR ,"
      sSqlString = sSqlString & " IOP_RIGHT ,"
      sSqlString = sSqlString & " ANT_RIGHT_STATUS ,"
      sSqlString = sSqlString & " ANT_RIGHT_REMARK ,"
      sSqlString = sSqlString & " RTYPE ,"
      sSqlString = sSqlString & " RTYPE_SUB ,"
      sSqlString = sSqlString & " MACULA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_RIGHT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_RIGHT ,"
      sSqlString = sSqlString & " CUP_RIGHT ,"
      sSqlString = sSqlString & " DISC_RIGHT,"
      sSqlString = sSqlString & " RETINA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " PL_LEFT ,"
      sSqlString = sSqlString & " FCIMP_LEFT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_LEFT ,"
      sSqlString = sSqlString & " HMCF_LEFT ,"
      sSqlString = sSqlString & " VA_LEFT_WG ,"
      sSqlString = sSqlString & " VA_LEFT_WOG ,"
      sSqlString = sSqlString & " VA_LEFT_WPH ,"
      sSqlString = sSqlString & " VA_LEFT_WPG ,"
      sSqlString = sSqlString & " SPHLEFT_PLUS ,"
      sSqlString = sSqlString & " SP_LEFT_VAL ,"
      sSqlString = sSqlString & " CYLLEFT_PLUS ,"
      sSqlString = sSqlString & " CYL_LEFT_VAL ,"
      sSqlString = sSqlString & " CYL_LEFT_AXIS ,"
      sSqlString = sSqlString & " NEAR_LEFT_PLUS ,"
      sSqlString = sSqlString & " LEFT_NEAR ,"
      sSqlString = sSqlString & " IOP_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_STATUS ,"
      sSqlString = sSqlString & " CUP_LEFT,"
      sSqlString = sSqlString & " DISC_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_REMARK ,"
      sSqlString = sSqlString & " MACULA_DIAG_LEFT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_LEFT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_LEFT ,"
      sSqlString = sSqlString & " LTYPE ,"
      sSqlString = sSqlString & " LTYPE_SUB ,"
      sSqlString = sSqlString & " RETINA_DIAG_LEFT,"
      sSqlString = sSqlString & " EYC_USCODE,"
      sSqlString = sSqlString & " USC_NAME"
      sSqlString = sSqlString & " FROM "
      ' Two tables in the FROM list are joined by the condition at the end of the WHERE clause
      ' rather than by an ANSI JOIN.
      sSqlString = sSqlString & "   " & sClinicalUser & "eye_examination,users"
      sSqlString = sSqlString & " WHERE "
      ' sFilter is inserted verbatim as the first condition, and more conditions follow starting
      ' with " and". It must therefore be a complete, non-empty SQL condition; an empty filter
      ' yields "WHERE  and", which fails and makes the method return Nothing.
      sSqlString = sSqlString & "" & sFilter.Trim & ""
      ' Rows are limited to the hospital code held in the ASP.NET session under "HoCode", so the
      ' call needs an active session.
      sSqlString = sSqlString & " and eyc_mhcode='" & HttpContext.Current.Session("HoCode") & "'"
      ' Oracle's (+) marks an outer join: an exam whose eyc_uscode matches no user is still
      ' returned, with USC_NAME null.
      sSqlString = sSqlString & " and eyc_uscode = users.us_code(+)"
      oDbCommand.CommandText = sSqlString
      ' DataTable.Load reads every row from the reader. The Using block closes the reader before
      ' Finally disposes the connection.
      Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
        dt.Load(oDbDataReader)
      End Using

      ' An empty table means no rows matched; Nothing is reserved for the error path below.
      Return dt

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()

    End Try
  End Function
  ''' <summary>
  ''' Returns the full examination record for rows matching sFilter, including the doctor's display
  ''' name and the recording user's real name. The record covers the columns that Save, SaveEye and
  ''' UpdateEyeExamination write. CallFrom "SUMM" drops the session hospital filter; any other value
  ''' keeps it.
  ''' </summary>
  Public Function GetEyeExamination(Optional ByVal sFilter As String = "", Optional ByVal CallFrom As String = "") As DataTable
    Dim oDbCommand As New OleDbCommand
    Dim oDbConnection As New OleDbConnection
    Dim App As New AppSettings
    Dim sSqlString As String = ""
    Dim dt As New DataTable
    Try
      oDbConnection.ConnectionString = App.GetConnectionString()

      oDbConnection.Open()
      sClinicalUser = App.GetClinicalUser()
      oDbCommand.Connection = oDbConnection
      sSqlString = " SELECT "
      sSqlString = sSqlString & "eye_code,"
      sSqlString = sSqlString & "pt_no,"
      sSqlString = sSqlString & " vsc_slno,"
      sSqlString = sSqlString & " eye_examination.do_code,"
      ' Builds the doctor display name as alias, dot, name. With the outer joins below, Oracle's
      ' || treats a missing alias or name as empty, so a doctor without a salutation shows as '.'
      ' followed by the name.
      sSqlString = sSqlString & " salutation.sac_alias || '.' || doctor.doc_name doc_name,"
      sSqlString = sSqlString & " eye_date, "
      sSqlString = sSqlString & " eye_examination.us_code,"
      sSqlString = sSqlString & " users.USC_REALNAME,"
      sSqlString = sSqlString & " pat_type,"
      sSqlString = sSqlString & "eec_covertestleft,eec_covertestright,eec_occumoveleft,eec_occumoveright,"
      sSqlString = sSqlString & "eec_pupreactionleft,eec_pupreactionright,eec_armodsph,eec_armodcyl,"
      sSqlString = sSqlString & "eec_armodaxis,eec_armossph,eec_armoscyl,eec_armosaxis,eec_pgpodsph,"
      sSqlString = sSqlString & "eec_pgpodcyl,eec_pgpodaxis,eec_pgpod4,eec_pgpossph,eec_pgposcyl,"
      sSqlString = sSqlString & "eec_pgposaxis,eec_pgpos4,eec_uavod1,eec_uavod2,eec_uavos1,eec_uavos2,"
      sSqlString = sSqlString & "eec_phod,eec_phos,eec_subcorrectionodsph,eec_subcorrectionodcyl,"
      sSqlString = sSqlString & "eec_subcorrectionodaxis,eec_subcorrectionod,eec_subcorrectionossph,"
      sSqlString = sSqlString & "eec_subcorrectionoscyl,eec_subcorrectionosaxis,eec_subcorrectionos,"
      sSqlString = sSqlString & "eec_pmtodsph,eec_pmtodcyl,eec_pmtodaxis,eec_pmtod,eec_pmtossph,"
      sSqlString = sSqlString & "eec_pmtoscyl,eec_pmtosaxis,eec_pmtos,eec_retinoscopyodv,"
      sSqlString = sSqlString & "eec_retinoscopyodh,eec_retinoscopyosv,eec_retinoscopyosh,eec_accodsph,"
      sSqlString = sSqlString & "eec_accodcyl,eec_accodaxis,eec_accod,eec_accossph,eec_accoscyl,"
      sSqlString = sSqlString & "eec_accosaxis,eec_accos,eec_pgduration1,eec_pgduration2,eec_pgpaddod1,"
      sSqlString = sSqlString & "eec_pgpaddod2,eec_pgpaddos1,eec_pgpaddos2,eec_drugdialation,"
      sSqlString = sSqlString & "eec_subcorrectionaddod1,eec_subcorrectionaddod2,eec_subcorrectionaddos1,"
      sSqlString = sSqlString & "eec_subcorrectionaddos2,eec_pmtaddod1,eec_pmtaddod2,eec_pmtaddos1,"
      sSqlString = sSqlString & "eec_pmtaddos2,eec_accaddod1,eec_accaddod2,eec_accaddos1,eec_accaddos2,"
      sSqlString = sSqlString & "eec_iopnctod1,eec_iopnctod2,eec_iopnctos1,eec_iopnctos2,eec_iopschod1,"
      sSqlString = sSqlString & "eec_iopschod2,eec_iopschos1,eec_iopschos2,eec_iopatod1,eec_iopatod2,"
      sSqlString = sSqlString & "eec_iopatos1,eec_iopatos2,eec_service,eec_comment,"
      sSqlString = sSqlString & "opn_key,eyc_mhcode,"
      sSqlString = sSqlString & "eec_dvrsph,eec_dvrcyl,een_dvrAxis,eec_dvrVision,eec_nvrsph,eec_nvrcyl,een_nvrAxis,eec_nvrVision,"
      sSqlString = sSqlString & "eec_dvlsph,eec_dvlcyl,een_dvlAxis,eec_dvlVision,eec_nvlsph,eec_nvlcyl,een_nvlAxis,eec_nvlVision,"
      sSqlString = sSqlString & "eec_IncreaseFact,eec_Bifocals,eec_Advice,eec_ipd,eec_Tint,"
      sSqlString = sSqlString & "EEC_DIALWetretODV,"
      sSqlString = sSqlString & "EEC_DIALWetretODH,"
      sSqlString = sSqlString & "EEC_DIALWetretOSV,"
      sSqlString = sSqlString & "EEC_DIALWetretOSH,"
      sSqlString = sSqlString & "EEC_DIALSubjODSPH,"
      sSqlString = sSqlString & "EEC_DIALSubjOSSPH,"
      sSqlString = sSqlString & "EEC_DIALSubjODCYL,"
      sSqlString = sSqlString & "EEC_DIALSubjOSCYL,"
      sSqlString = sSqlString & "EEC_DIALSubjODAxis,"
      sSqlString = sSqlString & "EEC_DIALSubjOSAxis,"
      sSqlString = sSqlString & "EEC_DIALSubjADDOD,"
      sSqlString = sSqlString & "EEC_DIALSubjADDOS,"
      sSqlString = sSqlString & "EEC_DIALPMTODSPH,"
      sSqlString = sSqlString & "EEC_DIALPMTOSSPH,"
      sSqlString = sSqlString & "EEC_DIALPMTODCYL,"
      sSqlString = sSqlString & "EEC_DIALPMTOSCYL,"
      sSqlString = sSqlString & "EEC_DIALPMTODAxis,"
      sSqlString = sSqlString & "EEC_DIALPMTOSAxis,"
      sSqlString = sSqlString & "EEC_DIALPMTADDOD,"
      sSqlString = sSqlString & "EEC_DIALPMTADDOS,"
      sSqlString = sSqlString & "EEC_DIALACCODSPH,"
      sSqlString = sSqlString & "EEC_DIALACCOSSPH,"
      sSqlString = sSqlString & "EEC_DIALACCODCYL,"
      sSqlString = sSqlString & "EEC_DIALACCOSCYL,"
      sSqlString = sSqlString & "EEC_DIALACCODAxis,"
      sSqlString = sSqlString & "EEC_DIALACCOSAxis,"
      sSqlString = sSqlString & "EEC_DIALACCADDOD,"
      sSqlString = sSqlString & "EEC_DIALACCADDOS,"
      sSqlString = sSqlString & "EEC_DIALSubjODSel,"
      sSqlString = sSqlString & "EEC_DIALSubjOSsel,"
      sSqlString = sSqlString & "EEC_DIALSubjADDODSel,"
      sSqlString = sSqlString & "EEC_DIALSubjADDOSSel,"
      sSqlString = sSqlString & "EEC_DIALPMTODsel ,"
      sSqlString = sSqlString & "EEC_DIALPMTOSsel ,"
      sSqlString = sSqlString & "EEC_DIALPMTADDODsel,"
      sSqlString = sSqlString & "EEC_DIALPMTADDOSsel,"
      sSqlString = sSqlString & "EEC_DIALACCODsel ,"
      sSqlString = sSqlString & "EEC_DIALACCOSsel ,"
      sSqlString = sSqlString & "EEC_DIALACCADDODsel,"
      sSqlString = sSqlString & "EEC_DIALACCADDOSsel,"
      sSqlString = sSqlString & "EEC_DIALODDV ,"
      sSqlString = sSqlString & "EEC_DIALODNV ,"
      sSqlString = sSqlString & "EEC_DIALODsel,"
      sSqlString = sSqlString & "EEC_DIALOSDV ,"
      sSqlString = sSqlString & "EEC_DIALOSNV ,"
      sSqlString = sSqlString & "EEC_DIALOSsel,"
      sSqlString = sSqlString & "EEC_DIALService,"
      sSqlString = sSqlString & "EEC_DIALcomment,"
      sSqlString = sSqlString & "EEC_DialArmSphOD,"
      sSqlString = sSqlString & "EEC_DialArmCylOD,"
      sSqlString = sSqlString & "EEC_DialArmSphOS,"
      sSqlString = sSqlString & "EEC_DialArmCylOS,"
      sSqlString = sSqlString & "EEC_DialArmAxisOD,"
      sSqlString = sSqlString & "EEC_DialArmAxisOS,"
      ' nvl(...,0) returns 0 for a stored null in these EEN_ columns and keeps the original column
      ' name as the alias, so readers get 0 instead of DBNull.
      sSqlString = sSqlString & "nvl(EEN_SCHIOTZRE,0) EEN_SCHIOTZRE,nvl(EEN_SCHIOTZLE,0) EEN_SCHIOTZLE,nvl(EEN_DUCTRE,0) EEN_DUCTRE,"
      sSqlString = sSqlString & "nvl(EEN_DUCTLE,0) EEN_DUCTLE,nvl(EEN_CCTRE,0) EEN_CCTRE,nvl(EEN_CCTLE,0) EEN_CCTLE,"
      sSqlString = sSqlString & "nvl(EEN_ACONST,0) EEN_ACONST,nvl(EEN_VRE,0) EEN_VRE,nvl(EEN_VLE,0) EEN_VLE,"
      sSqlString = sSqlString & "nvl(EEN_HRE,0) EEN_HRE,nvl(EEN_HLE,0) EEN_HLE,nvl(EEN_AXILENGTHRE,0) EEN_AXILENGTHRE,"
      sSqlString = sSqlString & "nvl(EEN_AXILENGTHLE,0) EEN_AXILENGTHLE,EEC_PCIOLPRE,EEC_PCIOLPLE,"
      sSqlString = sSqlString & "EEC_ACIOLPRE,EEC_ACIOLPLE,EEC_ACONSTRE,"
      sSqlString = sSqlString & "nvl(EEN_IOLPOWER,0) EEN_IOLPOWER,nvl(EEN_COLORVISIONRE,0) EEN_COLORVISIONRE,nvl(EEN_COLORVISIONLE,0) EEN_COLORVISIONLE,"
      ' EEC_ text columns mixed into this line are returned as stored, nulls included; only the
      ' EEN_ columns are wrapped in nvl.
      sSqlString = sSqlString & "EEC_AConstplus,Nvl(EEN_SchimerTestOD,0) EEN_SchimerTestOD,NVL(EEN_SchimerTestOS,0) EEN_SchimerTestOS,EEC_ConealSensOD,EEC_ConealSensOS, "

      sSqlString = sSqlString & "EEC_TonoOM, EEC_TonoCT ,NVL(EEN_TonoNPC,0) EEN_TonoNPC,nvl(EEN_TonoNPL,0) EEN_TonoNPL,EEC_TonoComments,EEC_ContraSensOD ,"
      sSqlString = sSqlString & "EEC_ContraSensOS, EEC_ConfrontOD,EEC_ConfrontOS,"
      sSqlString = sSqlString & " EEC_AVOD1,"
      sSqlString = sSqlString & " EEC_AVOD2,"
      sSqlString = sSqlString & " EEC_AVOS1,"
      sSqlString = sSqlString & " EEC_AVOS2,"
      sSqlString = sSqlString & " EEC_APHOD,"
      sSqlString = sSqlString & " EEC_APHOS,"
      sSqlString = sSqlString & "  EEC_LANTESEGMENT ,"
      sSqlString = sSqlString & "  EEC_RANTESEGMENT,"
      sSqlString = sSqlString & "  EEC_LEFTLENS,"
      sSqlString = sSqlString & "  EEC_RIGHTLENS ,"
      sSqlString = sSqlString & "  EEC_LEXTRAOCMOVEMENT,"
      sSqlString = sSqlString & "  EEC_REXTRAOCMOVEMENT,"
      sSqlString = sSqlString & "  EEC_LFUNEXAMDILATED ,"
      sSqlString = sSqlString & "  EEC_RFUNEXAMDILATED,"
      sSqlString = sSqlString & "  EEC_LFUNEXAMUNDILATED,"
      sSqlString = sSqlString & "  EEC_RFUNEXAMUNDILATED,"
      sSqlString = sSqlString & "  EEC_LINDIRCTOPH ,"
      sSqlString = sSqlString & "  EEC_RINDIRCTOPH ,"
      sSqlString = sSqlString & "  EEC_LGONIOSCOPY ,"
      sSqlString = sSqlString & "  EEC_RGONIOSCOPY, "
      sSqlString = sSqlString & "  EEC_AnteriorChambR ,"
      sSqlString = sSqlString & "  EEC_AnteriorChambL ,"
      sSqlString = sSqlString & "  EEC_CorneaR  ,"
      sSqlString = sSqlString & "  EEC_CorneaL  ,"
      sSqlString = sSqlString & "  EEC_pgtype   ,"
      sSqlString = sSqlString & "  EEC_dry   ,"
      sSqlString = sSqlString & "  EEC_dialted  ,"
      sSqlString = sSqlString & "  EEC_ATTR  ,"
      sSqlString = sSqlString & "  EEC_ATTL  ,"
      sSqlString = sSqlString & "  EEC_armSphR11   ,"
      sSqlString = sSqlString & "  EEC_spharmL11   ,"
      sSqlString = sSqlString & "  EEC_cylarmR11   ,"
      sSqlString = sSqlString & "  EEC_cylarmL11   ,"
      sSqlString = sSqlString & "  EEC_axisarmR11   ,"
      sSqlString = sSqlString & "  EEC_axisarmL11   ,"
      sSqlString = sSqlString & "  EEC_spDA  ,"
      sSqlString = sSqlString & "  EEC_cylDA  ,"
      sSqlString = sSqlString & "  EEC_pwrDA  ,"
      sSqlString = sSqlString & "  EEC_dialaccR  ,"
      sSqlString = sSqlString & "  EEC_addDA  ,"
      sSqlString = sSqlString & "  EEC_dialacctR  ,"
      sSqlString = sSqlString & "  EEC_sphDAL  ,"
      sSqlString = sSqlString & "  EEC_cylDAL  ,"
      sSqlString = sSqlString & "  EEC_pwrDAL  ,"
      sSqlString = sSqlString & "  EEC_dialaccL  ,"
      sSqlString = sSqlString & "  EEC_addDAL  ,"
      sSqlString = sSqlString & "  EEC_dialacctL  ,"
      sSqlString = sSqlString & "  EEC_RetinoR1  ,"
      sSqlString = sSqlString & "  EEC_RetinoR2  ,"
      sSqlString = sSqlString & "  EEC_RetinoR3  ,"
      sSqlString = sSqlString & "  EEC_RetinoR4  ,"
      sSqlString = sSqlString & "  EEC_RetinoR5  ,"
      sSqlString = sSqlString & "  EEC_RetinoR6  ,"
      sSqlString = sSqlString & "  EEC_RetinoR7  ,"
      sSqlString = sSqlString & "  EEC_RetinoR8  ,"
      sSqlString = sSqlString & "  EEC_RetinoL1  ,"
      sSqlString = sSqlString & "  EEC_RetinoL2  ,"
      sSqlString = sSqlString & "  EEC_RetinoL3  ,"
      sSqlString = sSqlString & "  EEC_RetinoL4  ,"
      sSqlString = sSqlString & "  EEC_RetinoL5  ,"
      sSqlString = sSqlString & "  EEC_RetinoL6  ,"
      sSqlString = sSqlString & "  EEC_RetinoL7  ,"
      sSqlString = sSqlString & "  EEC_RetinoL8 , "
      sSqlString = sSqlString & "  EEC_DRYACCEPTANCEOD  ,"
      sSqlString = sSqlString & "  EEC_DRYACCEPTANCEOS  ,"
      sSqlString = sSqlString & "  EEC_DRYACCEPTANCEADDOD  ,"
      sSqlString = sSqlString & "  EEC_DRYACCEPTANCEADDOS , "
      sSqlString = sSqlString & "  EEC_k1m  ,"
      sSqlString = sSqlString & "  EEC_k1dio ,"
      sSqlString = sSqlString & "  EEC_k1axis ,"
      sSqlString = sSqlString & "  EEC_k1mL ,"
      sSqlString = sSqlString & "  EEC_k1dioL ,"
      sSqlString = sSqlString & "  EEC_k1axisL ,"
      sSqlString = sSqlString & "  EEC_k2m ,"
      sSqlString = sSqlString & "  EEC_k2dio ,"
      sSqlString = sSqlString & "  EEC_k2axis ,"
      sSqlString = sSqlString & "  EEC_k2mL ,"
      sSqlString = sSqlString & "  EEC_k2dioL ,"
      sSqlString = sSqlString & "  EEC_k2axisL ,"
      sSqlString = sSqlString & "  EEC_cylpwr ,"
      sSqlString = sSqlString & "  EEC_cylaxis ,"
      sSqlString = sSqlString & "  EEC_cylpwrL ,"
      sSqlString = sSqlString & "  EEC_cylaxisL ,"
      sSqlString = sSqlString & "  EEC_RAMOD ,"
      sSqlString = sSqlString & "  EEC_RAMOS ,"
      sSqlString = sSqlString & "  EEC_POTOD ,"
      sSqlString = sSqlString & "  EEC_POTOS ,"
      sSqlString = sSqlString & "  EEC_POPUDiameterOD ,"
      sSqlString = sSqlString & "  EEC_POPUDiameterOS ,"
      sSqlString = sSqlString & "  EEC_pachymetryOD ,"
      sSqlString = sSqlString & "  EEC_pachymetryOS ,"
      sSqlString = sSqlString & "  EEC_pachymetryCOD ,"
      sSqlString = sSqlString & "  EEC_pachymetryCOS ,"
      sSqlString = sSqlString & "  EEC_syringingOD ,"
      sSqlString = sSqlString & "  EEC_syringingOS ,"
      sSqlString = sSqlString & "  EEC_amslerOD ,"
      sSqlString = sSqlString & "  EEC_amslerOS ,"
      sSqlString = sSqlString & "  EEC_prelcomment ,"
      sSqlString = sSqlString & "  EEC_SlitLampR ,"
      sSqlString = sSqlString & "  EEC_SlitLampL ,"
      sSqlString = sSqlString & "  EEC_dialated ,"
      sSqlString = sSqlString & "  EEC_undialated ,"
      sSqlString = sSqlString & "  EEC_OphthalmologyDR ,"
      sSqlString = sSqlString & "  EEC_OphthalmologyDL ,"
      sSqlString = sSqlString & "  EEC_CornealReflex , "
      sSqlString = sSqlString & "  EEC_covertestdis , "
      sSqlString = sSqlString & "  EEC_covertestnear , "
      sSqlString = sSqlString & "  EEC_npcrcvrypoint , "
      sSqlString = sSqlString & "  EEC_npaR , "
      sSqlString = sSqlString & "  EEC_npaL , "
      sSqlString = sSqlString & "  EEC_blurR , "
      sSqlString = sSqlString & "  EEC_blurL , "
      sSqlString = sSqlString & "  EEC_clrR , "
      sSqlString = sSqlString & "  EEC_clrL , "
      sSqlString = sSqlString & "  EEC_synapFR , "
      sSqlString = sSqlString & "  EEC_synapFL , "
      sSqlString = sSqlString & "  EEN_smp , "
      sSqlString = sSqlString & "  EEC_synapADD , "
      sSqlString = sSqlString & "  EEC_synapABD , "
      sSqlString = sSqlString & "  EEN_fusion ,"
      sSqlString = sSqlString & "  EEN_Stereopsis , "
      sSqlString = sSqlString & "  EEC_flytestR , "
      sSqlString = sSqlString & "  EEC_flytestL , "
      sSqlString = sSqlString & "  EEC_randomR , "
      sSqlString = sSqlString & "  EEC_randomL , "
      sSqlString = sSqlString & "  EEC_pbctDis , "
      sSqlString = sSqlString & "  EEC_pbctNear  ,"
      sSqlString = sSqlString & "  EEC_worthdot , "
      sSqlString = sSqlString & "  EEC_extrocR1 , "
      sSqlString = sSqlString & "  EEC_extrocR2 , "
      sSqlString = sSqlString & "  EEC_extrocR3 , "
      sSqlString = sSqlString & "  EEC_extrocR4 , "
      sSqlString = sSqlString & "  EEC_extrocR5 , "
      sSqlString = sSqlString & "  EEC_extrocR6 , "
      sSqlString = sSqlString & "  EEC_extrocR7 , "
      sSqlString = sSqlString & "  EEC_extrocR8 , "
      sSqlString = sSqlString & "  EEC_extrocL1 , "
      sSqlString = sSqlString & "  EEC_extrocL2 , "
      sSqlString = sSqlString & "  EEC_extrocL3 , "
      sSqlString = sSqlString & "  EEC_extrocL4 , "
      sSqlString = sSqlString & "  EEC_extrocL5 , "
      sSqlString = sSqlString & "  EEC_extrocL6 , "
      sSqlString = sSqlString & "  EEC_extrocL7 , "
      sSqlString = sSqlString & "  EEC_extrocL8  ,"
      sSqlString = sSqlString & "  EEC_hesschart , "
      sSqlString = sSqlString & "  EEC_orthcmnt ,  "
      sSqlString = sSqlString & "  EEC_DIPCHART  ,"
      sSqlString = sSqlString & "  EEC_LENSTYPE    ,"
      sSqlString = sSqlString & "  EEC_lenscmp    ,"
      sSqlString = sSqlString & "  EEC_brndR   ,"
      sSqlString = sSqlString & "  EEC_baseR   ,"
      sSqlString = sSqlString & "  EEC_powerR   ,"
      sSqlString = sSqlString & "  EEC_diamtrR    ,"
      sSqlString = sSqlString & "  EEC_brndL    ,"
      sSqlString = sSqlString & "  EEC_baseL    ,"
      sSqlString = sSqlString & "  EEC_powerL    ,"
      sSqlString = sSqlString & "  EEC_diamtrL    ,"
      sSqlString = sSqlString & "  EEC_disposibility   ,"
      sSqlString = sSqlString & "  EEC_wearinghr   ,"
      sSqlString = sSqlString & "  EEC_typsolution   ,"
      sSqlString = sSqlString & "  EEC_sphSAR    ,"
      sSqlString = sSqlString & "  EEC_cylSAR    ,"
      sSqlString = sSqlString & "  EEC_pwrSAR    ,"
      sSqlString = sSqlString & "  EEC_vaSAR    ,"
      sSqlString = sSqlString & "  EEC_subaccR     ,"
      sSqlString = sSqlString & "  EEC_addpwrSAR    ,"
      sSqlString = sSqlString & "  EEC_addvaSAR    ,"
      sSqlString = sSqlString & "  EEC_sphSAL    ,"
      sSqlString = sSqlString & "  EEC_cylSAL    ,"
      sSqlString = sSqlString & "  EEC_pwrSAL    ,"
      sSqlString = sSqlString & "  EEC_vaSAL    ,"
      sSqlString = sSqlString & "  EEC_subaccL    ,"
      sSqlString = sSqlString & "  EEC_addpwrSAL    ,"
      sSqlString = sSqlString & "  EEC_addvaSAL    ,"
      sSqlString = sSqlString & "  EEN_lenssug   ,"
      sSqlString = sSqlString & "  EEC_softR    ,"
      sSqlString = sSqlString & "  EEC_softoricR    ,"
      sSqlString = sSqlString & "  EEC_softL    ,"
      sSqlString = sSqlString & "  EEC_softoricL    ,"
      sSqlString = sSqlString & "  EEC_sphtrialR     ,"
      sSqlString = sSqlString & "  EEC_cyltrialR    ,"
      sSqlString = sSqlString & "  EEC_pwrtrialR    ,"
      sSqlString = sSqlString & "  EEC_vatrialR    ,"
      sSqlString = sSqlString & "  EEC_lensOD    ,"
      sSqlString = sSqlString & "  EEC_addpwrR    ,"
      sSqlString = sSqlString & "  EEC_addvaR    ,"
      sSqlString = sSqlString & "  EEC_sphtrialL    ,"
      sSqlString = sSqlString & "  EEC_cyltrialL    ,"
      sSqlString = sSqlString & "  EEC_pwrtrialL    ,"
      sSqlString = sSqlString & "  EEC_vatrialL    ,"
      sSqlString = sSqlString & "  EEC_lensOS    ,"
      sSqlString = sSqlString & "  EEC_addpwrL    ,"
      sSqlString = sSqlString & "  EEC_addvaL    ,"
      sSqlString = sSqlString & "  EEC_centR    ,"
      sSqlString = sSqlString & "  EEC_centL    ,"
      sSqlString = sSqlString & "  EEC_coverageR    ,"
      sSqlString = sSqlString & "  EEC_coverageL    ,"
      sSqlString = sSqlString & "  EEC_movementR    ,"
      sSqlString = sSqlString & "  EEC_movementL    ,"
      sSqlString = sSqlString & "  EEC_lenscommnt    ,"
      sSqlString = sSqlString & "  EEC_softbrndR    ,"
      sSqlString = sSqlString & "  EEC_softbaseR    ,"
      sSqlString = sSqlString & "  EEC_softpowerR    ,"
      sSqlString = sSqlString & "  EEC_softdiamtrR    ,"
      sSqlString = sSqlString & "  EEC_softbrndL    ,"
      sSqlString = sSqlString & "  EEC_softbaseL    ,"
      sSqlString = sSqlString & "  EEC_softpowerL    ,"
      sSqlString = sSqlString & "  EEC_softdiamtrL    ,"
      sSqlString = sSqlString & "  EEC_RoseKcentR    ,"
      sSqlString = sSqlString & "  EEC_RoseKcentL    ,"
      sSqlString = sSqlString & "  EEC_RoseKstabR    ,"
      sSqlString = sSqlString & "  EEC_RoseKstabL    ,"
      sSqlString = sSqlString & "  EEC_RoseKmovR    ,"
      sSqlString = sSqlString & "  EEC_RoseKmovL    ,"
      sSqlString = sSqlString & "  EEC_RoseKstatR    ,"
      sSqlString = sSqlString & "  EEC_RoseKstatL    ,"
      sSqlString = sSqlString & "  EEC_RoseKcomment    ,"
      sSqlString = sSqlString & "  EEC_sphOverR    ,"
      sSqlString = sSqlString & "  EEC_cylOverR    ,"
      sSqlString = sSqlString & "  EEC_pwrOverR    ,"
      sSqlString = sSqlString & "  EEC_vaOverR    ,"
      sSqlString = sSqlString & "  EEC_addpwroverR    ,"
      sSqlString = sSqlString & "  EEC_addvaoverR    ,"
      sSqlString = sSqlString & "  EEC_sphOverL    ,"
      sSqlString = sSqlString & "  EEC_cylOverL    ,"
      sSqlString = sSqlString & "  EEC_pwrOverL    ,"
      sSqlString = sSqlString & "  EEC_vaOverL    ,"
      sSqlString = sSqlString & "  EEC_addpwroverL    ,"
      sSqlString = sSqlString & "  EEC_addvaoverL    ,"
      sSqlString = sSqlString & "  EEC_rosekbrndR    ,"
      sSqlString = sSqlString & "  EEC_rosekbaseR    ,"
      sSqlString = sSqlString & "  EEC_rosekpowerR    ,"
      sSqlString = sSqlString & "  EEC_rosekdiamtrR    ,"
      sSqlString = sSqlString & "  EEC_rosekbrndL    ,"
      sSqlString = sSqlString & "  EEC_rosekbaseL    ,"
      sSqlString = sSqlString & "  EEC_rosekpowerL    ,"
      sSqlString = sSqlString & "  EEC_rosekdiamtrL   ,"
      sSqlString = sSqlString & "  EEC_tbutR   ,"
      sSqlString = sSqlString & "  EEC_tbutL   ,"
      sSqlString = sSqlString & "  EEC_lissamineR   ,"
      sSqlString = sSqlString & "  EEC_lissamineL   ,"
      sSqlString = sSqlString & "  EEC_schirmerR   ,"
      sSqlString = sSqlString & "  EEC_schirmerL   ,"
      sSqlString = sSqlString & "  EEC_dryeyecomment   ,"
      sSqlString = sSqlString & "  EEC_oculardiagR  ,"
      sSqlString = sSqlString & "  EEC_oculardiagL  ,"
      sSqlString = sSqlString & "  EEC_mobility  ,"
      sSqlString = sSqlString & "  EEC_patientneed  ,"
      sSqlString = sSqlString & "  EEC_trialdis  ,"
      sSqlString = sSqlString & "  EEC_trialnear  ,"
      sSqlString = sSqlString & "  EEC_finalpres  ,"
      sSqlString = sSqlString & "  EEC_lvadispened  ,"
      sSqlString = sSqlString & "  EEC_lvacomments   ,"
      sSqlString = sSqlString & "  EEC_heightR  ,"
      sSqlString = sSqlString & "  EEC_heightL  ,"
      sSqlString = sSqlString & "  EEC_widthR  ,"
      sSqlString = sSqlString & "  EEC_widthL  ,"
      sSqlString = sSqlString & "  EEC_mrd1R  ,"
      sSqlString = sSqlString & "  EEC_mrd1L  ,"
      sSqlString = sSqlString & "  EEC_mrd2R  ,"
      sSqlString = sSqlString & "  EEC_mrd2L  ,"
      sSqlString = sSqlString & "  EEC_lpsR  ,"
      sSqlString = sSqlString & "  EEC_lpsL  ,"
      sSqlString = sSqlString & "  EEC_contrastsensR  ,"
      sSqlString = sSqlString & "  EEC_contrastsensL  ,"
      sSqlString = sSqlString & "  EEC_colourvisionR  ,"
      sSqlString = sSqlString & "  EEC_colourvisionL  ,"
      sSqlString = sSqlString & "  EEC_eomR  ,"
      sSqlString = sSqlString & "  EEC_eomL  ,"
      sSqlString = sSqlString & "  EEC_hertelexopthR  ,"
      sSqlString = sSqlString & "  EEC_hertelexopthL  ,"
      sSqlString = sSqlString & "  EEC_pupilReacR  ,"
      sSqlString = sSqlString & "  EEC_pupilReacL,  "
      ' The sign/magnitude and retina columns that UpdateEyeExamination writes are included here,
      ' MAK_RIGHT and MAK_LEFT among them. GetSpectaclePrescription does not select those two
      ' columns.
      sSqlString = sSqlString & " PL_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_RIGHT ,"
      sSqlString = sSqlString & " HMCF_RIGHT ,"
      sSqlString = sSqlString & " VA_RIGHT_WG ,"
      sSqlString = sSqlString & " VA_RIGHT_WOG ,"
      sSqlString = sSqlString & " VA_RIGHT_WPH ,"
      sSqlString = sSqlString & " VA_RIGHT_WPG ,"
      sSqlString = sSqlString & " SPHRIGHT_PLUS ,"
      sSqlString = sSqlString & " SP_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYLRIGHT_PLUS ,"
      sSqlString = sSqlString & " CYL_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYL_RIGHT_AXIS ,"
      sSqlString = sSqlString & " NEAR_RIGHT_PLUS ,"
      sSqlString = sSqlString & " RIGHT_NEAR ,"
      sSqlString = sSqlString & " IOP_RIGHT ,"
      sSqlString = sSqlString & " ANT_RIGHT_STATUS ,"
      sSqlString = sSqlString & " ANT_RIGHT_REMARK ,"
      sSqlString = sSqlString & " RTYPE ,"
      sSqlString = sSqlString & " RTYPE_SUB ,"
      sSqlString = sSqlString & "  MAK_RIGHT,"
      sSqlString = sSqlString & " MACULA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_RIGHT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_RIGHT ,"
      sSqlString = sSqlString & " CUP_RIGHT ,"
      sSqlString = sSqlString & " DISC_RIGHT,"
      sSqlString = sSqlString & " RETINA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " PL_LEFT ,"
      sSqlString = sSqlString & " FCIMP_LEFT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_LEFT ,"
      sSqlString = sSqlString & " HMCF_LEFT ,"
      sSqlString = sSqlString & " VA_LEFT_WG ,"
      sSqlString = sSqlString & " VA_LEFT_WOG ,"
      sSqlString = sSqlString & " VA_LEFT_WPH ,"
      sSqlString = sSqlString & " VA_LEFT_WPG ,"
      sSqlString = sSqlString & " SPHLEFT_PLUS ,"
      sSqlString = sSqlString & " SP_LEFT_VAL ,"
      sSqlString = sSqlString & " CYLLEFT_PLUS ,"
      sSqlString = sSqlString & " CYL_LEFT_VAL ,"
      sSqlString = sSqlString & " CYL_LEFT_AXIS ,"
      sSqlString = sSqlString & " NEAR_LEFT_PLUS ,"
      sSqlString = sSqlString & " LEFT_NEAR ,"
      sSqlString = sSqlString & " IOP_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_STATUS ,"
      sSqlString = sSqlString & " CUP_LEFT,"
      sSqlString = sSqlString & " DISC_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_REMARK ,"
      sSqlString = sSqlString & "   MAK_LEFT,"
      sSqlString = sSqlString & " MACULA_DIAG_LEFT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_LEFT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_LEFT ,"
      sSqlString = sSqlString & " LTYPE ,"
      sSqlString = sSqlString & " LTYPE_SUB ,"
      sSqlString = sSqlString & " RETINA_DIAG_LEFT "


      sSqlString = sSqlString & " FROM "
      sSqlString = sSqlString & "   " & sClinicalUser & "eye_examination,users,doctor,salutation"
      sSqlString = sSqlString & " WHERE "
      ' As in GetSpectaclePrescription, sFilter opens the WHERE clause and must be a complete,
      ' non-empty condition, because " AND" conditions follow directly.
      sSqlString = sSqlString & "" & sFilter.Trim & ""
      ' All three joins are outer, so an exam is returned even when its user, doctor or doctor's
      ' salutation is missing.
      sSqlString = sSqlString & " AND eye_examination.us_code=users.us_code(+)"
      sSqlString = sSqlString & " AND eye_examination.do_code=doctor.do_code(+)"
      sSqlString = sSqlString & " AND doctor.sa_code=salutation.sa_code(+)"
      ' The "SUMM" caller sees rows from every hospital code; all other callers are limited to the
      ' session's HoCode.
      If CallFrom <> "SUMM" Then
        sSqlString = sSqlString & " and eyc_mhcode='" & HttpContext.Current.Session("HoCode") & "'"
      End If


      oDbCommand.CommandText = sSqlString
      Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
        dt.Load(oDbDataReader)
      End Using

      ' An empty table means no match; Nothing signals that the query failed and was logged.
      Return dt

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()

    End Try
  End Function

#End Region

#Region "GetVisitDates"
  ''' <summary>
  ''' Lists a patient's examinations, newest day first. Each row carries the visit day, visit
  ''' serial, doctor, exam code and hospital. DoCode only narrows the result together with a
  ''' non-empty ipNo.
  ''' </summary>
  Public Function GetVisitDates(ByVal Ptno As String, Optional ByVal DoCode As String = "", Optional ByVal ipNo As String = "") As DataTable
    Dim App As New AppSettings
    Dim oDbConnection As New OleDbConnection
    Dim oDbCommand As New OleDbCommand
    Dim dt As New DataTable
    Dim sSqlString As String = ""
    Try
      sClinicalUser = App.GetClinicalUser()
      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      ' The visit day is the visit date, or the exam date when no visit row exists, with TRUNC
      ' removing the time. DISTINCT removes only rows identical in every selected column, so two
      ' exams on the same day remain two rows because EYE_CODE differs.
      sSqlString = "SELECT DISTINCT TRUNC(nvl(VISITMAST.VSD_DATE,EYE_DATE)) visitDate, "
      sSqlString = sSqlString & "  VISITMAST.VSC_SLNO AS Slno, "
      sSqlString = sSqlString & "  EY.Do_code, EY.EYE_CODE EYE_CODE,"
      ' Doctors without a salutation get 'Dr' as SalutAlias, because the salutation join is outer.
      sSqlString = sSqlString & "  NVL(S.SAC_ALIAS,'Dr') AS SalutAlias, "
      sSqlString = sSqlString & "  D.DOC_NAME, "
      sSqlString = sSqlString & "  EY.EYC_MHCODE, "
      sSqlString = sSqlString & "  MH.MHC_DESC "
      sSqlString = sSqlString & "FROM " & sClinicalUser & "EYE_EXAMINATION EY, "
      sSqlString = sSqlString & "  VISITMAST, "
      sSqlString = sSqlString & "  DOCTOR D, "
      sSqlString = sSqlString & "  MULTIHOSPITAL MH, "
      sSqlString = sSqlString & "  salutation S "
      ' The patient number is quoted through SqlText; this is the only filter that always applies.
      sSqlString = sSqlString & "WHERE EY.pt_no         = '" & SqlText(Ptno) & "' "
      ' The outer join keeps exams whose visit serial has no VISITMAST row; the nvl above then
      ' falls back to EYE_DATE for the visit day.
      sSqlString = sSqlString & "AND VISITMAST.VSC_SLNO(+) = EY.VSC_SLNO "
      ' DOCTOR and MULTIHOSPITAL are inner joins, so exams whose doctor code or hospital code has
      ' no matching row are left out.
      sSqlString = sSqlString & "AND EY.Do_code         =D.DO_CODE "
      sSqlString = sSqlString & "AND EY.EYC_MHCODE      =MH.MH_CODE "
      sSqlString = sSqlString & "AND D.SA_CODE          =S.SA_CODE(+) "
      ' With ipNo given, both IP_NO and DO_CODE must match. With ipNo empty, every exam of the
      ' patient is listed and DoCode is ignored.
      If ipNo <> "" Then
        sSqlString = sSqlString & "AND EY.IP_NO         ='" & SqlText(ipNo) & "' "
        sSqlString = sSqlString & "AND EY.DO_CODE         ='" & SqlText(DoCode) & "' "
      End If
      ' Oracle resolves ORDER BY against the select-list alias, so sorting uses the truncated day
      ' and not the raw visit date.
      sSqlString = sSqlString & "ORDER BY visitDate DESC"
      oDbCommand.CommandText = sSqlString
      Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
        dt.Load(oDbDataReader)
      End Using
      ' The connection is closed before returning; Finally still disposes it, which also covers
      ' the error path.
      oDbConnection.Close()
      Return dt

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                          " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()
    End Try
  End Function
#End Region

#Region "GetSpectaclePrescriptionforprint"
  ''' <summary>
  ''' Returns an exam of one patient and doctor for printing, joined with patient details, doctor,
  ''' department and two user names. With _Eyecode above 0, the exam is chosen by its code.
  ''' Otherwise every exam for the visit serial, patient and doctor is returned.
  ''' </summary>
  Public Function GetSpectaclePrescriptionforprint(ByVal pt_no As String, ByVal vsc_slno As String, ByVal docode As String, Optional ByVal _Eyecode As Int64 = 0) As DataTable
    Dim oDbCommand As New OleDbCommand
    Dim oDbConnection As New OleDbConnection
    Dim App As New AppSettings
    Dim sSqlString As String = ""
    Dim dt As New DataTable
    Try
      oDbConnection.ConnectionString = App.GetConnectionString()

      oDbConnection.Open()
      sClinicalUser = App.GetClinicalUser()
      oDbCommand.Connection = oDbConnection
      sSqlString = " SELECT "
      sSqlString = sSqlString & "SD.eye_code,"
      sSqlString = sSqlString & "SD.pt_no,"
      sSqlString = sSqlString & "SD.vsc_slno,"
      sSqlString = sSqlString & " SD.do_code,"
      sSqlString = sSqlString & " SD.eye_date, "
      sSqlString = sSqlString & "SD.us_code,"
      sSqlString = sSqlString & " SD.pat_type,"
      sSqlString = sSqlString & " SD.eec_dvrsph,"
      sSqlString = sSqlString & " SD.eec_dvrcyl, "
      sSqlString = sSqlString & "SD.een_dvrAxis,"
      sSqlString = sSqlString & " SD.eec_dvrVision,"
      sSqlString = sSqlString & "SD.eec_nvrsph,"
      sSqlString = sSqlString & " SD.eec_nvrcyl,"
      sSqlString = sSqlString & " SD.een_nvrAxis,"
      sSqlString = sSqlString & " SD.eec_nvrVision,"
      sSqlString = sSqlString & " SD.eec_dvlsph,"
      sSqlString = sSqlString & " SD.eec_dvlcyl,"
      sSqlString = sSqlString & " SD.een_dvlAxis,"
      sSqlString = sSqlString & " SD.eec_dvlVision,"
      sSqlString = sSqlString & " SD.eec_nvlsph,"
      sSqlString = sSqlString & " SD.eec_nvlcyl,"
      sSqlString = sSqlString & " SD.een_nvlAxis,"
      sSqlString = sSqlString & " SD.eec_nvlVision, "
      sSqlString = sSqlString & "SD.eec_IncreaseFact,"
      sSqlString = sSqlString & " SD.eec_Bifocals,"
      sSqlString = sSqlString & " SD.eec_Advice, "
      sSqlString = sSqlString & " eec_ipd, "
      sSqlString = sSqlString & "SD.eec_Tint,"
      sSqlString = sSqlString & "SD.opn_key,"
      sSqlString = sSqlString & "SD.eyc_mhcode,"
      ' The dots are removed from the patient's salutation, '. ' is added back, and initcap
      ' capitalises each word. For example, alias 'MR.' with name 'SAMPLE NAME' gives 'Mr. Sample
      ' Name'. A patient with no salutation gets '. Sample Name'.
      sSqlString = sSqlString & "initcap(replace(D.SAC_ALIAS,'.','') || '. ' ||p.PTC_PTNAME) ptname,p.ptc_sex, p.ptn_yearage,p.ptc_mobile,p.ptc_loadd1,p.ptc_loadd3,A.doc_name,"
      ' The scalar subquery returns the salutation of the doctor passed in docode, or 'Dr.' when
      ' that doctor has none, independent of the joined doctor row A.
      sSqlString = sSqlString & "(SELECT initcap(nvl(S.SAC_ALIAS,'Dr.')) FROM Doctor d, SALUTATION s WHERE D.SA_CODE = S.SA_CODE(+) and D.do_code='" & SqlText(docode) & "') DocSacAlias,"
      sSqlString = sSqlString & "nvl(C.DPC_DESC,'') department,"
      ' DocDpType falls back to 'D' when the doctor's speciality or department is missing through
      ' the outer joins below.
      sSqlString = sSqlString & " nvl(C.DPC_DPTYPE,'D') DocDpType,"
      ' PatSacAlias falls back to '.' when the patient has no salutation, matching the dot the
      ' name expression adds.
      sSqlString = sSqlString & " nvl(D.SAC_ALIAS,'.') PatSacAlias,"
      sSqlString = sSqlString & " Users.usc_name UserName,"

      sSqlString = sSqlString & " PL_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_RIGHT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_RIGHT ,"
      sSqlString = sSqlString & " HMCF_RIGHT ,"
      sSqlString = sSqlString & " VA_RIGHT_WG ,"
      sSqlString = sSqlString & " VA_RIGHT_WOG ,"
      sSqlString = sSqlString & " VA_RIGHT_WPH ,"
      sSqlString = sSqlString & " VA_RIGHT_WPG ,"
      sSqlString = sSqlString & " SPHRIGHT_PLUS ,"
      sSqlString = sSqlString & " SP_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYLRIGHT_PLUS ,"
      sSqlString = sSqlString & " CYL_RIGHT_VAL ,"
      sSqlString = sSqlString & " CYL_RIGHT_AXIS ,"
      sSqlString = sSqlString & " NEAR_RIGHT_PLUS ,"
      sSqlString = sSqlString & " RIGHT_NEAR ,"
      sSqlString = sSqlString & " IOP_RIGHT ,"
      sSqlString = sSqlString & " ANT_RIGHT_STATUS ,"
      sSqlString = sSqlString & " ANT_RIGHT_REMARK ,"
      sSqlString = sSqlString & " RTYPE ,"
      sSqlString = sSqlString & " RTYPE_SUB ,"
      sSqlString = sSqlString & " MACULA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_RIGHT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_RIGHT ,"
      sSqlString = sSqlString & " CUP_RIGHT ,"
      sSqlString = sSqlString & " DISC_RIGHT,"
      sSqlString = sSqlString & " RETINA_DIAG_RIGHT ,"
      sSqlString = sSqlString & " PL_LEFT ,"
      sSqlString = sSqlString & " FCIMP_LEFT ,"
      sSqlString = sSqlString & " FCIMP_VALUE_LEFT ,"
      sSqlString = sSqlString & " HMCF_LEFT ,"
      sSqlString = sSqlString & " VA_LEFT_WG ,"
      sSqlString = sSqlString & " VA_LEFT_WOG ,"
      sSqlString = sSqlString & " VA_LEFT_WPH ,"
      sSqlString = sSqlString & " VA_LEFT_WPG ,"
      sSqlString = sSqlString & " SPHLEFT_PLUS ,"
      sSqlString = sSqlString & " SP_LEFT_VAL ,"
      sSqlString = sSqlString & " CYLLEFT_PLUS ,"
      sSqlString = sSqlString & " CYL_LEFT_VAL ,"
      sSqlString = sSqlString & " CYL_LEFT_AXIS ,"
      sSqlString = sSqlString & " NEAR_LEFT_PLUS ,"
      sSqlString = sSqlString & " LEFT_NEAR ,"
      sSqlString = sSqlString & " IOP_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_STATUS ,"
      sSqlString = sSqlString & " CUP_LEFT,"
      sSqlString = sSqlString & " DISC_LEFT ,"
      sSqlString = sSqlString & " ANT_LEFT_REMARK ,"
      sSqlString = sSqlString & " MACULA_DIAG_LEFT ,"
      sSqlString = sSqlString & " VIT_HEMMORAGE_LEFT ,"
      sSqlString = sSqlString & " RET_DETACHEMENT_LEFT ,"
      sSqlString = sSqlString & " LTYPE ,"
      sSqlString = sSqlString & " LTYPE_SUB ,"
      sSqlString = sSqlString & " RETINA_DIAG_LEFT, "
      sSqlString = sSqlString & " eyc_uscode,u.Usc_Name Usc_Name"
      sSqlString = sSqlString & " FROM "
      sSqlString = sSqlString & "   " & sClinicalUser & "eye_examination SD"

      ' Users appears twice: unaliased, it matches the exam's us_code (UserName); as U, it matches
      ' eyc_uscode (Usc_Name). Either user may be missing because both joins are outer.
      sSqlString = sSqlString & ",PATIENT P,DOCTOR A, Speciality B,DepartMent C,salutation D, Users,Users U "

      sSqlString = sSqlString & " WHERE "
      ' Patient and doctor are inner joins, so an exam is returned only when both rows exist.
      ' Speciality and department are outer, so a doctor without them still appears with the
      ' defaults above.
      sSqlString = sSqlString & " SD.pt_no=P.pt_no AND sd.do_code=A.do_code AND"
      sSqlString = sSqlString & " A.SP_CODE = B.SP_CODE(+) "
      sSqlString = sSqlString & " and B.DP_CODE=C.DP_CODE(+)"
      sSqlString = sSqlString & " AND P.SA_CODE = D.SA_CODE(+) "
      sSqlString = sSqlString & " AND SD.us_code = Users.us_code(+) "
      sSqlString = sSqlString & " AND SD.eyc_uscode = U.us_code(+)"
      ' The exam must belong to the session hospital, the given patient and the given doctor
      ' before the exam-code or visit condition is added.
      sSqlString = sSqlString & " and SD.eyc_mhcode='" & HttpContext.Current.Session("HoCode") & "'"
      sSqlString = sSqlString & " and  SD.pt_no='" & SqlText(pt_no) & "'  and SD.do_code='" & SqlText(docode) & "'"
      ' _Eyecode is an Int64, so it is written without quotes. The default 0, or any negative
      ' value, falls back to matching vsc_slno.
      If _Eyecode > 0 Then
        sSqlString = sSqlString & " and SD.eye_code=" & _Eyecode & ""
      Else
        sSqlString = sSqlString & " and SD.vsc_slno='" & SqlText(vsc_slno) & "'"
      End If
      oDbCommand.CommandText = sSqlString
      Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
        dt.Load(oDbDataReader)
      End Using

      Return dt

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()

    End Try
  End Function
#End Region
#Region "GetspectacleRequestList"

  ''' <summary>
  ''' Lists examinations in a date range with patient name, sex, age, doctor, status and
  ''' billing/delivery remarks. The three flags are checked in the order pending, bill, delivery,
  ''' and the first equal to "Y" sets the status filter. _Mhcode optionally restricts the list to
  ''' one hospital code.
  ''' </summary>
  Public Function GetspectacleRequestList(ByVal ReqDateFrom As Date, ByVal ReqDateTo As Date, ByVal pendingStatus As String, ByVal BillStatus As String, ByVal DeliveryStatus As String, Optional ByRef _Mhcode As String = "") As DataTable
    Dim oDbCommand As New OleDbCommand
    Dim oDbConnection As New OleDbConnection
    Dim App As New AppSettings
    Dim sSqlString As String = ""
    Dim dt As New DataTable
    Try
      oDbConnection.ConnectionString = App.GetConnectionString()

      oDbConnection.Open()
      sClinicalUser = App.GetClinicalUser()
      oDbCommand.Connection = oDbConnection

      ' The status, remark and user-code columns written by SaveStatus are returned with each row
      ' next to the patient and doctor details.
      sSqlString = "  SELECT  E.pt_no,E.do_code,E.vsc_slno,E.opn_key, "
      sSqlString = sSqlString & "                    INITCAP (  "
      ' A salutation without a dot gets one, a salutation with a dot is kept, and the name follows
      ' with no space. So 'Mr' or 'Mr.' with 'SAMPLE' both give 'Mr.Sample' after initcap. A
      ' patient with no salutation gets the name alone.
      sSqlString = sSqlString & "            DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  "
      sSqlString = sSqlString & "            || Ptc_ptname)  "
      sSqlString = sSqlString & "            ptName,  "
      ' Sex codes M, F, T and O map to words; any other code, including null, shows as 'Other'.
      sSqlString = sSqlString & "         DECODE (PTC_SEX,  'M', 'Male',  'F', 'Female','T','Transgender','O','Other','Other') ptSex,  "
      ' Zero or null age parts are left out and each shown part keeps a trailing space, so 25
      ' years, 0 months and 3 days give '25Y 3D '.
      sSqlString = sSqlString & "            DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ')  "
      sSqlString = sSqlString & "         || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ')  "
      sSqlString = sSqlString & "         || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ')  "
      sSqlString = sSqlString & "            AS ptAge , "
      sSqlString = sSqlString & "                  Ptc_mobile, "
      sSqlString = sSqlString & "                  PTD_dob, "
      sSqlString = sSqlString & "                  INITCAP (doctor.doc_name) AS doc_name, "
      sSqlString = sSqlString & "                  E.do_code, "
      sSqlString = sSqlString & "                  E.EYE_DATE, "
      sSqlString = sSqlString & "                  E.EYE_CODE,E.EEC_STATUS,E.EEC_BILLREMARK,E.EEC_DELIVEREDREMARK,E.EEC_DELIVEREDUSCODE,E.EEC_BILLUSCODE "
      sSqlString = sSqlString & "  FROM "
      sSqlString = sSqlString & "   " & sClinicalUser & "eye_examination E,"
      sSqlString = sSqlString & "     patient, "
      sSqlString = sSqlString & "         doctor, "
      sSqlString = sSqlString & "       salutation "
      ' Patient and doctor are inner joins, so an exam without a matching patient or doctor row is
      ' not listed; only the salutation is optional.
      sSqlString = sSqlString & "   WHERE  E.pt_no = patient.pt_no "

      sSqlString = sSqlString & "         AND E.do_code = doctor.do_code "
      sSqlString = sSqlString & "         AND patient.sa_code = salutation.sa_code(+) "
      ' Every branch pairs a status with the same whole-day range: ReqDateFrom from 00:00:00 to
      ' ReqDateTo at 23:59:59. Both dates are formatted dd/MM/yyyy to match the to_date mask, so
      ' equal from and to dates cover that entire day.
      If pendingStatus = "Y" Then
        sSqlString = sSqlString & "         AND E.EEC_STATUS = 'P' "
        sSqlString = sSqlString & "         AND E.EYE_DATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
      ElseIf BillStatus = "Y" Then
        sSqlString = sSqlString & "         AND E.EEC_STATUS = 'B' "
        sSqlString = sSqlString & "         AND E.EYE_DATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
      ElseIf DeliveryStatus = "Y" Then
        sSqlString = sSqlString & "         AND E.EEC_STATUS = 'D' "
        sSqlString = sSqlString & "         AND E.EYE_DATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
      Else
        ' With no flag set, every status except 'N' is listed. Rows with a null EEC_STATUS are
        ' also excluded, because a comparison with null is never true in SQL.
        sSqlString = sSqlString & "         AND E.EEC_STATUS != 'N' "
        sSqlString = sSqlString & "         AND E.EYE_DATE BETWEEN to_date('" & Format(ReqDateFrom, "dd/MM/yyyy") & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') AND to_date('" & Format(ReqDateTo, "dd/MM/yyyy") & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss')"
      End If
      ' An empty or Nothing _Mhcode lists all hospitals. The value is only read here, even though
      ' the parameter is ByRef.
      If Not String.IsNullOrEmpty(_Mhcode) Then
        sSqlString = sSqlString & "  AND EYC_MHCODE = '" & SqlText(_Mhcode) & "' "
      End If
      ' Ascending by exam date, so the oldest request in the range comes first.
      sSqlString = sSqlString & " ORDER BY E.EYE_DATE "
      oDbCommand.CommandText = sSqlString
      Using oDbDataReader As OleDbDataReader = oDbCommand.ExecuteReader()
        dt.Load(oDbDataReader)
      End Using

      Return dt

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                            " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return Nothing
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()

    End Try
  End Function
#End Region


#Region "SaveStatus"
  ''' <summary>
  ''' Writes status, billing and delivery user codes and remarks to each DTO's row inside one
  ''' transaction. Returns True once every update is committed, and True with nothing written for an
  ''' empty list. If any update throws, the commit is never reached, the error is logged and False
  ''' is returned.
  ''' </summary>
  Public Function SaveStatus(ByVal _spectacledto As List(Of SpectacleDto)) As Boolean
    Dim App As New AppSettings
    Dim oDbConnection As New OleDbConnection
    Dim oDbCommand As New OleDbCommand
    Dim oTrans As OleDbTransaction
    Dim dtExists As New DataTable
    Dim intCount As Integer
    Dim sExists As String = ""
    Try
      sClinicalUser = App.GetClinicalUser()
      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      oTrans = oDbConnection.BeginTransaction()
      ' Every update in the loop runs on this one transaction, so the batch succeeds or fails as a
      ' whole.
      oDbCommand.Transaction = oTrans
      For Each _SpectcledDto As SpectacleDto In _spectacledto
        sExists = "update " & sClinicalUser & "eye_examination set "
        ' The status code is taken from the DTO as given; GetspectacleRequestList later filters on
        ' 'P', 'B', 'D' and 'N'. User codes are trimmed before quoting.
        sExists = sExists & "EEC_STATUS = '" & SqlText(_SpectcledDto.status) & "', EEC_BILLUSCODE = '" & SqlText(_SpectcledDto.billuscode.Trim) & "', "
        ' The remarks double their quotes directly instead of going through SqlText, so each
        ' remark has to be a string rather than Nothing.
        sExists = sExists & "EEC_BILLREMARK = '" & _SpectcledDto.billremark.Replace("'", "''") & "', EEC_DELIVEREDUSCODE = '" & SqlText(_SpectcledDto.delivereduscode.Trim) & "', "
        ' Each status change also stamps eye_eddate with the database time.
        sExists = sExists & "EEC_DELIVEREDREMARK = '" & _SpectcledDto.deliveredremark.Replace("'", "''") & "',eye_eddate=sysdate "
        ' Both the visit serial and the exam code must match. A DTO whose pair matches no row
        ' changes nothing and does not stop the loop.
        sExists = sExists & "   WHERE VSC_SLNO = '" & SqlText(_SpectcledDto.vsc_slno) & "'   and EYE_CODE='" & SqlText(_SpectcledDto.eye_code) & "'  "
        oDbCommand.CommandText = sExists
        oDbCommand.ExecuteNonQuery()
      Next
      ' One commit for the whole list: either every DTO's update is kept, or, on an exception, the
      ' connection is disposed with the transaction uncommitted.
      oTrans.Commit()
      oDbConnection.Close()

      Return True

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                         " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return False
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()
    End Try
  End Function
#End Region

#Region "UpdateEyeExamination"
  ''' <summary>
  ''' Writes the PL, FCIMP, VA, sign and magnitude, IOP, ANT, CUP, DISC, MAK, MACULA and RETINA
  ''' columns from an EyeExamination object into the row keyed by its eye_code. The same
  ''' consultation step as Save and SaveEye runs first. Returns True when the statement runs without
  ''' an exception, even if no row matched.
  ''' </summary>
  Public Function UpdateEyeExamination(ByVal _spDto As EyeExamination, _OpConsultDto As OpConsultDto, Optional ByVal _from As String = "", Optional ByVal _Pagefrom As String = "") As Boolean
    Dim oTrans As OleDbTransaction
    Dim App As New AppSettings
    Dim oDbConnection As New OleDbConnection
    Dim oDbCommand As New OleDbCommand
    Dim dtExists As New DataTable
    Dim intCount As Integer
    Dim sExists As String = ""
    Dim OpContDto As New OpConsultDto
    Dim OpContDal As New OpConsultDAL
    Try
      sClinicalUser = App.GetClinicalUser()
      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      ' The consultation step matches SaveEye: skipped for "CD"; for outpatients, an existing
      ' consultation is reused or a new one saved.
      If _Pagefrom <> "CD" Then
        If _spDto.PAT_TYPE = "O" Then
          OpContDto = OpContDal.GetOpConsultation(_spDto.VSC_Slno, _spDto.PtNo, _spDto.DoCode, "N")
          If OpContDto.OpnKey = 0 Then
            _OpConsultDto = OpContDal.Save(_OpConsultDto, oDbConnection, oTrans, "")
          Else
            _OpConsultDto = OpContDto
          End If
        End If
      End If
      ' Closing and reopening gives a connection with no open transaction, so the update below
      ' commits by itself.
      oDbConnection.Close()
      oDbConnection.ConnectionString = App.GetConnectionString()
      oDbConnection.Open()
      oDbCommand.Connection = oDbConnection
      With _spDto
        sExists = "update " & sClinicalUser & "eye_examination set "
        sExists = sExists & "pt_no='" & SqlText(_spDto.PtNo) & "',do_code='" & SqlText(.DoCode) & "',eye_eddate=sysdate,"
        ' For "CD", the same UserCode goes to EYC_USCODE instead of us_code.
        If _Pagefrom <> "CD" Then
          sExists = sExists & " us_code='" & SqlText(.UserCode) & "',"
        Else
          sExists = sExists & " EYC_USCODE='" & SqlText(.UserCode) & "',"
        End If
        sExists = sExists & " PL_RIGHT = '" & SqlText(.PL_RIGHT) & "' ,"
        sExists = sExists & " FCIMP_RIGHT ='" & SqlText(.FCIMP_RIGHT) & "',"
        sExists = sExists & " FCIMP_VALUE_RIGHT ='" & SqlText(.FCIMP_VALUE_RIGHT) & "' ,"
        sExists = sExists & " HMCF_RIGHT='" & SqlText(.HMCF_RIGHT) & "' ,"
        sExists = sExists & " VA_RIGHT_WG ='" & SqlText(.VA_RIGHT_WG) & "',"
        sExists = sExists & " VA_RIGHT_WOG ='" & SqlText(.VA_RIGHT_WOG) & "',"
        sExists = sExists & " VA_RIGHT_WPH ='" & SqlText(.VA_RIGHT_WPH) & "',"
        sExists = sExists & " VA_RIGHT_WPG ='" & SqlText(.VA_RIGHT_WPG) & "',"
        sExists = sExists & " SPHRIGHT_PLUS='" & SqlText(.SPHRIGHT_PLUS) & "', "
        ' SP_RIGHT_VAL and the other numeric columns on this side are written without quotes, so
        ' each property must render as a plain number. If one renders as empty text, the statement
        ' contains "= ,", Oracle rejects it, and the method returns False.
        sExists = sExists & " SP_RIGHT_VAL =" & .SP_RIGHT_VAL & ","
        sExists = sExists & " CYLRIGHT_PLUS ='" & SqlText(.CYLRIGHT_PLUS) & "',"
        sExists = sExists & " CYL_RIGHT_VAL =" & .CYL_RIGHT_VAL & ", "
        sExists = sExists & " CYL_RIGHT_AXIS =" & .CYL_RIGHT_AXIS & ","
        sExists = sExists & " NEAR_RIGHT_PLUS ='" & SqlText(.NEAR_RIGHT_PLUS) & "',"
        sExists = sExists & " RIGHT_NEAR =" & .RIGHT_NEAR & ","
        sExists = sExists & " IOP_RIGHT =" & .IOP_RIGHT & ","
        sExists = sExists & " ANT_RIGHT_STATUS ='" & SqlText(.ANT_RIGHT_STATUS) & "',"
        ' The remark and diagnosis text fields call ToString and double their quotes directly
        ' instead of using SqlText, so these properties must not be Nothing.
        sExists = sExists & " ANT_RIGHT_REMARK ='" & .ANT_RIGHT_REMARK.ToString.Replace("'", "''") & "',"
        sExists = sExists & " RTYPE ='" & SqlText(.RTYPE) & "',"
        sExists = sExists & " RTYPE_SUB ='" & SqlText(.RTYPE_SUB) & "',"
        ' MACULARIGHT is treated as a Boolean and stored as 'Y' when True and 'N' otherwise;
        ' MACULALEFT is handled the same way for MAK_left.
        sExists = sExists & " MAK_RIGHT='" & IIf(.MACULARIGHT, "Y", "N") & "',"
        sExists = sExists & " MACULA_DIAG_RIGHT ='" & SqlText(.MACULA_DIAG_RIGHT) & "' ,"
        sExists = sExists & " VIT_HEMMORAGE_RIGHT ='" & SqlText(.VIT_HEMMORAGE_RIGHT) & "' ,"
        sExists = sExists & " RET_DETACHEMENT_RIGHT='" & SqlText(.RET_DETACHEMENT_RIGHT) & "' ,"
        sExists = sExists & " CUP_RIGHT =" & .CUP_RIGHT & ","
        sExists = sExists & " DISC_RIGHT =" & .DISC_RIGHT & ","
        sExists = sExists & " RETINA_DIAG_RIGHT ='" & .RETINA_DIAG_RIGHT.ToString.Replace("'", "''") & "',"
        sExists = sExists & " PL_LEFT ='" & SqlText(.PL_LEFT) & "',"
        sExists = sExists & " FCIMP_LEFT ='" & SqlText(.FCIMP_LEFT) & "',"
        sExists = sExists & " FCIMP_VALUE_LEFT ='" & SqlText(.FCIMP_VALUE_LEFT) & "',"
        sExists = sExists & " HMCF_LEFT ='" & SqlText(.HMCF_LEFT) & "',"
        sExists = sExists & " VA_LEFT_WG ='" & SqlText(.VA_LEFT_WG) & "',"
        sExists = sExists & " VA_LEFT_WOG ='" & SqlText(.VA_LEFT_WOG) & "', "
        sExists = sExists & " VA_LEFT_WPH ='" & SqlText(.VA_LEFT_WPH) & "',"
        sExists = sExists & " VA_LEFT_WPG ='" & SqlText(.VA_LEFT_WPG) & "',"
        sExists = sExists & " SPHLEFT_PLUS ='" & SqlText(.SPHLEFT_PLUS) & "' ,"
        ' The left-side numeric columns follow the same unquoted rule as the right side, so they
        ' too need plain numeric values.
        sExists = sExists & " SP_LEFT_VAL=" & .SP_LEFT_VAL & " ,"
        sExists = sExists & " CYLLEFT_PLUS='" & SqlText(.CYLLEFT_PLUS) & "' ,"
        sExists = sExists & " CYL_LEFT_VAL =" & .CYL_LEFT_VAL & ","
        sExists = sExists & " CYL_LEFT_AXIS='" & SqlText(.CYL_LEFT_AXIS) & "' ,"
        sExists = sExists & " NEAR_LEFT_PLUS ='" & SqlText(.NEAR_LEFT_PLUS) & "',"
        sExists = sExists & " LEFT_NEAR =" & .LEFT_NEAR & ","
        sExists = sExists & " IOP_LEFT =" & .IOP_LEFT & " ,"
        sExists = sExists & " ANT_LEFT_STATUS='" & SqlText(.ANT_LEFT_STATUS) & "' ,"
        sExists = sExists & " CUP_LEFT=" & .CUP_LEFT & ","
        sExists = sExists & " DISC_LEFT =" & .DISC_LEFT & ","
        sExists = sExists & " ANT_LEFT_REMARK ='" & .ANT_LEFT_REMARK.ToString.Replace("'", "''") & "' ,"
        sExists = sExists & " MAK_left='" & IIf(.MACULALEFT, "Y", "N") & "',"
        sExists = sExists & " MACULA_DIAG_LEFT ='" & SqlText(.MACULA_DIAG_LEFT) & "',"
        sExists = sExists & " VIT_HEMMORAGE_LEFT ='" & SqlText(.VIT_HEMMORAGE_LEFT) & "',"
        sExists = sExists & " RET_DETACHEMENT_LEFT='" & SqlText(.RET_DETACHEMENT_LEFT) & "' ,"
        sExists = sExists & " LTYPE ='" & SqlText(.LTYPE) & "',"
        sExists = sExists & " LTYPE_SUB ='" & SqlText(.LTYPE_SUB) & "',"
        ' The last assignment has no trailing comma because " where" follows; a column added after
        ' it needs a comma appended here.
        sExists = sExists & " RETINA_DIAG_LEFT ='" & .RETINA_DIAG_LEFT.ToString.Replace("'", "''") & "'"

        sExists = sExists & " where  "
        ' Inside the With block, _spDto and the bare dot refer to the same object; EYE_CODE
        ' selects the one row to change.
        sExists = sExists & "EYE_CODE='" & SqlText(_spDto.eye_code) & "'"
      End With

      oDbCommand.CommandText = sExists
      oDbCommand.ExecuteNonQuery()
      ' The connection is closed once the update succeeds; Finally disposes it on every path,
      ' including when the update throws.
      oDbConnection.Close()


      Return True

    Catch ex As Exception
      App.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & _
                         " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
      Return False
    Finally
      oDbCommand.Dispose()
      oDbConnection.Dispose()
    End Try
  End Function
#End Region

End Class
