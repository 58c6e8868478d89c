' Four save routines for dialysis data. Each one opens its own OleDb connection from the
' AppSettings connection string and begins a transaction. It then runs statements that take
' positional "?" parameters, commits and returns True. On any exception it rolls back, logs
' through SaveTextToFile with the request's raw URL and returns False. New rows take their key
' from a MAX+1 read on the same connection inside that transaction, and the key is written back
' onto the DTO so the caller can see it. SaveIndependentDialysisPresc hands off to
' SaveDialPrescriptions, and SaveDialSchedule uses a prescription's DP_SLNO and takes it off the
' pending list.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection

Partial Public Class DialysisDAL
    ''' <summary>
    ''' Saves a dialysis prescription in DIALYSIS_PRESCRIPTION (the row GetDialPrescriptions and
    ''' LoadDialysisRequestsByStatus read) and the patient's comorbidities (PATIENTCOMMORBIDITIES,
    ''' read by GetPatientCommorbidities), in one transaction. Without a serial (DialSlNo or
    ''' DPslno) a new pending request is added under the next DP_SLNO, set back on the DTO;
    ''' otherwise that prescription is rewritten. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveDialPrescriptions(ByVal OpconsultDTO As OpConsultDto, ByVal dialysisDTO As Dialysis, ByVal PageMode As String, Optional ByVal DialSlNo As String = "") As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As New OleDbConnection
        Dim adocmd As New OleDbCommand
        ' adotran starts as Nothing so the Catch can tell whether a transaction was ever begun; if
        ' Open or BeginTransaction throws, there is nothing to roll back.
        Dim adotran As OleDbTransaction = Nothing
        Dim Query As String = ""
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotran = adocn.BeginTransaction
            adocmd.Transaction = adotran
            With dialysisDTO
                ' Val turns an empty or non-numeric DialSlNo into 0, which keeps the DTO's own
                ' DPslno; "17" sets DPslno to 17 and makes this call an update of serial 17.
                If Val(DialSlNo) > 0 Then .DPslno = CInt(Val(DialSlNo))
                ' The new-or-existing choice is made after the override above, so any serial of
                ' zero or less leads to an insert.
                Dim isNew As Boolean = (.DPslno <= 0)
                If isNew Then
                    ' NVL makes an empty table yield 1; with a current maximum of 41 the new
                    ' prescription gets 42. The scalar result is converted on assignment to
                    ' DPslno, which is what the caller sees after a successful insert.
                    adocmd.CommandText = "SELECT NVL(MAX(DP_SLNO),0)+1 FROM DIALYSIS_PRESCRIPTION"
                    .DPslno = adocmd.ExecuteScalar()
                    ' In the insert, the request date and edit date come from the database clock
                    ' and DPC_PENDING is fixed at 'Y'. This puts the new row on the pending list
                    ' until SaveDialSchedule clears it.
                    Query = "INSERT INTO DIALYSIS_PRESCRIPTION (PT_NO, DO_CODE, DPD_STARTDATE, DPN_DRYWEIGHT, DF_CODE, DPN_DURATION, DPC_HEPARINMODEL, AC_CODE, AC_TYCODE, "
                    Query &= "DPC_DOSAGE, DPN_INFUSION, DPN_PUMPSPEED, DPN_DIALYSATEFLOW, DTY_CODE, DT_CODE, DB_CODE, DPC_REMARKS, DPC_STAFF, DVC_PATIENTSTATUS, DPC_CONTAGIOUS, "
                    Query &= "DPC_HBV, DPC_HCV, DPC_HIV, DPC_HBSAB, DPD_HBV_DATE, DPD_HCV_DATE, DPD_HIV_DATE, DPD_HBSAB_DATE, DPC_ANTIHBSABRESULT, US_CODE, DPD_EDDATE, "
                    Query &= "DP_SLNO, OPN_KEY, VSC_SLNO, DPD_REQDATE, DPC_PENDING) "
                    Query &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE, ?, ?, ?, SYSDATE, 'Y')"
                Else
                    ' The update rewrites only the clinical and user columns plus the edit date.
                    ' DP_SLNO, OPN_KEY, VSC_SLNO, the request date and DPC_PENDING are left as
                    ' they were, so editing an already scheduled prescription does not make it
                    ' pending again.
                    Query = "UPDATE DIALYSIS_PRESCRIPTION SET PT_NO = ?, DO_CODE = ?, DPD_STARTDATE = ?, DPN_DRYWEIGHT = ?, DF_CODE = ?, DPN_DURATION = ?, DPC_HEPARINMODEL = ?, "
                    Query &= "AC_CODE = ?, AC_TYCODE = ?, DPC_DOSAGE = ?, DPN_INFUSION = ?, DPN_PUMPSPEED = ?, DPN_DIALYSATEFLOW = ?, DTY_CODE = ?, DT_CODE = ?, DB_CODE = ?, "
                    Query &= "DPC_REMARKS = ?, DPC_STAFF = ?, DVC_PATIENTSTATUS = ?, DPC_CONTAGIOUS = ?, DPC_HBV = ?, DPC_HCV = ?, DPC_HIV = ?, DPC_HBSAB = ?, "
                    Query &= "DPD_HBV_DATE = ?, DPD_HCV_DATE = ?, DPD_HIV_DATE = ?, DPD_HBSAB_DATE = ?, DPC_ANTIHBSABRESULT = ?, US_CODE = ?, DPD_EDDATE = SYSDATE WHERE DP_SLNO = ?"
                End If
                ' OleDb binds "?" markers by position, so the order of the AddWithValue calls must
                ' match the column order. Parameters 1 to 30 serve both statements, and parameter
                ' 31 (DP_SLNO) is the WHERE key of the update and the 31st insert value.
                adocmd.Parameters.Clear()
                ' The patient comes from the DTO, then from the consultation if one was passed,
                ' and otherwise is an empty string.
                adocmd.Parameters.AddWithValue("?", If(.PatientNo, If(OpconsultDTO IsNot Nothing, OpconsultDTO.PatientNo, "")))
                adocmd.Parameters.AddWithValue("?", If(.DocCode, ""))
                ' Date.MinValue is treated as "no start date" and stored as NULL; CObj gives both
                ' branches of If the common type Object.
                adocmd.Parameters.AddWithValue("?", If(.StartDate = Date.MinValue, DBNull.Value, CObj(.StartDate)))
                adocmd.Parameters.AddWithValue("?", .DryWeight)
                adocmd.Parameters.AddWithValue("?", If(.DialFrequency, ""))
                adocmd.Parameters.AddWithValue("?", .DialDuration)
                adocmd.Parameters.AddWithValue("?", If(.HeparenModel, ""))
                adocmd.Parameters.AddWithValue("?", If(.AntiCoag, ""))
                adocmd.Parameters.AddWithValue("?", If(.AntiCoagType, ""))
                adocmd.Parameters.AddWithValue("?", If(.Dosage, ""))
                adocmd.Parameters.AddWithValue("?", .Infuicion)
                adocmd.Parameters.AddWithValue("?", .PumpSpeed)
                adocmd.Parameters.AddWithValue("?", .DialysateFlow)
                adocmd.Parameters.AddWithValue("?", If(.DialysisType, ""))
                adocmd.Parameters.AddWithValue("?", If(.DialysateType, ""))
                adocmd.Parameters.AddWithValue("?", If(.DialyzerBrand, ""))
                adocmd.Parameters.AddWithValue("?", If(.Remarks, ""))
                adocmd.Parameters.AddWithValue("?", If(.Staff, ""))
                adocmd.Parameters.AddWithValue("?", If(.PatientStatus, ""))
                ' With no contagious flag set, the row is stored as 'N'.
                adocmd.Parameters.AddWithValue("?", If(.IsContagious, "N"))
                adocmd.Parameters.AddWithValue("?", If(.HepatitisB, ""))
                adocmd.Parameters.AddWithValue("?", If(.HepatitisC, ""))
                adocmd.Parameters.AddWithValue("?", If(.HIV, ""))
                adocmd.Parameters.AddWithValue("?", If(.HBsAb, ""))
                ' Each screening date is stored as NULL when the nullable has no value, rather
                ' than as a default date.
                adocmd.Parameters.AddWithValue("?", If(.HepBDate.HasValue, CObj(.HepBDate.Value), DBNull.Value))
                adocmd.Parameters.AddWithValue("?", If(.HepCDate.HasValue, CObj(.HepCDate.Value), DBNull.Value))
                adocmd.Parameters.AddWithValue("?", If(.HivDate.HasValue, CObj(.HivDate.Value), DBNull.Value))
                adocmd.Parameters.AddWithValue("?", If(.HbsAbDate.HasValue, CObj(.HbsAbDate.Value), DBNull.Value))
                adocmd.Parameters.AddWithValue("?", If(.ANTIHBSABRESULT, ""))
                adocmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                ' The serial is bound for both paths: as the update's WHERE value, or as the
                ' insert's DP_SLNO column.
                adocmd.Parameters.AddWithValue("?", .DPslno)
                ' Only the insert has OPN_KEY and VSC_SLNO markers, so these two extra parameters
                ' are added for new rows alone.
                If isNew Then
                    ' The DTO's key wins when positive, otherwise the consultation's key is used,
                    ' otherwise 0; for example, OPNKey 0 with a consultation OpnKey of 512 stores
                    ' 512.
                    adocmd.Parameters.AddWithValue("?", If(.OPNKey > 0, .OPNKey, If(OpconsultDTO IsNot Nothing, OpconsultDTO.OpnKey, 0)))
                    adocmd.Parameters.AddWithValue("?", If(.VisitSlNo, If(OpconsultDTO IsNot Nothing, OpconsultDTO.VisitSlNo, "")))
                End If
                adocmd.CommandText = Query
                adocmd.ExecuteNonQuery()

                ' A Nothing list leaves the patient's comorbidities untouched. An empty list
                ' deletes them all and inserts none, so a supplied list always replaces the whole
                ' stored set.
                If .LstCommorbidities IsNot Nothing Then
                    adocmd.Parameters.Clear()
                    adocmd.CommandText = "DELETE FROM PATIENTCOMMORBIDITIES WHERE PT_NO = ?"
                    ' The delete matches on the DTO's own PatientNo alone, with no fallback to the
                    ' consultation's patient.
                    adocmd.Parameters.AddWithValue("?", If(.PatientNo, ""))
                    adocmd.ExecuteNonQuery()
                    ' Each entry becomes its own row stamped with SYSDATE, with status defaulting
                    ' to 'Y' and the patient defaulting to the prescription's. A code listed twice
                    ' is inserted twice.
                    For Each comm As PatientCommorbidities In .LstCommorbidities
                        adocmd.Parameters.Clear()
                        adocmd.CommandText = "INSERT INTO PATIENTCOMMORBIDITIES (CBC_CODE, PT_NO, PCD_EDDATE, PCC_STATUS) VALUES (?, ?, SYSDATE, ?)"
                        adocmd.Parameters.AddWithValue("?", If(comm.CommorbidityCode, ""))
                        adocmd.Parameters.AddWithValue("?", If(comm.PatientNo, If(.PatientNo, "")))
                        adocmd.Parameters.AddWithValue("?", If(comm.CommStat, "Y"))
                        adocmd.ExecuteNonQuery()
                    Next
                End If
            End With
            ' The commit comes only after the prescription and every comorbidity statement have
            ' succeeded, so a failure in any of them rolls back all of them.
            adotran.Commit()
            adocn.Close()
            Return True
        Catch ex As Exception
            ' Rollback runs only when a transaction was started; the serial written onto the DTO
            ' earlier is not reset.
            If adotran IsNot Nothing Then adotran.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' A prescription written outside a consultation: saved as SaveDialPrescriptions saves it,
    ''' under the DTO's own serial when it has one.
    ''' </summary>
    Public Function SaveIndependentDialysisPresc(ByVal OpconsultDTO As OpConsultDto, ByVal dialysisDTO As Dialysis, ByVal PageMode As String) As Boolean
        ' Passing DPslno as text leads to the same update-or-insert choice as an empty DialSlNo
        ' would, since SaveDialPrescriptions falls back to the DTO's serial; PageMode is passed
        ' through unchanged.
        Return SaveDialPrescriptions(OpconsultDTO, dialysisDTO, PageMode, If(dialysisDTO.DPslno > 0, dialysisDTO.DPslno.ToString(), ""))
    End Function

    ''' <summary>
    ''' Schedules the visits of one prescription: one DIALYSISVISIT row (status 'N', not confirmed)
    ''' per date in lstschDate under the next DV_SLNO, set back on each visit, and the prescription
    ''' leaves the pending list (DPC_PENDING 'N'). One transaction; False after rollback and
    ''' logging on failure.
    ''' </summary>
    Public Function SaveDialSchedule(ByVal DialVisitDTO As DialysisVisit, ByVal lstschDate As List(Of DialysisVisit), Optional ByVal sFrom As String = "") As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As New OleDbConnection
        Dim adocmd As New OleDbCommand
        Dim adotran As OleDbTransaction = Nothing
        Dim Query As String = ""
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotran = adocn.BeginTransaction
            adocmd.Transaction = adotran
            ' The insert text is built once and reused for each visit. DVC_STATUS and DVC_CONFIRM
            ' are fixed at 'N', and the edit date comes from SYSDATE.
            Query = "INSERT INTO DIALYSISVISIT (DV_SLNO, DV_NO, PT_NO, DP_SLNO, DS_CODE, DVD_DATE, DVC_STATUS, DVC_CONFIRM, DVC_FINYEAR, DVC_SCHREMARKS, US_CODE, DVD_EDDATE) "
            Query &= "VALUES (?, ?, ?, ?, ?, ?, 'N', 'N', ?, ?, ?, SYSDATE)"
            For Each visit As DialysisVisit In lstschDate
                ' Clearing at the top of each pass matters because the same command is reused. The
                ' MAX query must run without leftover parameters, and the nine parameters are
                ' added again for every visit.
                adocmd.Parameters.Clear()
                ' The maximum is read again for each visit inside the transaction, so each insert
                ' sees the ones before it: with a current maximum of 99, three dates get 100, 101
                ' and 102. TO_NUMBER makes "100" rank above "99", which a text comparison would
                ' not.
                adocmd.CommandText = "SELECT NVL(MAX(TO_NUMBER(DV_SLNO)),0)+1 FROM DIALYSISVISIT"
                visit.DvSlno = CStr(adocmd.ExecuteScalar())
                adocmd.CommandText = Query
                adocmd.Parameters.AddWithValue("?", visit.DvSlno)
                ' When a visit has no visit number, DV_NO repeats its serial.
                adocmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(visit.DialVisitNo), visit.DvSlno, visit.DialVisitNo))
                ' For patient, prescription, session code, financial year and remarks, the visit's
                ' own value wins and DialVisitDTO fills any gap. The user code is taken only from
                ' DialVisitDTO.
                adocmd.Parameters.AddWithValue("?", If(visit.PatientNo, If(DialVisitDTO.PatientNo, "")))
                adocmd.Parameters.AddWithValue("?", If(visit.DialPrescSLNO > 0, visit.DialPrescSLNO, DialVisitDTO.DialPrescSLNO))
                adocmd.Parameters.AddWithValue("?", If(visit.DSCode, If(DialVisitDTO.DSCode, "")))
                ' The visit date is bound as given, with no Date.MinValue check.
                adocmd.Parameters.AddWithValue("?", visit.DialVisitDate)
                adocmd.Parameters.AddWithValue("?", If(visit.FinYear, If(DialVisitDTO.FinYear, "")))
                adocmd.Parameters.AddWithValue("?", If(visit.ScheduleReamrks, If(DialVisitDTO.ScheduleReamrks, "")))
                adocmd.Parameters.AddWithValue("?", If(DialVisitDTO.UserCode, ""))
                adocmd.ExecuteNonQuery()
            Next
            ' This runs even when lstschDate is empty, so the prescription leaves the pending list
            ' with no visits added. It uses DialVisitDTO's serial, not the per-visit ones.
            adocmd.Parameters.Clear()
            adocmd.CommandText = "UPDATE DIALYSIS_PRESCRIPTION SET DPC_PENDING = 'N' WHERE DP_SLNO = ?"
            adocmd.Parameters.AddWithValue("?", DialVisitDTO.DialPrescSLNO)
            adocmd.ExecuteNonQuery()
            adotran.Commit()
            adocn.Close()
            Return True
        Catch ex As Exception
            If adotran IsNot Nothing Then adotran.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one HDFLOWSHEET reading of a dialysis visit (the rows GetHemoDialysisFlowSheet reads):
    ''' Mode "D" deletes FlowSlNo, a set FlowSlNo is updated, otherwise a new reading is added
    ''' under the next DS_NO, set back on the DTO. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveHemoDialysisFlowSheet(ByVal _HDFlowWShetDTO As HDFlowSheetDTO, Optional ByVal Mode As Char = Nothing) As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As New OleDbConnection
        Dim adocmd As New OleDbCommand
        Dim adotran As OleDbTransaction = Nothing
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotran = adocn.BeginTransaction
            adocmd.Transaction = adotran
            With _HDFlowWShetDTO
                ' Mode defaults to Nothing (Chr(0)), so every value other than "D" takes the save
                ' path.
                If Mode = "D"c Then
                    ' The delete binds only the serial; the rest of the DTO is ignored.
                    adocmd.CommandText = "DELETE FROM HDFLOWSHEET WHERE DS_NO = ?"
                    adocmd.Parameters.AddWithValue("?", .FlowSlNo)
                Else
                    If .FlowSlNo > 0 Then
                        adocmd.CommandText = "UPDATE HDFLOWSHEET SET DV_SLNO = ?, DSD_TAKETIME = ?, DSN_SBP = ?, DSN_DBP = ?, DSN_PULSE = ?, DSN_BLOODFLOW = ?, DSN_VP = ?, DSN_AP = ?, DSN_TMPDP = ?, " &
                                             "DSC_COMPLICATION = ?, DSC_MEDICATION = ?, DSC_ROUTE = ?, DSN_UFRATE = ?, DSC_REMARKS = ? WHERE DS_NO = ?"
                    Else
                        ' NVL gives 1 for an empty sheet. The new DS_NO is set on the DTO before
                        ' the insert, so it is bound as the last parameter below.
                        adocmd.CommandText = "SELECT NVL(MAX(DS_NO),0)+1 FROM HDFLOWSHEET"
                        .FlowSlNo = adocmd.ExecuteScalar()
                        adocmd.CommandText = "INSERT INTO HDFLOWSHEET (DV_SLNO, DSD_TAKETIME, DSN_SBP, DSN_DBP, DSN_PULSE, DSN_BLOODFLOW, DSN_VP, DSN_AP, DSN_TMPDP, " &
                                             "DSC_COMPLICATION, DSC_MEDICATION, DSC_ROUTE, DSN_UFRATE, DSC_REMARKS, DS_NO) VALUES (?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
                    End If
                    ' All 15 parameters are shared by update and insert in the same order, with
                    ' DS_NO last in both: as the WHERE value of the update and as the last column
                    ' of the insert.
                    adocmd.Parameters.AddWithValue("?", If(.DvSlno, ""))
                    ' An unset reading time is replaced with DateTime.Now, the application
                    ' server's clock, not the database's.
                    adocmd.Parameters.AddWithValue("?", If(.TakeTime = Date.MinValue, DateTime.Now, .TakeTime))
                    adocmd.Parameters.AddWithValue("?", .SBP)
                    adocmd.Parameters.AddWithValue("?", .DBP)
                    adocmd.Parameters.AddWithValue("?", .Pulse)
                    adocmd.Parameters.AddWithValue("?", .BlodFlow)
                    adocmd.Parameters.AddWithValue("?", .VP)
                    adocmd.Parameters.AddWithValue("?", .AP)
                    adocmd.Parameters.AddWithValue("?", .TmpDp)
                    adocmd.Parameters.AddWithValue("?", If(.Complication, ""))
                    adocmd.Parameters.AddWithValue("?", If(.Medication, ""))
                    adocmd.Parameters.AddWithValue("?", If(.MediRoute, ""))
                    adocmd.Parameters.AddWithValue("?", .UFRate)
                    adocmd.Parameters.AddWithValue("?", If(.Remarks, ""))
                    adocmd.Parameters.AddWithValue("?", .FlowSlNo)
                End If
                ' One ExecuteNonQuery runs whichever statement was chosen above: delete, update or
                ' insert.
                adocmd.ExecuteNonQuery()
            End With
            adotran.Commit()
            adocn.Close()
            Return True
        Catch ex As Exception
            If adotran IsNot Nothing Then adotran.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds one post-assessment medicine of a dialysis visit to dialysis_medication under the next
    ''' DMN_SLNO (set back on the DTO), the row getDialMedication reads and updateMedicineGiven and
    ''' DeleteMedicine work on. False after rollback and logging on failure.
    ''' </summary>
    Public Function SavePostAssessmentMedication(ByVal _DialMedDTO As DialysisMedication) As Boolean
        Dim appSettings As New AppSettings
        Dim adocn As New OleDbConnection
        Dim adocmd As New OleDbCommand
        Dim adotran As OleDbTransaction = Nothing
        Try
            adocn.ConnectionString = appSettings.GetConnectionString
            adocn.Open()
            adocmd.Connection = adocn
            adotran = adocn.BeginTransaction
            adocmd.Transaction = adotran
            With _DialMedDTO
                adocmd.CommandText = "SELECT NVL(MAX(DMN_SLNO),0)+1 FROM dialysis_medication"
                ' The new DMN_SLNO is read inside the transaction and stored on the DTO before
                ' being bound as the first insert value.
                .MediSlNo = adocmd.ExecuteScalar()
                adocmd.CommandText = "INSERT INTO dialysis_medication (DMN_SLNO, DV_SLNO, IT_CODE, DMC_REMARKS, DMC_MEDGIVEN, DMC_USERCODE, DMD_MEDGIVENTIME) VALUES (?, ?, ?, ?, ?, ?, ?)"
                adocmd.Parameters.AddWithValue("?", .MediSlNo)
                adocmd.Parameters.AddWithValue("?", If(.DialSLNo, ""))
                adocmd.Parameters.AddWithValue("?", If(.ItemCode, ""))
                adocmd.Parameters.AddWithValue("?", If(.MediRemarks, ""))
                ' Medgiven is compared as the Char 'Y'; any other value, unset included, is stored
                ' as 'N'.
                adocmd.Parameters.AddWithValue("?", If(.Medgiven = "Y"c, "Y", "N"))
                adocmd.Parameters.AddWithValue("?", If(.UserCode, ""))
                ' An unset given-time (Date.MinValue) is stored as NULL; CObj lets DBNull and the
                ' date share one If result type.
                adocmd.Parameters.AddWithValue("?", If(.MedGivenTime = Date.MinValue, DBNull.Value, CObj(.MedGivenTime)))
                adocmd.ExecuteNonQuery()
            End With
            adotran.Commit()
            adocn.Close()
            Return True
        Catch ex As Exception
            If adotran IsNot Nothing Then adotran.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            adocmd.Dispose()
            adocn.Dispose()
        End Try
    End Function
End Class
