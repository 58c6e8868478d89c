' Stores and reads transfusion reaction notes in the database through OleDb with positional "?"
' parameters. SaveReactionNote writes one TRANSFUSIONNOTE row, its TRANSFUSIONMULTIVITALS rows and
' its TRANSFUSIONSYMPTOMS rows inside one transaction, so either all of them are committed or none
' are. The read methods each open their own connection and fill a DataTable: the note for a bag,
' the vitals for a serial number, the active symptom list and the blood bank feature flags. Every
' method logs an exception through AppSettings.SaveTextToFile and then returns False or Nothing to
' the caller instead of rethrowing. The sClinicalUser field is the only state kept on the
' instance, and GetNotesDetails refreshes it on each call.
Imports System.IO
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Public Class ReactionNotesDAL

    ''' <summary>
    ''' Holds the text that GetNotesDetails reads from AppSettings.GetClinicalUser and splices
    ''' directly in front of the dosagemast table name. It is overwritten on every GetNotesDetails
    ''' call, so one instance shared between threads could see another call's value.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Adds one unnamed parameter. OleDb binds these by position, so the order of AddParameter
    ''' calls must match the order of "?" marks in CommandText. A Nothing value is sent as
    ''' DBNull.Value, which stores a NULL. A value that is already DBNull, such as the IIf results
    ''' below, passes through unchanged.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim param As New OleDbParameter()
        param.Value = If(value Is Nothing, DBNull.Value, value)
        cmd.Parameters.Add(param)
    End Sub

#Region "Save"

    ''' <summary>
    ''' Inserts a new note when EditMode is False and updates the existing note by Slno otherwise.
    ''' Both modes then replace the symptom rows. The function has no declared return type, so
    ''' callers get True or False boxed as Object. On a new note, reactionDto.Slno is overwritten
    ''' with the generated number, so the caller can read it back after the call.
    ''' </summary>
    Public Function SaveReactionNote(ByVal reactionDto As ReactionNotesDto, ByVal MHCODE As String)


        Dim oAppSettings As New AppSettings()
        Dim oCmd As OleDbCommand
        Dim oTrn As OleDbTransaction
        Dim o_Option_Cn As New OleDbConnection()
        oCmd = New OleDbCommand()
        Dim cmdString As String
        Dim newSlNo As Integer
        Dim c_String1 As String = ""

        cmdString = ""

        o_Option_Cn.ConnectionString = oAppSettings.GetConnectionString()

        ' The connection is opened and the transaction is begun before the Try block. A failure in
        ' either step therefore reaches the caller as an exception instead of a False result, and
        ' the Finally block does not run for it.
        o_Option_Cn.Open()
        oCmd.Connection = o_Option_Cn
        oTrn = o_Option_Cn.BeginTransaction()
        ' Every statement below runs on this one command, so each of them belongs to oTrn.
        ' Reassigning CommandText and clearing Parameters before each statement is what lets the
        ' single command be reused.
        oCmd.Transaction = oTrn
        Try

            With reactionDto
                If Not .EditMode Then
                    ' The next serial number is the highest existing one plus 1, read inside this
                    ' transaction on the same connection. NVL makes an empty table start at 1; for
                    ' example, a highest value of 41 gives 42.
                    ' The table lock is held until commit or rollback, so no other session can
                    ' read the same highest value before this insert is committed.
                    oCmd.CommandText = "LOCK TABLE TRANSFUSIONNOTE IN EXCLUSIVE MODE"
                    oCmd.ExecuteNonQuery()
                    c_String1 = " SELECT NVL (MAX (TRANSFUSIONNOTE.TFN_SLNO), 0) + 1 FROM TRANSFUSIONNOTE "
                    oCmd.CommandText = c_String1

                    ' The scalar result is implicitly converted to Integer. Because this runs
                    ' under the exclusive lock taken just above, the value stays unique until the
                    ' transaction ends.
                    newSlNo = oCmd.ExecuteScalar()
                    ' The new number is written back into the DTO so that the note insert, the
                    ' vitals loop and the symptom insert after the If block all use the same key.
                    reactionDto.Slno = newSlNo

                    ' TFD_ENTDATE is set by the database with SYSDATE rather than by a parameter.
                    ' The start and end times are formatted into the SQL text as literals, so
                    ' neither one takes a "?" slot.
                    cmdString = "INSERT INTO TRANSFUSIONNOTE ( "
                    cmdString &= " TFN_SLNO,PT_NO,DNC_CODE,TFC_FINALBAGNO,TFC_NOTES,US_CODE,MH_CODE,TFD_ENTDATE,BR_CODE, "
                    cmdString &= "TFD_STARTTIME, TFD_ENDTIME, TFN_QTY, TFN_BEFORETEMPRATURE, TFN_DURINGTEMPRATURE, TFN_AFTERTEMPRATURE, TFN_BEFOREPULSE, "
                    cmdString &= "TFN_DURINGPULSE, TFN_AFTERPULSE, TFN_BEFORESBP, TFN_BEFOREDBP, TFN_DURINGSBP, "
                    cmdString &= "TFN_DURINGDBP, TFN_AFTERSBP, TFN_AFTERDBP, TFN_CLOTTINGHOUR, TFN_CLOTTINGMIN, "
                    cmdString &= "TFN_PRETRANEHB, TFN_PRETRANPLATELET, TFN_PRETRANWCC, "
                    cmdString &= "TFN_URINEVOLUME, TFC_PREREACTSTATUS, TFC_ATYPICALANTIBODIES, TFC_HOPREGNANCY, TFC_HOMISCARRIAGE, "
                    cmdString &= "TFN_SAMESETTRANSFUSE, TFC_INJECTEDREAGENT,TFC_RITCODE, TFC_PROVIDEDMEDICINE,IT_CODE,DS_CODE, TFN_WARMEDCOMPONENT, TFN_VOLUMEWARMED, "
                    cmdString &= "LT_CODE, DO_CODE "
                    cmdString &= " ) "
                    cmdString &= " VALUES ( "
                    cmdString &= " ?,?,?,?,?,?,?, "
                    cmdString &= " SYSDATE,?, "
                    ' InvariantCulture keeps the "/" and ":" separators fixed whatever the
                    ' server's culture is, so the text always matches the Oracle mask 'dd/MM/yyyy
                    ' hh24:mi:ss'. For example, 5 March 2024 at 14:07:09 becomes '05/03/2024
                    ' 14:07:09'.
                    cmdString &= "TO_DATE ('" & .Starttime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    cmdString &= "TO_DATE ('" & .Endtime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ? , "
                    cmdString &= " ? , "
                    cmdString &= " ?,  "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ? , "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ?, "
                    cmdString &= " ? , "
                    cmdString &= " ? , "
                    cmdString &= " ?, "
                    cmdString &= " ? ) "

                    ' Parameters left over from the serial-number query would shift every
                    ' position, so the collection is emptied before the insert's parameters are
                    ' bound.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = cmdString
                    ' There are 41 placeholders, bound strictly in column order: 7 before SYSDATE,
                    ' then BR_CODE, then 33 after the two TO_DATE literals. RequestNo therefore
                    ' lands in BR_CODE, and MultiHospitalCode lands in MH_CODE.
                    AddParameter(oCmd, .Slno)
                    AddParameter(oCmd, .PatientNo)
                    AddParameter(oCmd, .DonorNo)
                    AddParameter(oCmd, .BagNo)
                    ' The notes are bound as OleDbType.LongVarChar instead of using the type
                    ' inferred by AddParameter. The value is assigned directly, so it does not go
                    ' through AddParameter's Nothing-to-DBNull step.
                    Dim param3 As New OleDbParameter("", OleDbType.LongVarChar)
                    param3.Value = .Notes
                    oCmd.Parameters.Add(param3)
                    AddParameter(oCmd, .UserCode)
                    AddParameter(oCmd, .MultiHospitalCode)
                    AddParameter(oCmd, .RequestNo)
                    AddParameter(oCmd, .Qty)
                    AddParameter(oCmd, .Beforetemprature)
                    AddParameter(oCmd, .Duringtemprature)
                    AddParameter(oCmd, .Aftertemprature)
                    AddParameter(oCmd, .Beforepulse)
                    AddParameter(oCmd, .Duringpulse)
                    AddParameter(oCmd, .Afterpulse)
                    AddParameter(oCmd, .BeforeSBP)
                    AddParameter(oCmd, .BeforeDBP)
                    AddParameter(oCmd, .DuringSBP)
                    AddParameter(oCmd, .DuringDBP)
                    AddParameter(oCmd, .AfterSBP)
                    AddParameter(oCmd, .AfterDBP)
                    ' A clotting hour or minute of zero or less is stored as NULL, not as 0. For
                    ' example, ClottingHour 0 with ClottingMinute 20 stores NULL and 20. IIf
                    ' evaluates both branches, but that is harmless here because neither branch
                    ' has side effects.
                    AddParameter(oCmd, IIf(.ClottingHour > 0, .ClottingHour, DBNull.Value))
                    AddParameter(oCmd, IIf(.ClottingMinute > 0, .ClottingMinute, DBNull.Value))
                    AddParameter(oCmd, .Pretranhb)
                    AddParameter(oCmd, .Pretranplatelet)
                    AddParameter(oCmd, .PretranWCC)
                    AddParameter(oCmd, .VolUrine)
                    ' Positionally, TransRect fills TFC_PREREACTSTATUS, TransNo fills
                    ' TFN_SAMESETTRANSFUSE, pack fills TFC_INJECTEDREAGENT, BloodInf fills
                    ' TFN_WARMEDCOMPONENT and CompInfused fills TFN_VOLUMEWARMED. Any reordering
                    ' here must be matched in the column list.
                    AddParameter(oCmd, .TransRect)
                    AddParameter(oCmd, .Atypical)
                    AddParameter(oCmd, .HOPeg)
                    AddParameter(oCmd, .HOMis)
                    AddParameter(oCmd, .TransNo)
                    AddParameter(oCmd, .pack)
                    AddParameter(oCmd, .ritcode)
                    AddParameter(oCmd, .Medication)
                    AddParameter(oCmd, .itcode)
                    AddParameter(oCmd, .dscode)
                    AddParameter(oCmd, .BloodInf)
                    AddParameter(oCmd, .CompInfused)
                    AddParameter(oCmd, .ltcode)
                    AddParameter(oCmd, .docode)
                    oCmd.ExecuteNonQuery()

                    'Insert TransfusionMultiVitals
                    For Each multiVit In .TransfusionMultiVitals
                        ' Each vitals row is inserted separately under the new note's Slno. When
                        ' the list is empty, the note is saved with no vitals rows.
                        cmdString = "INSERT INTO TRANSFUSIONMULTIVITALS ( "
                        cmdString &= " TFN_SLNO,TMN_HOUR,TMN_MINUTE,TMN_TEMP,TMC_PULSE,TMC_RESP,TMN_SBP,TMN_DBP, "
                        cmdString &= "TMC_OBSERVATION, NR_SLNO, TMC_REMARKS "
                        cmdString &= " ) "
                        cmdString &= " VALUES ( "
                        cmdString &= " ?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?) "
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = cmdString
                        AddParameter(oCmd, .Slno)
                        AddParameter(oCmd, multiVit.Hour)
                        AddParameter(oCmd, multiVit.Minute)
                        AddParameter(oCmd, multiVit.Temp)
                        AddParameter(oCmd, multiVit.Pulse)
                        AddParameter(oCmd, multiVit.Resp)
                        AddParameter(oCmd, multiVit.Sbp)
                        AddParameter(oCmd, multiVit.Dbp)
                        AddParameter(oCmd, multiVit.Observation)
                        AddParameter(oCmd, multiVit.Nr_slno)
                        AddParameter(oCmd, multiVit.Remarks)
                        oCmd.ExecuteNonQuery()
                    Next

                Else

                    ' Only the note row is rewritten here. TFN_SLNO itself never changes because
                    ' it is used only in the WHERE clause.
                    cmdString = "UPDATE TRANSFUSIONNOTE SET  "
                    cmdString &= " PT_NO=? ,DNC_CODE=?,TFC_FINALBAGNO=?,TFC_NOTES=?,US_CODE=?,MH_CODE=?" & _
                                ",TFD_ENTDATE=SYSDATE,BR_CODE=?, "

                    cmdString &= "TFD_STARTTIME=TO_DATE ('" & .Starttime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    cmdString &= "TFD_ENDTIME=TO_DATE ('" & .Endtime.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy hh24:mi:ss'), "
                    cmdString &= "TFN_QTY=?, "
                    ' A clotting column is added to SET only when its value is above zero, and its
                    ' parameter is added only under the same test further down. This keeps the
                    ' number of placeholders equal to the number of parameters. When the value is
                    ' zero or less, the stored value is left as it was, unlike the insert, which
                    ' writes NULL.
                    If .ClottingHour > 0 Then
                        cmdString &= "TFN_CLOTTINGHOUR=?, "
                    End If
                    If .ClottingMinute > 0 Then
                        cmdString &= "TFN_CLOTTINGMIN=?, "
                    End If
                    cmdString &= "TFN_BEFORETEMPRATURE=?, "
                    cmdString &= "TFN_DURINGTEMPRATURE=?, "
                    cmdString &= "TFN_AFTERTEMPRATURE=?, "
                    cmdString &= "TFN_BEFOREPULSE=?, "
                    cmdString &= "TFN_DURINGPULSE=?, "
                    cmdString &= "TFN_AFTERPULSE=?, "
                    cmdString &= "TFN_BEFORESBP=?, "
                    cmdString &= "TFN_BEFOREDBP=?, "
                    cmdString &= "TFN_DURINGSBP=?, "
                    cmdString &= "TFN_DURINGDBP=?, "
                    cmdString &= "TFN_AFTERSBP=?, "
                    cmdString &= "TFN_PRETRANEHB=?, "
                    cmdString &= "TFN_PRETRANPLATELET=?, "
                    cmdString &= "TFN_PRETRANWCC=?, "
                    ' LT_CODE sits between PRETRANWCC and URINEVOLUME in this SET list, and
                    ' TFN_AFTERDBP comes last. The parameter list below follows exactly this
                    ' order, not the insert's order.
                    cmdString &= "LT_CODE=?, "
                    cmdString &= "TFN_URINEVOLUME=?, "
                    cmdString &= "TFC_PREREACTSTATUS=?, "
                    cmdString &= "TFC_ATYPICALANTIBODIES=?, "
                    cmdString &= "TFC_HOPREGNANCY=?, "
                    cmdString &= "TFC_HOMISCARRIAGE=?, "
                    cmdString &= "TFN_SAMESETTRANSFUSE=?, "
                    cmdString &= "TFC_INJECTEDREAGENT=?, "
                    cmdString &= "TFC_PROVIDEDMEDICINE=?, "
                    cmdString &= "TFN_WARMEDCOMPONENT=?, "
                    cmdString &= "TFN_VOLUMEWARMED=?, "
                    cmdString &= "TFC_RITCODE=?, "
                    cmdString &= "IT_CODE=?, "
                    cmdString &= "DS_CODE=?, "
                    cmdString &= "DO_CODE=?, "
                    cmdString &= "TFN_AFTERDBP=? WHERE  TFN_SLNO=? "

                    oCmd.Parameters.Clear()
                    oCmd.CommandText = cmdString
                    ' The order here mirrors the SET list above, and Slno is bound last for the
                    ' WHERE clause. For example, with both clotting values zero, there are 34 SET
                    ' placeholders plus the WHERE one, 35 parameters in all.
                    AddParameter(oCmd, .PatientNo)
                    AddParameter(oCmd, .DonorNo)
                    AddParameter(oCmd, .BagNo)
                    Dim param3 As New OleDbParameter("", OleDbType.LongVarChar)
                    param3.Value = .Notes
                    oCmd.Parameters.Add(param3)
                    AddParameter(oCmd, .UserCode)
                    AddParameter(oCmd, .MultiHospitalCode)
                    AddParameter(oCmd, .RequestNo)
                    AddParameter(oCmd, .Qty)
                    If .ClottingHour > 0 Then
                        AddParameter(oCmd, .ClottingHour)
                    End If
                    If .ClottingMinute > 0 Then
                        AddParameter(oCmd, .ClottingMinute)
                    End If
                    AddParameter(oCmd, .Beforetemprature)
                    AddParameter(oCmd, .Duringtemprature)
                    AddParameter(oCmd, .Aftertemprature)
                    AddParameter(oCmd, .Beforepulse)
                    AddParameter(oCmd, .Duringpulse)
                    AddParameter(oCmd, .Afterpulse)
                    AddParameter(oCmd, .BeforeSBP)
                    AddParameter(oCmd, .BeforeDBP)
                    AddParameter(oCmd, .DuringSBP)
                    AddParameter(oCmd, .DuringDBP)
                    AddParameter(oCmd, .AfterSBP)
                    AddParameter(oCmd, .Pretranhb)
                    AddParameter(oCmd, .Pretranplatelet)
                    AddParameter(oCmd, .PretranWCC)
                    AddParameter(oCmd, .ltcode)
                    AddParameter(oCmd, .VolUrine)
                    AddParameter(oCmd, .TransRect)
                    AddParameter(oCmd, .Atypical)
                    AddParameter(oCmd, .HOPeg)
                    AddParameter(oCmd, .HOMis)
                    AddParameter(oCmd, .TransNo)
                    AddParameter(oCmd, .pack)
                    AddParameter(oCmd, .Medication)
                    AddParameter(oCmd, .BloodInf)
                    AddParameter(oCmd, .CompInfused)
                    AddParameter(oCmd, .ritcode)
                    AddParameter(oCmd, .itcode)
                    AddParameter(oCmd, .dscode)
                    AddParameter(oCmd, .docode)
                    AddParameter(oCmd, .AfterDBP)
                    AddParameter(oCmd, .Slno)
                    ' When no note has this Slno, the update changes 0 rows and the steps below
                    ' still run.
                    Dim objrows As Integer = oCmd.ExecuteNonQuery()

                    'delete TransfusionMultiVitals
                    cmdString = "DELETE FROM TRANSFUSIONMULTIVITALS WHERE TFN_SLNO=?"
                    ' All existing vitals rows for the note are removed and then re-created from
                    ' the DTO. The DTO list is therefore the complete new set, and an empty list
                    ' leaves the note with no vitals.
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = cmdString
                    AddParameter(oCmd, .Slno)
                    oCmd.ExecuteNonQuery()

                    'Insert TransfusionMultiVitals
                    For Each multiVit In .TransfusionMultiVitals
                        ' Same insert as the new-note branch, keyed by the existing Slno.
                        cmdString = "INSERT INTO TRANSFUSIONMULTIVITALS ( "
                        cmdString &= " TFN_SLNO,TMN_HOUR,TMN_MINUTE,TMN_TEMP,TMC_PULSE,TMC_RESP,TMN_SBP,TMN_DBP, "
                        cmdString &= "TMC_OBSERVATION, NR_SLNO, TMC_REMARKS "
                        cmdString &= " ) "
                        cmdString &= " VALUES ( "
                        cmdString &= " ?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?,"
                        cmdString &= "?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?, "
                        cmdString &= " ?) "
                        oCmd.Parameters.Clear()
                        oCmd.CommandText = cmdString
                        AddParameter(oCmd, .Slno)
                        AddParameter(oCmd, multiVit.Hour)
                        AddParameter(oCmd, multiVit.Minute)
                        AddParameter(oCmd, multiVit.Temp)
                        AddParameter(oCmd, multiVit.Pulse)
                        AddParameter(oCmd, multiVit.Resp)
                        AddParameter(oCmd, multiVit.Sbp)
                        AddParameter(oCmd, multiVit.Dbp)
                        AddParameter(oCmd, multiVit.Observation)
                        AddParameter(oCmd, multiVit.Nr_slno)
                        AddParameter(oCmd, multiVit.Remarks)
                        oCmd.ExecuteNonQuery()
                    Next
                End If

                ' This runs in both modes. For a new note it finds no rows to delete. For an edit
                ' it clears the old answers, so the symptom list in the DTO replaces them
                ' completely.
                cmdString = "delete TRANSFUSIONSYMPTOMS where TFN_SLNO= ?"
                oCmd.Parameters.Clear()
                oCmd.CommandText = cmdString
                AddParameter(oCmd, .Slno)
                oCmd.ExecuteNonQuery()

                ' Each symptom code and its answer becomes one row under the note's Slno.
                For Each datalist As TransfuseSymptomsDto In reactionDto.TransfusionSignsSymptoms
                    cmdString = "INSERT INTO TRANSFUSIONSYMPTOMS (TFN_SLNO, SS_CODE, SSC_ANSWER) values ( "
                    cmdString &= "?, "
                    cmdString &= "?, "
                    cmdString &= "?) "
                    oCmd.Parameters.Clear()
                    oCmd.CommandText = cmdString
                    AddParameter(oCmd, .Slno)
                    AddParameter(oCmd, datalist.SSCODE)
                    AddParameter(oCmd, datalist.SSANS)
                    oCmd.ExecuteNonQuery()
                Next

            End With

            ' Committing releases the TRANSFUSIONNOTE table lock taken on insert and makes the
            ' note, vitals and symptoms visible together.
            oTrn.Commit()
            o_Option_Cn.Close()
            Return True

        Catch ex As Exception
            ' The log text includes the type and method names, the exception message and the
            ' current HTTP request's raw URL, so the message expects to run inside a web request.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rolling back undoes every statement above, including a partially written vitals or
            ' symptom list, and releases the table lock.
            oTrn.Rollback()
            Return False
        Finally
            ' Disposing the connection also closes it on the failure path, where Close is not
            ' called explicitly.
            oCmd.Dispose()
            o_Option_Cn.Dispose()
        End Try

    End Function

#End Region

    ''' <summary>
    ''' Returns every note whose TFC_FINALBAGNO equals BagNo, so a bag with several notes gives
    ''' several rows, and an unknown bag gives an empty table. Nothing is returned only when an
    ''' exception occurred, which lets callers tell a failure apart from a bag with no notes.
    ''' </summary>
    Public Function GetNotesDetails(ByVal BagNo As String, ByVal MHCODE As String) As DataTable

        Dim oAppSettings As New AppSettings()
        Dim oDt As New DataTable
        Dim oCmd As New OleDbCommand
        Dim cmdString As String = ""
        Dim o_Option_Cn As New OleDbConnection()

        Try

            o_Option_Cn.ConnectionString = oAppSettings.GetConnectionString()
            o_Option_Cn.Open()
            oCmd.Connection = o_Option_Cn

            ' Must run before the SQL below is built, because the returned text is concatenated in
            ' front of the dosagemast table name.
            sClinicalUser = oAppSettings.GetClinicalUser()

            cmdString = " SELECT TFN_SLNO, "
            cmdString &= "       TRANSFUSIONNOTE.PT_NO, "
            cmdString &= "       TRANSFUSIONNOTE.DNC_CODE, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_FINALBAGNO, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_NOTES, "
            ' The entry date comes back as 12-hour text with AM or PM, for example '05/03/2024
            ' 02:07:09 PM'. The start and end times are returned as date values, not as text.
            cmdString &= "      TO_CHAR( TRANSFUSIONNOTE.TFD_ENTDATE , 'dd/MM/yyyy hh:mi:ss AM') TFD_ENTDATE, "
            cmdString &= "       TRANSFUSIONNOTE.BR_CODE, "
            cmdString &= "       TRANSFUSIONNOTE.US_CODE, "
            cmdString &= "       USERS.USC_NAME, "
            cmdString &= "       PATIENT.PTC_PTNAME, "
            cmdString &= "       DONORLIST.DNC_NAME, "
            cmdString &= "       TRANSFUSIONNOTE.TFD_STARTTIME, "
            cmdString &= "       TRANSFUSIONNOTE.TFD_ENDTIME, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_QTY, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_BEFORETEMPRATURE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_DURINGTEMPRATURE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_AFTERTEMPRATURE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_BEFOREPULSE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_DURINGPULSE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_AFTERPULSE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_BEFORESBP, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_BEFOREDBP, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_DURINGSBP, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_DURINGDBP, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_AFTERSBP, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_PRETRANEHB, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_PRETRANPLATELET, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_PRETRANWCC, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_URINEVOLUME, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_PREREACTSTATUS, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_ATYPICALANTIBODIES, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_HOPREGNANCY, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_HOMISCARRIAGE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_SAMESETTRANSFUSE, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_INJECTEDREAGENT, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_RITCODE, "
            ' The two MEDDESC lookups read the same table by different codes, TFC_RITCODE and
            ' IT_CODE, and return their descriptions as RNAME and DNAME. A code with no match
            ' yields NULL rather than dropping the row.
            cmdString &= "       (SELECT MEDDESC.ITC_DESC   FROM MEDDESC  WHERE MEDDESC.IT_CODE =TRANSFUSIONNOTE.TFC_RITCODE) RNAME, "
            cmdString &= "       TRANSFUSIONNOTE.IT_CODE, "
            cmdString &= "       (SELECT MEDDESC.ITC_DESC   FROM MEDDESC  WHERE MEDDESC.IT_CODE =TRANSFUSIONNOTE.IT_CODE) DNAME, "
            cmdString &= "       TRANSFUSIONNOTE.DS_CODE, "
            ' A dosage code with no match in the dosage table gives a NULL dsc_desc.
            cmdString &= "       (SELECT dsc_desc   FROM " & sClinicalUser & "dosagemast  WHERE ds_code =TRANSFUSIONNOTE.DS_CODE) dsc_desc , "
            cmdString &= "       TRANSFUSIONNOTE.TFN_WARMEDCOMPONENT, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_VOLUMEWARMED, "
            cmdString &= "       TRANSFUSIONNOTE.LT_CODE, "
            cmdString &= "        (SELECT LABTECHNICIAN.LTC_DESC   FROM LABTECHNICIAN  WHERE LABTECHNICIAN.LT_CODE =TRANSFUSIONNOTE.LT_CODE) LTC_DESC, "
            cmdString &= "       TRANSFUSIONNOTE.DO_CODE, "
            cmdString &= "       (SELECT DOCTOR.DOC_NAME   FROM DOCTOR  WHERE DOCTOR.DO_CODE =TRANSFUSIONNOTE.DO_CODE) DOC_NAME, "
            cmdString &= "       TRANSFUSIONNOTE.TFC_PROVIDEDMEDICINE, "
            cmdString &= "       TRANSFUSIONNOTE.TFN_AFTERDBP, TFN_CLOTTINGHOUR, TFN_CLOTTINGMIN "
            cmdString &= "  FROM TRANSFUSIONNOTE, "
            cmdString &= "       DONORLIST, "
            cmdString &= "       USERS, "
            cmdString &= "       PATIENT "
            ' The Oracle (+) outer joins keep a note even when its patient, donor or user row is
            ' missing; those name columns then come back as NULL.
            cmdString &= " WHERE     TRANSFUSIONNOTE.PT_NO = PATIENT.PT_NO(+) "
            cmdString &= "       AND TRANSFUSIONNOTE.DNC_CODE = DONORLIST.DNC_CODE(+) "
            cmdString &= "       AND TRANSFUSIONNOTE.US_CODE = USERS.US_CODE(+) "
            ' Only the bag number filters the rows; it is bound as the single positional
            ' parameter.
            cmdString &= "       AND TFC_FINALBAGNO = ? "

            oCmd.CommandText = cmdString
            AddParameter(oCmd, BagNo)
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            o_Option_Cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Slno is bound as a string, and the database compares it with TFN_SLNO. The constant SAVED
    ''' and REMOVED columns give each returned row starting values of 0.
    ''' </summary>
    Public Function GetMultiTransVitals(ByVal Slno As String, ByVal MHCODE As String) As DataTable

        Dim oAppSettings As New AppSettings()
        Dim oDt As New DataTable
        Dim oCmd As New OleDbCommand
        Dim cmdString As String = ""
        Dim o_Option_Cn As New OleDbConnection()

        Try

            o_Option_Cn.ConnectionString = oAppSettings.GetConnectionString()
            o_Option_Cn.Open()
            oCmd.Connection = o_Option_Cn

            cmdString &= "SELECT TFN_SLNO, "
            ' SUBSTR(..., -2) keeps the last two characters after prefixing '00', which zero-pads
            ' the time. For example, hour 7 and minute 5 give '007' and '005', shown as '07:05'. A
            ' value of three digits or more keeps only its last two digits.
            cmdString &= "  SUBSTR('00' "
            cmdString &= "  ||TO_CHAR(TMN_HOUR),-2) "
            cmdString &= "  ||':' "
            cmdString &= "  ||SUBSTR('00' "
            cmdString &= "  ||TO_CHAR(TMN_MINUTE),-2) AS VIT_TIME, "
            cmdString &= "  TMN_TEMP        AS VIT_TEMP , "
            cmdString &= "  TMC_PULSE       AS VIT_PULSE, "
            cmdString &= "  TMC_RESP        AS VIT_RESP, "
            cmdString &= "  TMN_SBP         AS VIT_SBP, "
            cmdString &= "  TMN_DBP         AS VIT_DBP, "
            cmdString &= "  TMC_OBSERVATION AS VIT_OBSERVATION, "
            cmdString &= "  NR_SLNO         AS VIT_RECId, "
            ' The nurse name is looked up per row from NR_SLNO; when no nurse matches, VIT_RECNAME
            ' is NULL.
            cmdString &= "  (SELECT NURSE.NR_NAME "
            cmdString &= "  FROM NURSE "
            cmdString &= "  WHERE NURSE.NR_SLNO =TRANSFUSIONMULTIVITALS.NR_SLNO "
            cmdString &= "  ) AS VIT_RECNAME, "
            cmdString &= "  TMC_REMARKS       AS VIT_REMARK, "
            cmdString &= "   0 AS SAVED, "
            cmdString &= "   0  AS REMOVED "
            cmdString &= "FROM TRANSFUSIONMULTIVITALS "
            cmdString &= "WHERE TFN_SLNO = ? "

            oCmd.CommandText = cmdString
            AddParameter(oCmd, Slno)
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            o_Option_Cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists only symptoms whose SSC_ACTIVE is 'Y'. The MHCODE argument does not filter the rows.
    ''' </summary>
    Public Function GetTransfusionSignsSymptoms(ByVal MHCODE As String) As DataTable

        Dim oAppSettings As New AppSettings()
        Dim oDt As New DataTable
        Dim oCmd As New OleDbCommand
        Dim cmdString As String = ""
        Dim o_Option_Cn As New OleDbConnection()

        Try

            o_Option_Cn.ConnectionString = oAppSettings.GetConnectionString()
            o_Option_Cn.Open()
            oCmd.Connection = o_Option_Cn

            ' ROW_NUMBER follows the same SS_Code order as the outer ORDER BY, and the number is
            ' joined with a dot into text. The first three rows read '1.', '2.' and '3.'.
            cmdString = "SELECT ROW_NUMBER () OVER (ORDER BY SS_Code ASC)||'.'  SlNo, SS_CODE, SSC_DESC "
            cmdString &= "FROM SYMPTOMSMASTER "
            cmdString &= "WHERE SSC_ACTIVE = 'Y' "
            cmdString &= "ORDER BY SS_Code ASC "

            oCmd.CommandText = cmdString
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using

            Return oDt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            o_Option_Cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads every row of BLOODBANKPARAMETER. An empty table yields an empty DataTable, and Nothing
    ''' is returned only when an exception occurred.
    ''' </summary>
    Public Function ConfirmDetailedTransfuseInfo(ByVal MHCODE As String) As DataTable
        Dim oAppSettings As New AppSettings()
        Dim oDt As New DataTable
        Dim oCmd As New OleDbCommand
        Dim CmbString As String = ""
        Dim cmdString As String = ""
        Dim errmsg As String = ""
        Dim o_Option_Cn As New OleDbConnection()
        Try
            o_Option_Cn.ConnectionString = oAppSettings.GetConnectionString()
            o_Option_Cn.Open()
            oCmd.Connection = o_Option_Cn
            ' NVL turns a NULL detailed-transfusion flag into 'N'. BLC_ALLOWMULTIVITALS has no
            ' default and can come back NULL.
            cmdString = "select nvl(P.BLC_ENABLEDETAILEDTRANFUSE,'N') BLC_ENABLEDETAILEDTRANFUSE,P.BLC_ALLOWMULTIVITALS from BLOODBANKPARAMETER P"
            oCmd.CommandText = cmdString
            Using dr As OleDbDataReader = oCmd.ExecuteReader
                oDt.Load(dr)
            End Using
            Return oDt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            o_Option_Cn.Dispose()
        End Try
    End Function
End Class
