' Writes one patient assessment and its child rows inside a single OLE DB transaction. Save opens
' its own connection and passes the same command and transaction to AdmisionRequest and
' SaveBedShiftReqAss. Commit happens only when the header, the three child tables and the bed
' shift update have all succeeded. AssessmentFlag converts the DTO's one-character flags into
' header column values.
Partial Public Class PAssessmentDAL

    ''' <summary>
    ''' Saves a patient assessment in one transaction: a new one (AssessmentCode 0) gets the next
    ''' PAN_CODE, an existing one is rewritten; its surgeries, investigations and rooms
    ''' (ASS_SURGERY, ASS_INVESTIGATIONS, ASS_ROOMS) are replaced, the rows GetPatientAssessment
    ''' reads back. With ADMN set the admission request is saved too (AdmisionRequest), and a bed
    ''' shift request waiting on this assessment is marked assessed. Returns the DTO with its code
    ''' and request serial, or Nothing after a logged failure.
    ''' </summary>
    Public Function Save(ByVal _AssessmentDto As Cylaza.Sysatro.CAS.Core.PAssessmentDto) As Cylaza.Sysatro.CAS.Core.PAssessmentDto
        Dim ObjAppsettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim _OleDbTransaction As OleDb.OleDbTransaction = Nothing
        Try
            _OleDbConnection.ConnectionString = ObjAppsettings.GetConnectionString()
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            _OleDbTransaction = _OleDbConnection.BeginTransaction
            _OleDbCommand.Transaction = _OleDbTransaction
            With _AssessmentDto
                ' Appending "" turns Nothing into an empty string, so a missing MH_CODE falls back
                ' to the session's HoCode. This needs a live HttpContext session.
                If .MH_CODE & "" = "" Then .MH_CODE = System.Web.HttpContext.Current.Session("HoCode") & ""
                ' This runs before a PAN_CODE is assigned, so for a new assessment AdmisionRequest
                ' still sees AssessmentCode 0. A False result throws, and the catch block rolls
                ' back.
                If .ADMN AndAlso Not AdmisionRequest(_AssessmentDto, _OleDbCommand) Then
                    Throw New Exception("Failed to save the admission request.")
                End If
                Dim bNew As Boolean = .AssessmentCode = 0
                If bNew Then
                    ' Clearing removes any parameters left on the shared command by
                    ' AdmisionRequest, so they are not sent with the lock or MAX statements.
                    _OleDbCommand.Parameters.Clear()
                    ' The exclusive lock lasts until commit or rollback, so two concurrent saves
                    ' cannot read the same MAX. With no rows NVL gives 0 + 1 = 1; with MAX 41 the
                    ' new code is 42.
                    _OleDbCommand.CommandText = "LOCK TABLE PATIENTASSESSMENT IN EXCLUSIVE MODE"
                    _OleDbCommand.ExecuteNonQuery()
                    _OleDbCommand.CommandText = "SELECT NVL(MAX(PAN_CODE),0) + 1 FROM PATIENTASSESSMENT"
                    .AssessmentCode = CLng(_OleDbCommand.ExecuteScalar())
                End If
                ' aCols and aVals are parallel arrays of 58 entries each. Index i of one pairs
                ' with index i of the other, so adding or moving a column means changing both
                ' arrays in step.
                Dim aCols() As String = {"PT_NO", "IP_NO", "PAC_DOCODE", "PAC_ASSREASONCODE", "PAD_EXADMDATE", "PAC_ADMREASONCODE", "PAC_SPECIALIMPLANTS", "PAN_ESTIMPLANTSCOST", "PAC_SPECIALDISPOSABLES",
                    "PAN_ESTDISPOSABLESCOST", "PAC_VENTILATOR", "PAC_SPECIALINVESTIGATION", "PAN_BLOODTRANSUNITS", "PAN_PNROOMDAYS", "PAN_ICUROOMDAYS", "PAC_MEDICASHLESS", "PAC_TPAINSCODE", "PAC_INSTYPE",
                    "PAC_DOCTORREMARKS", "PAC_ASSESSMENTPENDING", "PAD_ASMTDATE", "PAC_PATIENTTYPE", "PAC_RINAME", "PAC_RELATION", "PAC_PROCCUPATIONCODE", "PAC_PRORGANISATIONCODE", "PAC_PAYCORPCR",
                    "PAC_PAYCOMPANY", "PAC_PAYINSURANCE", "PAC_ASSTPAINSCODE", "PAC_ASSINSTYPE", "PAC_PAYCASH", "PAC_ROOMCATCODE", "PAN_IMPLANT", "PAN_SPECIALDISPOSABLES", "PAN_SURGERY",
                    "PAN_SPECIALINVESTIGATION", "PAN_ROOM", "PAN_TOTAL", "PAN_ESTAMOUNT", "PAN_TOBEADVCOLLECTED", "PAN_PREVESTAMOUNT", "PAN_PREVADVCOLLECTED", "PAC_REMARKS", "PAC_VRQ_SLNO", "MH_CODE",
                    "SC_CODE", "INS_SLNO", "PAC_FINALASSESSMENT", "PAN_APPROVALDAY", "PAN_APPROVALAMT", "PAC_DECLARATION", "PAC_LETTERNO", "PAN_INVESTIGATIONCOST", "PAN_MEDIANDOTHERCOST",
                    "PAC_ORGNISATION", "PAC_ASSMENTNO", "US_CODE"}
                ' An empty FINAL_ASSESSMENT is stored as "N", and a Nothing Declaration is stored
                ' as "".
                Dim aVals() As Object = {.Pt_No, .Ip_No, .DOCODE, .ASSREASONCODE, .EXADMDATE, .ADMREASONCODE, .SPECIALIMPLANTS, .ESTIMPLANTSCOST, .SPECIALDISPOSABLES,
                    .ESTDISPOSABLESCOST, AssessmentFlag(.VENTILATOR), AssessmentFlag(.SPECIALINVESTIGATION), .BLOODTRANSUNITS, .PNROOMDAYS, .ICUROOMDAYS, AssessmentFlag(.MEDICASHLESS), .TPAINSCODE, AssessmentFlag(.INSTYPE),
                    .DOCTORREMARKS, AssessmentFlag(.ASSESSMENTPENDING), .ASMTDATE, .PATIENTTYPE, .RINAME, .RELATION, .PROCCUPATIONCODE, .PRORGANISATIONCODE, AssessmentFlag(.PAYCORPCR),
                    .PAYCOMPANY, AssessmentFlag(.PAYINSURANCE), .ASSTPAINSCODE, AssessmentFlag(.ASSINSTYPE), AssessmentFlag(.PAYCASH), .ROOMCATCODE, .IMPLANT_AMT, .SPECIALDISPOSABLES_AMT, .SURGERY_AMT,
                    .SPECIALINVESTIGATION_AMT, .ROOM_AMT, .TOTAL_AMT, .ESTAMOUNT, .TOBEADVCOLLECTED, .PREVESTAMOUNT, .PREVADVCOLLECTED, .REMARKS, .ADMNSLNO, .MH_CODE,
                    .SC_CODE, .INS_SLNO, IIf(.FINAL_ASSESSMENT & "" = "", "N", .FINAL_ASSESSMENT), .APPR_DAY, .APPR_AMT, CStr(.Declaration & ""), .LetterNo, .InvestigationCost, .MedicationAndOtherCharges,
                    .Organisation, .AssessmentNo, .UserCode}
                If bNew Then
                    ' PAN_CODE is prepended to both the column list and the values, giving 59
                    ' placeholders for 59 values. PAD_ADDDATE is set only here, so the update path
                    ' keeps the original add date.
                    OPBillDAL.OpBillSql(_OleDbCommand, "INSERT INTO PATIENTASSESSMENT (PAN_CODE, " & String.Join(", ", aCols) & ", PAD_ADDDATE) VALUES (?, " & String.Join(", ", Enumerable.Repeat("?", aCols.Length)) & ", SYSDATE)",
                                  New Object() {.AssessmentCode}.Concat(aVals).ToArray()).ExecuteNonQuery()
                Else
                    ' The join yields "PT_NO = ?, IP_NO = ?, ... US_CODE = ?". The code is
                    ' appended last to fill the WHERE placeholder. If no row has that code,
                    ' nothing changes and no error is raised.
                    OPBillDAL.OpBillSql(_OleDbCommand, "UPDATE PATIENTASSESSMENT SET " & String.Join(" = ?, ", aCols) & " = ? WHERE PAN_CODE = ?", aVals.Concat(New Object() {.AssessmentCode}).ToArray()).ExecuteNonQuery()
                End If
                ' Deleting before inserting means the DTO's lists fully replace the previous child
                ' rows. An empty or Nothing list leaves that table with no rows for the
                ' assessment.
                For Each sTable As String In New String() {"ASS_SURGERY", "ASS_INVESTIGATIONS", "ASS_ROOMS"}
                    OPBillDAL.OpBillSql(_OleDbCommand, "DELETE FROM " & sTable & " WHERE PAN_CODE = ?", .AssessmentCode).ExecuteNonQuery()
                Next
                ' Serial numbers restart at 1 for each child table. For example, three surgeries
                ' get AS_SLNO 1, 2 and 3.
                Dim nSlno As Long = 0
                ' A Nothing list is replaced by an empty one, so the loop simply does not run.
                For Each oSurgery As Cylaza.Sysatro.CAS.Core.AssessmentSurgeryDto In If(.AssSurgeryDtoList, New List(Of Cylaza.Sysatro.CAS.Core.AssessmentSurgeryDto))
                    nSlno += 1
                    OPBillDAL.OpBillSql(_OleDbCommand, "INSERT INTO ASS_SURGERY (AS_SLNO, PAN_CODE, AS_EXPTDATE, SR_CODE, ANATHESIATYPE, TOTALAMT, RC_CODE, DO_CODE) VALUES (?, ?, ?, ?, ?, ?, ?, ?)",
                                  nSlno, .AssessmentCode, oSurgery.AssSurgeryExptDate, oSurgery.SurgeryCode, oSurgery.AnathesiaCode, oSurgery.TotalAmount, oSurgery.RoomCatCode, oSurgery.SurgenCode).ExecuteNonQuery()
                Next
                nSlno = 0
                For Each oInvestigation As Cylaza.Sysatro.CAS.Core.AssessmentInvestigationDto In If(.AssInvestDtoList, New List(Of Cylaza.Sysatro.CAS.Core.AssessmentInvestigationDto))
                    nSlno += 1
                    OPBillDAL.OpBillSql(_OleDbCommand, "INSERT INTO ASS_INVESTIGATIONS (AI_SLNO, PAN_CODE, TOTALAMT, PD_CODE) VALUES (?, ?, ?, ?)",
                                  nSlno, .AssessmentCode, oInvestigation.TotalAmount, oInvestigation.InvestigationCode).ExecuteNonQuery()
                Next
                nSlno = 0
                For Each oRoom As Cylaza.Sysatro.CAS.Core.AssessmentRoomsDto In If(.AssRoomDtoList, New List(Of Cylaza.Sysatro.CAS.Core.AssessmentRoomsDto))
                    nSlno += 1
                    OPBillDAL.OpBillSql(_OleDbCommand, "INSERT INTO ASS_ROOMS (AR_SLNO, PAN_CODE, ARN_ROOMDAYS, ARN_ROOMRATE, TOTALAMT, RT_CODE) VALUES (?, ?, ?, ?, ?, ?)",
                                  nSlno, .AssessmentCode, oRoom.AssessmentRoomDays, oRoom.AssessmentRoomRate, oRoom.TotalAmount, oRoom.AssessmentRoomCode).ExecuteNonQuery()
                Next
                ' This is the last step inside the transaction. A False result throws, which also
                ' undoes the admission request and the child rows.
                If Not SaveBedShiftReqAss(_AssessmentDto, _OleDbCommand) Then
                    Throw New Exception("Failed to update the bed shift request.")
                End If
            End With
            ' The commit also releases the table lock taken for new codes.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return _AssessmentDto
        Catch ex As Exception
            ' The transaction is still Nothing if Open or BeginTransaction failed, so in that case
            ' there is nothing to roll back.
            If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            ' Building the log message reads HttpContext.Current.Request, so this path also
            ' expects to run inside an ASP.NET request.
            ObjAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' These run on both the success and failure paths. Disposing the connection closes it
            ' when Close was skipped.
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' An unset flag is stored as NULL, a set one as its letter.
    ''' </summary>
    Private Shared Function AssessmentFlag(ByVal cFlag As Char) As Object
        ' A Char's Nothing is the zero character, so an unset flag compares equal here. A set flag
        ' such as "Y"c becomes the one-letter string "Y".
        Return IIf(cFlag = Nothing, DBNull.Value, CStr(cFlag))
    End Function

End Class
