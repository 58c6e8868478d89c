' Saves a dialysis plan in one OleDb transaction, together with its medication rows, plan
' objective answers, patient comorbidities, visit measurements and prescription serology. Mode "N"
' inserts the DIALYSISPLAN row and mode "E" updates the existing row for the same visit number.
' After that, both branches run the same sequence: the medication upsert, the objective rows, the
' comorbidity upsert, the DIALYSISVISIT update and then the DIALYSIS_PRESCRIPTION update, whose
' key is read from the visit row. Most values are spliced into the SQL text with single quotes
' doubled, while the long remark and result texts go through positional ? parameters. Any
' exception rolls back every statement of the call, logs the failure and returns False; a mode
' other than "N" or "E" runs no statement, commits the empty transaction and returns True.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.Globalization
Imports System.Linq

Imports Cylaza.Sysatro.CAS.Core.Dialysis

Partial Public Class DialysisDAL


    ''' <summary>
    ''' Save or update HD ,pc,pd and ld plan
    ''' </summary>
    Function SaveUpdateHDPlan(ByVal _HDPlanDTO As HDialysisPlanDTO, ByVal _DialysisDTO As Dialysis, Optional ByVal _Mode As Char = "E") As Boolean

        ' AppSettings supplies both the connection string and the error log writer used in the
        ' Catch block.
        Dim _AppSettings As New AppSettings
        ' The command and connection are class members rather than locals; each call replaces them
        ' with new objects, and the Finally block disposes of them.
        _OleDbCommand = New OleDbCommand()
        _OleConn = New OleDbConnection
        Dim lRowsAffected As Long
        Dim isSaved As Boolean
        Dim sqlQuery As String
        ' This stays unassigned until BeginTransaction succeeds, which is how the Catch block
        ' tells whether there is anything to roll back.
        Dim _OleDbTransaction As OleDbTransaction
        sqlQuery = ""
        lRowsAffected = 0
        Dim stEnable As String = "N"

        Try

            _OleConn.ConnectionString = _AppSettings.GetConnectionString()
            _OleConn.Open()
            _OleDbCommand.Connection = _OleConn
            ' Every statement below runs on this single transaction, so the plan, its child rows,
            ' the visit and the prescription are committed together or not at all. OleDb refuses
            ' to run a command on a connection with a pending transaction unless the command
            ' carries that transaction.
            _OleDbTransaction = _OleConn.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction
            Dim _Params As OleDbParameter

            Dim rowsAffected As Integer

            _OleDbCommand.Parameters.Clear()

            ' _Mode is compared to single characters; because the default is "E", callers that
            ' omit it edit an existing plan.
            If _Mode = "N" Then

                Dim _plan As HDialysisPlanDTO = _HDPlanDTO

                ' The column list must match the VALUES list built below position by position,
                ' including the single ? that stands for DPC_OUTSIDEVACCINATION.
                sqlQuery = " INSERT INTO DIALYSISPLAN ( "
                sqlQuery += "DV_SLNO,DPN_OBPREWGT,DPN_OBWGTGAIN,"
                sqlQuery += "DPN_OBSBP, DPN_OBDBP, DPN_OBDPPULSE, DPN_OBTEMP,  "
                sqlQuery += "DPN_OBRESP, DPC_ACC_TYPE, DPC_ACC_SITE,  "
                sqlQuery += "DPC_BATHCOND, DPN_DURATION, DPN_BLOODFLOWRATE,"
                sqlQuery += "DPN_DIALYSATEFLOWRATE, DPN_BOLUS, DPN_LMWH,"
                sqlQuery += "DPN_UFGOAL, DPN_INFUSION, DPN_HEPARINFREE,"
                sqlQuery += "DPN_UFPROFILE, DPN_NEEDLESICE_A, DPN_NEEDLESICE_V,DPN_OUTSIDEHDCOUNT,DPC_OUTSIDEVACCINATION,HTC_CODE,  "
                sqlQuery += "DPN_CONDUCTIVITY, DPC_DIALYSATEKPLUS, DPC_EDEMA,HDC_AVCANNULATEDBY,HDC_PRIMINGDONEBY,HDC_CATHETERPREPAREDBY,DPC_HEPARINFREEREASON) "
                sqlQuery += "VALUES (  "

                ' Text columns are wrapped in quotes with each embedded quote doubled, so ab'c is
                ' sent as 'ab''c'. Numeric properties are concatenated bare, so their string form
                ' in the current culture's number format becomes the SQL literal.
                sqlQuery = sqlQuery + "'" & Replace(_plan.DvSlno, "'", "''") & "'," & _plan.PreWeight & "," & _plan.WeightGain & ",  "
                sqlQuery = sqlQuery + "" & _plan.SBP & ", " & _plan.DBP & ", " & _plan.Pulse & "," & _plan.Temp & ","
                sqlQuery = sqlQuery + "" & _plan.Respiration & ",'" & Replace(_plan.AccType, "'", "''") & "','" & Replace(_plan.AccSite, "'", "''") & "',"

                sqlQuery = sqlQuery + "'" & Replace(_plan.BathCond, "'", "''") & "'," & _plan.Duration & "," & _plan.BloodFlowRate & ","
                sqlQuery = sqlQuery + "" & _plan.DialysateFlowRate & "," & _plan.Bolus & "," & _plan.LMWH & ","
                sqlQuery = sqlQuery + "'" & Replace(_plan.UFGoal, "'", "''") & "'," & _plan.Infusion & ",'" & Replace(_plan.HeparinFree, "'", "''") & "',"

                ' This ? is the only placeholder in the statement. OleDb binds placeholders by
                ' position, so the one parameter added below fills DPC_OUTSIDEVACCINATION with
                ' OutsideTestRemark.
                sqlQuery = sqlQuery + "" & _plan.UFProfile & "," & _plan.AccNedleSizeA & "," & _plan.AccNedleSizeB & "," & _plan.OutsideTestCount & ",?,'" & Replace(_plan.HeparinType, "'", "''") & "', "
                sqlQuery = sqlQuery + "" & _plan.Conductivity & ",'" & Replace(_plan.DialKplus, "'", "''") & "','" & Replace(_plan.Edema, "'", "''") & "','" & Replace(_plan.AvcanulatedBy, "'", "''") & "','" & Replace(_plan.PrimingDoneby, "'", "''") & "','" & Replace(_plan.CatheterPrepBy, "'", "''") & "','" & Replace(_plan.HeparinFreeReason, "'", "''") & "')"
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = sqlQuery
                ' The remark is bound as a long text parameter instead of being spliced into the
                ' SQL text like the other columns.
                _Params = New OleDbParameter("?", OleDbType.LongVarChar)
                _Params.Value = _plan.OutsideTestRemark
                _OleDbCommand.Parameters.Add(_Params)
                rowsAffected = _OleDbCommand.ExecuteNonQuery()

                ''''''''Medication'''''''''''''''''''''''''''
                '''''''save the dialysis medication''''''''''
                If Not _plan.lstDialMedication Is Nothing AndAlso _plan.lstDialMedication.Count > 0 Then
                    Dim mediSLNO As Object
                    sqlQuery = ""
                    ' One query reads the next free medication number: the largest stored DMN_SLNO
                    ' plus one, or 1 through NVL when the table is empty. The loop then hands out
                    ' consecutive numbers from it; with 41 as the current maximum, the first new
                    ' item gets 42 and the second gets 43.
                    sqlQuery = "select nvl(max(DMN_SLNO),0)+1 MaxSlNo from dialysis_medication"
                    _OleDbCommand.CommandText = sqlQuery
                    mediSLNO = _OleDbCommand.ExecuteScalar()

                    Dim slno As Integer
                    Dim rowAffect As Integer
                    For slno = 0 To _plan.lstDialMedication.Count - 1
                        sqlQuery = ""

                        ' An item with a positive MediSlNo already has a stored row and is
                        ' updated; zero or a negative value marks a new item, which is inserted.
                        If (_plan.lstDialMedication(slno).MediSlNo <> 0) AndAlso (_plan.lstDialMedication(slno).MediSlNo > 0) Then
                            sqlQuery = " UPDATE DIALYSIS_MEDICATION "
                            sqlQuery = sqlQuery & " SET IT_CODE='" & Replace(_plan.lstDialMedication(slno).ItemCode, "'", "''") & "',DMC_REMARKS='" & Replace(_plan.lstDialMedication(slno).MediRemarks, "'", "''") & "'"
                            ' Only IT_CODE and DMC_REMARKS change, and the row is located by the
                            ' item's own DialSLNo, not by the plan's DvSlno.
                            sqlQuery = sqlQuery & " WHERE DMN_SLNO=" & _plan.lstDialMedication(slno).MediSlNo & " AND DV_SLNO='" & Replace(_plan.lstDialMedication(slno).DialSLNo, "'", "''") & "'"
                        Else
                            sqlQuery = " INSERT INTO DIALYSIS_MEDICATION "
                            sqlQuery = sqlQuery + " (DMN_SLNO,DV_SLNO,IT_CODE,DMC_REMARKS)"
                            sqlQuery = sqlQuery & "  VALUES(" & mediSLNO & ",'" & Replace(_plan.lstDialMedication(slno).DialSLNo, "'", "''") & "','" & Replace(_plan.lstDialMedication(slno).ItemCode, "'", "''") & "',"
                            sqlQuery = sqlQuery & " '" & Replace(_plan.lstDialMedication(slno).MediRemarks, "'", "''") & "')"
                            ' mediSLNO holds the scalar returned by the database as an Object, so
                            ' this addition is late bound. It advances only on inserts, so updated
                            ' items do not use up a number.
                            mediSLNO = mediSLNO + 1

                        End If

                        ' Each item runs as its own statement inside the shared transaction, so a
                        ' failure here also rolls back the plan row written above.
                        _OleDbCommand.CommandText = sqlQuery
                        rowAffect = _OleDbCommand.ExecuteNonQuery()
                        sqlQuery = ""
                    Next
                End If
                '''''''''''''''''' save the Plan Objectives '''''''''''''''
                Dim i As Integer
                Dim planobjIns As Integer
                If Not _plan.lstPlanobjectives Is Nothing AndAlso _plan.lstPlanobjectives.Count > 0 Then

                    ' Each objective becomes one DIALYSISPLAN_LIST row keyed by its own DvSlno and
                    ' question id. This branch only inserts, while the edit branch clears the
                    ' visit's rows first.
                    For i = 0 To _plan.lstPlanobjectives.Count - 1

                        Dim sqlPlanObj As String
                        sqlPlanObj = ""
                        sqlPlanObj = "INSERT INTO DIALYSISPLAN_LIST (DV_SLNO,HQ_ID,HQ_VALUE)"
                        sqlPlanObj = sqlPlanObj & "VALUES('" & Replace(_plan.lstPlanobjectives(i).DvSlno, "'", "''") & "','" & Replace(_plan.lstPlanobjectives(i).QuestionId, "'", "''") & "','" & Replace(_plan.lstPlanobjectives(i).Value, "'", "''") & "')"

                        _OleDbCommand.CommandText = sqlPlanObj
                        planobjIns = _OleDbCommand.ExecuteNonQuery()

                    Next

                End If
                ''''''''save the comobidity ''''''''
                Dim ptno As String
                If Not _plan.LstCommorbidities Is Nothing AndAlso _plan.LstCommorbidities.Count > 0 Then
                    ' The patient number comes from the first distinct PatientNo in the list, so
                    ' the existence check below covers that patient only.
                    ptno = (From item In _plan.LstCommorbidities
                            Select item.PatientNo).Distinct()(0).ToString

                    ' The count decides the strategy: with no stored rows, every item is inserted
                    ' directly; otherwise each item is updated in place and inserted only when the
                    ' update matches no row.
                    sqlQuery = "SELECT COUNT(*) FROM PATIENTCOMMORBIDITIES WHERE PT_NO ='" & Replace(ptno, "'", "''") & "'"
                    Dim col As Integer
                    _OleDbCommand.CommandText = sqlQuery
                    col = _OleDbCommand.ExecuteScalar()
                    Dim rowAffected As Integer
                    ' For example, a patient with no rows and two codes in the list gets two
                    ' inserts, while a patient who already has one of those codes gets one update
                    ' and one fallback insert.
                    If col = 0 Then
                        Dim commobidity As PatientCommorbidities
                        For Each commobidity In _plan.LstCommorbidities
                            Dim colm As PatientCommorbidities = commobidity

                            sqlQuery = "INSERT INTO PATIENTCOMMORBIDITIES( "
                            sqlQuery = sqlQuery & " CBC_CODE,PT_NO,US_CODE,  "
                            sqlQuery = sqlQuery & " PCD_EDDATE,PCC_STATUS) "
                            sqlQuery = sqlQuery & " VALUES ( "
                            sqlQuery = sqlQuery & " '" & Replace(colm.CommorbidityCode, "'", "''") & "','" & Replace(colm.PatientNo, "'", "''") & "','" & Replace(colm.UserCode, "'", "''") & "', "
                            ' PCD_EDDATE takes the database server's SYSDATE, not a time supplied
                            ' by the client.
                            sqlQuery = sqlQuery & " SYSDATE,'" & Replace(colm.CommStat, "'", "''") & "')"

                            _OleDbCommand.CommandText = sqlQuery
                            rowAffected = _OleDbCommand.ExecuteNonQuery()
                            colm = Nothing
                        Next
                    Else
                        Dim commobidity As PatientCommorbidities
                        For Each commobidity In _plan.LstCommorbidities
                            Dim colm As PatientCommorbidities = commobidity

                            sqlQuery = "UPDATE PATIENTCOMMORBIDITIES SET  "
                            ' The SET clause rewrites the code and the patient number with the
                            ' same values used in the WHERE clause, so in effect only US_CODE,
                            ' PCC_STATUS and PCD_EDDATE change.
                            sqlQuery = sqlQuery & " CBC_CODE = '" & Replace(colm.CommorbidityCode, "'", "''") & "',PT_NO='" & Replace(colm.PatientNo, "'", "''") & "',US_CODE='" & Replace(colm.UserCode, "'", "''") & "',  "
                            sqlQuery = sqlQuery & " PCD_EDDATE=SYSDATE,PCC_STATUS='" & Replace(colm.CommStat, "'", "''") & "'  "
                            sqlQuery = sqlQuery & " WHERE "
                            sqlQuery = sqlQuery & " CBC_CODE = '" & Replace(colm.CommorbidityCode, "'", "''") & "' AND PT_NO= '" & Replace(colm.PatientNo, "'", "''") & "' "
                            _OleDbCommand.CommandText = sqlQuery
                            rowAffected = _OleDbCommand.ExecuteNonQuery()
                            ' A code not yet stored for the patient is added.
                            If rowAffected = 0 Then
                                ' Clearing removes any parameter left from earlier statements, so
                                ' the four ? placeholders take exactly the four values added next,
                                ' in column order.
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.CommandText = "INSERT INTO PATIENTCOMMORBIDITIES (CBC_CODE,PT_NO,US_CODE,PCD_EDDATE,PCC_STATUS) VALUES (?,?,?,SYSDATE,?)"
                                ' If(x, "") sends an empty string instead of Nothing when a
                                ' property is unset.
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.CommorbidityCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.PatientNo, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.UserCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.CommStat, ""))
                                rowAffected = _OleDbCommand.ExecuteNonQuery()
                            End If
                            colm = Nothing
                        Next
                    End If
                End If
                ' Only the local alias is cleared; the argument _HDPlanDTO still refers to the
                ' plan, which is why the statements below read DvSlno from it.
                _plan = Nothing

                ' The visit update copies the measurement, machine, dialyser, reuse count and
                ' blood group values of the Dialysis object onto the visit row with the plan's
                ' visit number.
                Dim ldpc As Dialysis = _DialysisDTO
                sqlQuery = ""
                sqlQuery = "UPDATE DIALYSISVISIT"
                sqlQuery = sqlQuery & " SET DVC_SUBJECTIVE='" & Replace(ldpc.Subjective, "'", "''") & "',DVN_LDPREWGT=" & ldpc.Preweight & ", "
                sqlQuery = sqlQuery & " DVN_LDPOSTWGT=" & ldpc.PostWeight & ",DVN_LDSBP=" & ldpc.StartBP & ",DVN_PRELDSBP=" & ldpc.StartPreBP & ","
                sqlQuery = sqlQuery & " DVN_LDDBP=" & ldpc.EndBP & ",DVN_PRELDDBP=" & ldpc.EndPreBP & ",DVC_LDMACHINE='" & Replace(ldpc.Machine, "'", "''") & "',"


                sqlQuery = sqlQuery & " Dvc_Lddialyzerbrand='" & Replace(ldpc.DialyzerBrand, "'", "''") & "',DVC_LDDIALYSERTYPE='" & Replace(ldpc.Dialyser, "'", "''") & "',DVN_LDREUSENO=" & ldpc.ReUseNo & ","
                sqlQuery = sqlQuery & " DVC_PDMACHINE='" & Replace(ldpc.PostMachine, "'", "''") & "',Dvc_Pddialyzerbrand='" & Replace(ldpc.PostDialyzerBrand, "'", "''") & "',DVC_PDDIALYSERTYPE='" & Replace(ldpc.PostDialyserType, "'", "''") & "',"
                sqlQuery = sqlQuery & " DVN_PDREUSENO=" & ldpc.PostReuseNo & ",DVN_LDFBV=" & ldpc.FBV & ",DVN_LDBLOODTUBINGS=" & ldpc.BloodTubings & ",DVC_BG_CODE='" & Replace(ldpc.BloodGroup, "'", "''") & "', "
                ' A date is formatted as dd/MM/yyyy in the invariant culture and parsed back by
                ' TO_DATE with the matching mask, so the text does not depend on the client's
                ' regional settings. Without a date, the column is assigned an empty string
                ' literal.
                If Not IsNothing(ldpc.DialLastVisitDate) Then sqlQuery = sqlQuery & "Dvd_Lddate = TO_DATE('" & ldpc.DialLastVisitDate.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') " Else sqlQuery = sqlQuery & " Dvd_Lddate = '' "

                ' If no visit has this number, the update changes zero rows and raises no error.
                sqlQuery = sqlQuery & " WHERE DV_SLNO='" & Replace(_HDPlanDTO.DvSlno, "'", "''") & "'"
                _OleDbCommand.CommandText = sqlQuery
                rowsAffected = _OleDbCommand.ExecuteNonQuery
                ldpc = Nothing

                ''''Plan Patient entry is based on DvSlNo
                Dim pNo As Object
                Dim rowAff As Integer

                sqlQuery = ""
                ' The prescription is found through the visit: DP_SLNO is read from the
                ' DIALYSISVISIT row with the plan's visit number.
                sqlQuery = "SELECT DP_SLNO FROM DIALYSISVISIT WHERE  DV_SLNO = '" & Replace(_HDPlanDTO.DvSlno, "'", "''") & "'"
                _OleDbCommand.CommandText = sqlQuery
                ' ExecuteScalar returns the first column of the first row, or Nothing when no
                ' visit matches. The value is concatenated unquoted into the WHERE clause below,
                ' so it is used as a numeric key.
                pNo = _OleDbCommand.ExecuteScalar()

                Dim pats As Dialysis = _DialysisDTO
                sqlQuery = ""
                ' Each of the four test dates is set on its own, and each fragment ends with a
                ' comma because the result columns always follow.
                sqlQuery = "UPDATE DIALYSIS_PRESCRIPTION SET "

                ' The hh and tt patterns produce a 12-hour time with an AM or PM marker, which the
                ' HH12 and AM elements of the mask read back. For example, 14:05:09 is written as
                ' 02:05:09 PM and stored again as 14:05:09.
                If Not IsNothing(pats.HepBDate) Then sqlQuery = sqlQuery & " DPD_HBV_DATE = TO_DATE('" & pats.HepBDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')," Else sqlQuery = sqlQuery & " DPD_HBV_DATE = '',"

                If Not IsNothing(pats.HepCDate) Then sqlQuery = sqlQuery & " DPD_HCV_DATE = TO_DATE('" & pats.HepCDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), " Else sqlQuery = sqlQuery & " DPD_HCV_DATE = '',"
                If Not IsNothing(pats.HivDate) Then sqlQuery = sqlQuery & "DPD_HIV_DATE = TO_DATE('" & pats.HivDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), " Else sqlQuery = sqlQuery & " DPD_HIV_DATE = '',"
                If Not IsNothing(pats.HbsAbDate) Then sqlQuery = sqlQuery & " DPD_HBSAB_DATE= TO_DATE('" & pats.HbsAbDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')," Else sqlQuery = sqlQuery & " DPD_HBSAB_DATE = '', "

                sqlQuery = sqlQuery & " DPC_HBV ='" & Replace(pats.HepatitisB, "'", "''") & "', DPC_HCV= '" & Replace(pats.HepatitisC, "'", "''") & "', DPC_HIV = '" & Replace(pats.HIV, "'", "''") & "',"
                ' The antibody result is the only value sent as a parameter; all the other
                ' serology codes are spliced in as quoted text.
                sqlQuery = sqlQuery & " DPC_HBSAB ='" & Replace(pats.HBsAb, "'", "''") & "', DPC_ANTIHBSABRESULT =?"
                sqlQuery = sqlQuery & " WHERE DP_SLNO=" & pNo & ""
                ' Clearing drops parameters left by earlier statements, so the single ? binds to
                ' ANTIHBSABRESULT.
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = sqlQuery
                _Params = New OleDbParameter("?", OleDbType.LongVarChar)

                _Params.Value = pats.ANTIHBSABRESULT

                _OleDbCommand.Parameters.Add(_Params)
                ' This is the last statement of the new-plan branch; the commit after the If block
                ' makes all of its writes permanent together.
                rowAff = _OleDbCommand.ExecuteNonQuery()
                pats = Nothing
            ElseIf _Mode = "E" Then

                '''''''''''''Edit HD Plan''''''''''''''''''''''
                Dim _plan As HDialysisPlanDTO = _HDPlanDTO

                ' The edit overwrites every plan column of the row with this visit number, so
                ' callers must send the full plan, not only the changed fields.
                sqlQuery = " UPDATE DIALYSISPLAN "

                sqlQuery += "SET  "
                sqlQuery += "    DPN_OBPREWGT    =" & _plan.PreWeight & ","
                sqlQuery += "    DPN_OBWGTGAIN      =" & _plan.WeightGain & ","
                sqlQuery += "    DPN_OBSBP         =" & _plan.SBP & ","
                sqlQuery += "    DPN_OBDBP         =" & _plan.DBP & ","

                sqlQuery += "    DPN_OBDPPULSE      =" & _plan.Pulse & ","
                sqlQuery += "    DPN_OBTEMP     =" & _plan.Temp & ","
                sqlQuery += "    DPN_OBRESP       =" & _plan.Respiration & ","

                sqlQuery += "    DPC_ACC_TYPE='" & Replace(_plan.AccType, "'", "''") & "',"
                sqlQuery += "    DPC_ACC_SITE='" & Replace(_plan.AccSite, "'", "''") & "',"
                sqlQuery += "    DPC_BATHCOND='" & Replace(_plan.BathCond, "'", "''") & "',"
                sqlQuery += "    DPN_DURATION      =" & _plan.Duration & ","
                sqlQuery += "    DPN_BLOODFLOWRATE    =" & _plan.BloodFlowRate & ","
                sqlQuery += "    DPN_DIALYSATEFLOWRATE   =" & _plan.DialysateFlowRate & ",  "
                sqlQuery += "    DPN_BOLUS         =" & _plan.Bolus & " ,"
                sqlQuery += "    DPN_LMWH        =" & _plan.LMWH & ","

                sqlQuery += "    DPN_UFGOAL      ='" & Replace(_plan.UFGoal, "'", "''") & "',"
                sqlQuery += "    DPN_INFUSION       =" & _plan.Infusion & ","
                sqlQuery += "    DPN_HEPARINFREE     ='" & Replace(_plan.HeparinFree, "'", "''") & "',"

                sqlQuery += "    DPN_UFPROFILE        =" & _plan.UFProfile & ","
                sqlQuery += "    DPN_NEEDLESICE_A      =" & _plan.AccNedleSizeA & ","
                sqlQuery += "    DPN_NEEDLESICE_V    =" & _plan.AccNedleSizeB & ", "
                sqlQuery += "    DPN_OUTSIDEHDCOUNT    =" & _plan.OutsideTestCount & ", "
                ' As on insert, the outside remark is the only ? in the statement and is bound by
                ' position to the parameter added below.
                sqlQuery = sqlQuery & "    DPC_OUTSIDEVACCINATION    = ? , "
                sqlQuery += "    HTC_CODE    = '" & Replace(_plan.HeparinType, "'", "''") & "', "
                sqlQuery += "    DPN_CONDUCTIVITY    = " & _plan.Conductivity & " ,"
                sqlQuery += "    DPC_DIALYSATEKPLUS    = '" & Replace(_plan.DialKplus, "'", "''") & "', "
                sqlQuery += "    DPC_EDEMA    = '" & Replace(_plan.Edema, "'", "''") & "',HDC_AVCANNULATEDBY='" & Replace(_plan.AvcanulatedBy, "'", "''") & "',HDC_PRIMINGDONEBY='" & Replace(_plan.PrimingDoneby, "'", "''") & "',HDC_CATHETERPREPAREDBY='" & Replace(_plan.CatheterPrepBy, "'", "''") & "', "
                sqlQuery += "    DPC_HEPARINFREEREASON = '" & Replace(_plan.HeparinFreeReason, "'", "''") & "' "

                ' DV_SLNO is the plan row's key and is never changed by an edit; if no row has
                ' this number, the update affects zero rows and no plan is created.
                sqlQuery += " WHERE  DV_SLNO    =  '" & Replace(_plan.DvSlno, "'", "''") & "'"
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = sqlQuery
                _Params = New OleDbParameter("?", OleDbType.LongVarChar)
                _Params.Value = _plan.OutsideTestRemark
                _OleDbCommand.Parameters.Add(_Params)
                rowsAffected = _OleDbCommand.ExecuteNonQuery()

                ''''''''Medication'''''''''''''''''''''''''''
                '''''''save the dialysis medication''''''''''
                If Not _plan.lstDialMedication Is Nothing AndAlso _plan.lstDialMedication.Count > 0 Then
                    Dim mediSLNO As Object
                    sqlQuery = ""
                    ' Numbering works as in the insert branch: one read of the largest DMN_SLNO
                    ' plus one, then consecutive numbers for new items only.
                    sqlQuery = "select nvl(max(DMN_SLNO),0)+1 MaxSlNo from dialysis_medication"
                    _OleDbCommand.CommandText = sqlQuery
                    mediSLNO = _OleDbCommand.ExecuteScalar()

                    Dim slno As Integer
                    Dim rowAffect As Integer
                    For slno = 0 To _plan.lstDialMedication.Count - 1
                        sqlQuery = ""

                        ' Items with a positive MediSlNo are updated and the others are inserted.
                        ' Items dropped from the list keep their stored rows, because nothing here
                        ' deletes medication.
                        If (_plan.lstDialMedication(slno).MediSlNo <> 0) AndAlso (_plan.lstDialMedication(slno).MediSlNo > 0) Then
                            sqlQuery = " UPDATE DIALYSIS_MEDICATION "
                            sqlQuery = sqlQuery & " SET IT_CODE='" & Replace(_plan.lstDialMedication(slno).ItemCode, "'", "''") & "',DMC_REMARKS='" & Replace(_plan.lstDialMedication(slno).MediRemarks, "'", "''") & "'"
                            sqlQuery = sqlQuery & " WHERE DMN_SLNO=" & _plan.lstDialMedication(slno).MediSlNo & " AND DV_SLNO='" & Replace(_plan.lstDialMedication(slno).DialSLNo, "'", "''") & "'"
                        Else
                            sqlQuery = " INSERT INTO DIALYSIS_MEDICATION "
                            sqlQuery = sqlQuery + " (DMN_SLNO,DV_SLNO,IT_CODE,DMC_REMARKS)"
                            sqlQuery = sqlQuery & "  VALUES(" & mediSLNO & ",'" & Replace(_plan.lstDialMedication(slno).DialSLNo, "'", "''") & "','" & Replace(_plan.lstDialMedication(slno).ItemCode, "'", "''") & "',"
                            sqlQuery = sqlQuery & " '" & Replace(_plan.lstDialMedication(slno).MediRemarks, "'", "''") & "')"
                            mediSLNO = mediSLNO + 1
                        End If
                        _OleDbCommand.CommandText = sqlQuery
                        rowAffect = _OleDbCommand.ExecuteNonQuery()
                        sqlQuery = ""
                    Next
                End If

                Dim sqlQuery2 As String
                ' Objective rows are replaced rather than merged: all rows for the visit are
                ' deleted and the current list is inserted again. Without the delete, the inserts
                ' would add duplicate question rows, and an empty or missing list leaves the visit
                ' with no objectives.
                sqlQuery2 = "DELETE FROM DIALYSISPLAN_LIST WHERE DV_SLNO='" & Replace(_plan.DvSlno, "'", "''") & "'"


                _OleDbCommand.CommandText = sqlQuery2
                _OleDbCommand.ExecuteNonQuery()
                '''''''''''''''''' save the Plan Objectives '''''''''''''''
                Dim i As Integer
                Dim planobjIns As Integer
                If Not _plan.lstPlanobjectives Is Nothing AndAlso _plan.lstPlanobjectives.Count > 0 Then

                    For i = 0 To _plan.lstPlanobjectives.Count - 1

                        Dim sqlPlanObj As String
                        sqlPlanObj = ""
                        sqlPlanObj = "INSERT INTO DIALYSISPLAN_LIST (DV_SLNO,HQ_ID,HQ_VALUE)"
                        sqlPlanObj = sqlPlanObj & "VALUES('" & Replace(_plan.lstPlanobjectives(i).DvSlno, "'", "''") & "','" & Replace(_plan.lstPlanobjectives(i).QuestionId, "'", "''") & "','" & Replace(_plan.lstPlanobjectives(i).Value, "'", "''") & "')"

                        _OleDbCommand.CommandText = sqlPlanObj
                        planobjIns = _OleDbCommand.ExecuteNonQuery()

                    Next

                End If
                ''''''''save the comorbidity ''''''''
                Dim ptno As String
                ' Comorbidities are handled as in the new-plan branch: an existence check on the
                ' first patient number, then either insert every item or update each with an
                ' insert fallback.
                If Not _plan.LstCommorbidities Is Nothing AndAlso _plan.LstCommorbidities.Count > 0 Then
                    ptno = (From item In _plan.LstCommorbidities
                            Select item.PatientNo).Distinct()(0).ToString

                    sqlQuery = "SELECT COUNT(*) FROM PATIENTCOMMORBIDITIES WHERE PT_NO ='" & Replace(ptno, "'", "''") & "'"
                    Dim col As Integer
                    _OleDbCommand.CommandText = sqlQuery
                    col = _OleDbCommand.ExecuteScalar()
                    Dim rowAffected As Integer
                    If col = 0 Then
                        Dim commobidity As PatientCommorbidities
                        For Each commobidity In _plan.LstCommorbidities
                            Dim colm As PatientCommorbidities = commobidity

                            sqlQuery = "INSERT INTO PATIENTCOMMORBIDITIES( "
                            sqlQuery = sqlQuery & " CBC_CODE,PT_NO,US_CODE,  "

                            sqlQuery = sqlQuery & " PCD_EDDATE,PCC_STATUS) "
                            sqlQuery = sqlQuery & " VALUES ( "
                            sqlQuery = sqlQuery & " '" & Replace(colm.CommorbidityCode, "'", "''") & "','" & Replace(colm.PatientNo, "'", "''") & "','" & Replace(colm.UserCode, "'", "''") & "', "

                            sqlQuery = sqlQuery & " SYSDATE,'" & Replace(colm.CommStat, "'", "''") & "')"

                            _OleDbCommand.CommandText = sqlQuery
                            rowAffected = _OleDbCommand.ExecuteNonQuery()
                            colm = Nothing
                        Next
                    Else
                        Dim commobidity As PatientCommorbidities
                        For Each commobidity In _plan.LstCommorbidities
                            Dim colm As PatientCommorbidities = commobidity

                            sqlQuery = "UPDATE PATIENTCOMMORBIDITIES SET  "

                            sqlQuery = sqlQuery & " CBC_CODE = '" & Replace(colm.CommorbidityCode, "'", "''") & "',PT_NO='" & Replace(colm.PatientNo, "'", "''") & "',US_CODE='" & Replace(colm.UserCode, "'", "''") & "',  "

                            sqlQuery = sqlQuery & " PCD_EDDATE=SYSDATE,PCC_STATUS='" & Replace(colm.CommStat, "'", "''") & "'  "
                            sqlQuery = sqlQuery & " WHERE "
                            sqlQuery = sqlQuery & " CBC_CODE = '" & Replace(colm.CommorbidityCode, "'", "''") & "' AND PT_NO= '" & Replace(colm.PatientNo, "'", "''") & "' "
                            _OleDbCommand.CommandText = sqlQuery
                            rowAffected = _OleDbCommand.ExecuteNonQuery()
                            ' A code not yet stored for the patient is added.
                            If rowAffected = 0 Then
                                ' As in the new-plan branch, clearing lines up the four positional
                                ' parameters with the four ? placeholders.
                                _OleDbCommand.Parameters.Clear()
                                _OleDbCommand.CommandText = "INSERT INTO PATIENTCOMMORBIDITIES (CBC_CODE,PT_NO,US_CODE,PCD_EDDATE,PCC_STATUS) VALUES (?,?,?,SYSDATE,?)"
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.CommorbidityCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.PatientNo, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.UserCode, ""))
                                _OleDbCommand.Parameters.AddWithValue("?", If(colm.CommStat, ""))
                                rowAffected = _OleDbCommand.ExecuteNonQuery()
                            End If
                            colm = Nothing
                        Next
                    End If
                End If

                ' Clearing the alias leaves _HDPlanDTO intact for the visit and prescription
                ' statements below.
                _plan = Nothing


                ' From here to the end of the branch, the statements repeat the new-plan branch,
                ' so keeping the two branches in step means editing both copies.
                Dim ldpc As Dialysis = _DialysisDTO
                sqlQuery = ""
                sqlQuery = "UPDATE DIALYSISVISIT"
                sqlQuery = sqlQuery & " SET DVC_SUBJECTIVE='" & Replace(ldpc.Subjective, "'", "''") & "',DVN_LDPREWGT=" & ldpc.Preweight & ", "
                sqlQuery = sqlQuery & " DVN_LDPOSTWGT=" & ldpc.PostWeight & ",DVN_LDSBP=" & ldpc.StartBP & ",DVN_PRELDSBP=" & ldpc.StartPreBP & ","
                sqlQuery = sqlQuery & " DVN_LDDBP=" & ldpc.EndBP & ",DVN_PRELDDBP=" & ldpc.EndPreBP & ",DVC_LDMACHINE='" & Replace(ldpc.Machine, "'", "''") & "',"

                sqlQuery = sqlQuery & " Dvc_Lddialyzerbrand='" & Replace(ldpc.DialyzerBrand, "'", "''") & "',DVC_LDDIALYSERTYPE='" & Replace(ldpc.Dialyser, "'", "''") & "',DVN_LDREUSENO=" & ldpc.ReUseNo & ","
                sqlQuery = sqlQuery & " DVC_PDMACHINE='" & Replace(ldpc.PostMachine, "'", "''") & "',Dvc_Pddialyzerbrand='" & Replace(ldpc.PostDialyzerBrand, "'", "''") & "',DVC_PDDIALYSERTYPE='" & Replace(ldpc.PostDialyserType, "'", "''") & "',"
                sqlQuery = sqlQuery & " DVN_PDREUSENO=" & ldpc.PostReuseNo & ","
                sqlQuery = sqlQuery & " DVN_LDFBV=" & ldpc.FBV & ",DVN_LDBLOODTUBINGS=" & ldpc.BloodTubings & ",DVC_BG_CODE='" & Replace(ldpc.BloodGroup, "'", "''") & "', "

                ' Dates are handled as on insert: invariant dd/MM/yyyy with a matching TO_DATE
                ' mask, or an empty string when no date is given.
                If Not IsNothing(ldpc.DialLastVisitDate) Then sqlQuery = sqlQuery & "Dvd_Lddate = TO_DATE('" & ldpc.DialLastVisitDate.Value.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') " Else sqlQuery = sqlQuery & "Dvd_Lddate = '' "

                sqlQuery = sqlQuery & " WHERE DV_SLNO='" & Replace(_HDPlanDTO.DvSlno, "'", "''") & "'"
                _OleDbCommand.CommandText = sqlQuery
                rowsAffected = _OleDbCommand.ExecuteNonQuery

                ldpc = Nothing

                ''''Plan Patient entry is based on DvSlNo
                Dim pNo As Object
                Dim rowAff As Integer

                sqlQuery = ""
                ' DP_SLNO is looked up from the visit because the prescription is keyed by it, not
                ' by the visit number.
                sqlQuery = "SELECT DP_SLNO FROM DIALYSISVISIT WHERE  DV_SLNO = '" & Replace(_HDPlanDTO.DvSlno, "'", "''") & "'"
                _OleDbCommand.CommandText = sqlQuery
                pNo = _OleDbCommand.ExecuteScalar()

                Dim pats As Dialysis = _DialysisDTO
                sqlQuery = ""
                sqlQuery = "UPDATE DIALYSIS_PRESCRIPTION SET "

                ' The 12-hour format with the AM/PM marker must stay in step with the HH12 and AM
                ' mask, or TO_DATE rejects the text or reads the hour wrongly.
                If Not IsNothing(pats.HepBDate) Then sqlQuery = sqlQuery & " DPD_HBV_DATE = TO_DATE('" & pats.HepBDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')," Else sqlQuery = sqlQuery & " DPD_HBV_DATE = '',"

                If Not IsNothing(pats.HepCDate) Then sqlQuery = sqlQuery & " DPD_HCV_DATE = TO_DATE('" & pats.HepCDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), " Else sqlQuery = sqlQuery & " DPD_HCV_DATE = '',"

                If Not IsNothing(pats.HivDate) Then sqlQuery = sqlQuery & "DPD_HIV_DATE = TO_DATE('" & pats.HivDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM'), " Else sqlQuery = sqlQuery & " DPD_HIV_DATE = '',"

                If Not IsNothing(pats.HbsAbDate) Then sqlQuery = sqlQuery & " DPD_HBSAB_DATE= TO_DATE('" & pats.HbsAbDate.Value.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH12:MI:SS AM')," Else sqlQuery = sqlQuery & " DPD_HBSAB_DATE = '', "

                sqlQuery = sqlQuery & " DPC_HBV ='" & Replace(pats.HepatitisB, "'", "''") & "', DPC_HCV= '" & Replace(pats.HepatitisC, "'", "''") & "', DPC_HIV = '" & Replace(pats.HIV, "'", "''") & "',"
                sqlQuery = sqlQuery & " DPC_HBSAB ='" & Replace(pats.HBsAb, "'", "''") & "', DPC_ANTIHBSABRESULT =?   "
                sqlQuery = sqlQuery & "  WHERE DP_SLNO=" & pNo & ""
                ' Parameters from earlier statements are dropped so that the only ? binds the
                ' antibody result.
                _OleDbCommand.Parameters.Clear()
                _OleDbCommand.CommandText = sqlQuery

                _Params = New OleDbParameter("?", OleDbType.LongVarChar)
                _Params.Value = pats.ANTIHBSABRESULT
                _OleDbCommand.Parameters.Add(_Params)
                rowAff = _OleDbCommand.ExecuteNonQuery()
                pats = Nothing
            End If

            ' This is reached only when every statement has succeeded; the single commit is what
            ' makes the whole save all-or-nothing.
            _OleDbTransaction.Commit()
            _OleConn.Close()
            isSaved = True
        Catch ex As Exception
            ' Any failure undoes all writes of the call. When the exception came before
            ' BeginTransaction, the variable is still Nothing and only logging happens.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            ' The log entry names the declaring class, the method and the request's raw URL from
            ' HttpContext.Current, and passes the exception object along with the message.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers see only False, because the exception is not rethrown.
            isSaved = False
        Finally
            ' Disposal runs on both paths and also closes the connection when the Catch path
            ' skipped the explicit Close.
            _OleDbCommand.Dispose()
            _OleConn.Dispose()
        End Try
        ' This is True only when the commit above was reached.
        Return isSaved
    End Function
End Class
