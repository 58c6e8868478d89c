' Records a care desk visit as one OleDb transaction. SaveVisit and SaveRevisit differ only in the
' flags they pass to SaveVisitEntry. SaveVisitEntry opens the connection, starts the transaction
' and passes the same command to SavePatient, SaveRevisitPatient and SaveVisitReceipt, so every
' patient, receipt and visit write commits or rolls back together. Serial numbers come from
' database functions selected from DUAL before the inserts that use them. The visit serial is
' fetched first because a new patient needs it, and the receipt is written before the visit rows
' because they carry its serial. The generated numbers are copied onto the visit DTO only after
' the commit succeeds.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web

Partial Public Class CANewRegistrationDAL
    ''' <summary>
    ''' Registers a visit at the care desk in one transaction: a new patient first when
    ''' NewRegistration (SavePatient), then the visit (VISITKEY, VISIT_DOCTORS, VISITMAST,
    ''' VISITDETL) and, when a receipt is given, its RECEIPTMAST row and one RECEIPTDETL row per
    ''' line of _ListBilling and _ListVisitBilling. False after rollback and logging on failure.
    ''' </summary>
    Public Function SaveVisit(ByVal _visitDto As CANewRegVisitDto, ByVal NewRegistration As Boolean, ByVal _patientDto As CANewRegPatientDto, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _receipt As CANewRegReceiptDto, ByVal _ListVisitBilling As List(Of CANewRegReceiptDto)) As Boolean
        ' Revisit is passed as False, so when NewRegistration is False the patient row is not
        ' written at all; only the visit's renewal status is checked.
        Return SaveVisitEntry(_visitDto, NewRegistration, False, _patientDto, _ListBilling, _receipt, _ListVisitBilling)
    End Function

    ''' <summary>
    ''' Registers a revisit of a known patient: the patient's age and type are brought up to date
    ''' (SaveRevisitPatient) and the visit and its receipt are written as SaveVisit writes them, in
    ''' one transaction. SaveStatus becomes "Y" once saved.
    ''' </summary>
    Public Function SaveRevisit(ByVal _visitDto As CANewRegVisitDto, ByVal _patientDto As CANewRegPatientDto, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _receipt As CANewRegReceiptDto, ByVal _ListVisitBilling As List(Of CANewRegReceiptDto), Optional ByRef SaveStatus As String = "N") As Boolean
        ' NewRegistration False with Revisit True selects the SaveRevisitPatient branch.
        ' SaveStatus is ByRef and is changed only on success, so after a failure it keeps whatever
        ' the caller passed ("N" when the argument is left out).
        If SaveVisitEntry(_visitDto, False, True, _patientDto, _ListBilling, _receipt, _ListVisitBilling) Then
            SaveStatus = "Y"
            Return True
        End If
        Return False
    End Function

    ''' <summary>
    ''' NewRegistration is tested first, so Revisit has no effect when NewRegistration is True.
    ''' Returns True only after the commit; any exception from the helpers or the SQL lands in the
    ''' single Catch.
    ''' </summary>
    Private Function SaveVisitEntry(ByVal _visitDto As CANewRegVisitDto, ByVal NewRegistration As Boolean, ByVal Revisit As Boolean, ByVal _patientDto As CANewRegPatientDto, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _receipt As CANewRegReceiptDto, ByVal _ListVisitBilling As List(Of CANewRegReceiptDto)) As Boolean
        Dim u As New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim trans As OleDbTransaction = Nothing
        Dim qry As String = ""
        ' The hospital code falls back to mh_Code, and the trailing & "" turns a Nothing value
        ' into "". Every function call and row below is keyed by this one value.
        Dim hoCode As String = If(String.IsNullOrEmpty(_visitDto.HospitalCode), _visitDto.mh_Code & "", _visitDto.HospitalCode)
        ' renewed keeps "F" for a new registration because only the existing-patient branch
        ' recomputes it. It ends up in VISITDETL.VSC_FIRST.
        Dim visitSlno As String = "", visitKey As String = "", visitNo As String = "", renewed As String = "F"
        Try
            cn.ConnectionString = u.GetConnectionString
            cn.Open()
            cmd.Connection = cn
            trans = cn.BeginTransaction
            ' Every later statement, including those run inside the helper methods, goes through
            ' this command, so it must stay bound to this transaction.
            cmd.Transaction = trans

            ' The settings are read before any patient write because SavePatient and
            ' SaveRevisitPatient both take them.
            Dim _hosSettDto As HospitalSettingsDto = New SettingsDAL().GetHospitalSettings(hoCode)
            ' The counter code comes from the DTO when given, else from the hospital's
            ' OpVisitCounter setting. It is written to both VISITMAST and VISITDETL.
            Dim cnCode As String = If(String.IsNullOrEmpty(_visitDto.cn_Code), _hosSettDto.OpVisitCounter, _visitDto.cn_Code)

            cmd.CommandText = "SELECT GEN_VSCSLNO(?,?) FROM DUAL"
            cmd.Parameters.AddWithValue("?", DateTime.Today.Year)
            cmd.Parameters.AddWithValue("?", hoCode)
            visitSlno = cmd.ExecuteScalar & ""
            ' If GEN_VSCSLNO returns nothing, the serial becomes the current year followed by
            ' "000001", which is ten characters for a four-digit year.
            If visitSlno = "" Then visitSlno = DateTime.Today.Year & "000001"

            If NewRegistration Then
                ' The new patient row is written with the visit serial it was registered under.
                ' The patient number returned by SavePatient becomes the visit's patient number.
                _patientDto.VisitSlno = visitSlno
                _patientDto = SavePatient(_patientDto, _hosSettDto, cmd)
                _visitDto.PatientNo = _patientDto.PtNo
            Else
                If Revisit Then _patientDto = SaveRevisitPatient(_patientDto, _hosSettDto, cmd)
                ' An explicit PatientNo on the visit DTO wins; the patient DTO is consulted only
                ' when the visit DTO's number is empty.
                If String.IsNullOrEmpty(_visitDto.PatientNo) Then _visitDto.PatientNo = _patientDto.PtNo
                cmd.Parameters.Clear()
                cmd.CommandText = "SELECT CHK_PATVISITSTATUS(?,?,'',1,?) FROM DUAL"
                cmd.Parameters.AddWithValue("?", If(_visitDto.DoctorCode, ""))
                cmd.Parameters.AddWithValue("?", If(_visitDto.PatientNo, ""))
                cmd.Parameters.AddWithValue("?", hoCode)
                ' CHK_PATVISITSTATUS is asked about this doctor, patient and hospital. A result of
                ' exactly "Y" marks the visit "R", and any other result, including empty, marks it
                ' "F".
                renewed = If(cmd.ExecuteScalar & "" = "Y", "R", "F")
            End If

            cmd.Parameters.Clear()
            ' The visit key is generated after the patient save. Like the serial, it is based on
            ' today's date rather than on visitDate.
            cmd.CommandText = "SELECT GEN_VISITKEY(?,?) FROM DUAL"
            cmd.Parameters.AddWithValue("?", DateTime.Today)
            cmd.Parameters.AddWithValue("?", hoCode)
            visitKey = cmd.ExecuteScalar & ""
            ' Falls back to the same year-plus-"000001" form as the visit serial.
            If visitKey = "" Then visitKey = DateTime.Today.Year & "000001"

            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT GEN_VSNO('N',?) FROM DUAL"
            cmd.Parameters.AddWithValue("?", hoCode)
            visitNo = cmd.ExecuteScalar & ""
            ' A missing visit number becomes "000001", with no year prefix.
            If visitNo = "" Then visitNo = "000001"

            ' An unset VisitDate (Date.MinValue) means now. VISITKEY and VISITMAST get the full
            ' timestamp, while VISITDETL gets only its date part.
            Dim visitDate As Date = If(_visitDto.VisitDate = Date.MinValue, DateTime.Now, _visitDto.VisitDate)
            Dim receiptSlno As String = ""
            ' With no receipt DTO, receiptSlno stays "", so VISITMAST gets an empty RPC_SLNO and
            ' VISITDETL marks fees as "N".
            If _receipt IsNot Nothing Then
                receiptSlno = SaveVisitReceipt(cmd, _receipt, hoCode, visitSlno, _visitDto.PatientNo, _ListBilling, _ListVisitBilling)
            End If

            cmd.Parameters.Clear()
            ' OleDb binds "?" parameters by position, not by name, so each AddWithValue below must
            ' follow the column order of the statement. The bill-generated flag 'N' and source 'E'
            ' are fixed values.
            cmd.CommandText = "INSERT INTO VISITKEY (VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED, INS_SLNO, SC_CODE, EMERGENCY_REG, VSC_FROM, VSC_MHCODE) VALUES (?, ?, ?, 'N', ?, ?, ?, 'E', ?)"
            cmd.Parameters.AddWithValue("?", visitKey)
            cmd.Parameters.AddWithValue("?", visitDate)
            cmd.Parameters.AddWithValue("?", If(_visitDto.PatientNo, ""))
            cmd.Parameters.AddWithValue("?", If(_visitDto.InsuranceNo, ""))
            cmd.Parameters.AddWithValue("?", If(_visitDto.SchemeCode, ""))
            cmd.Parameters.AddWithValue("?", If(_visitDto.EmergencyVisit, "Y", "N"))
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' Links the visit key to its doctor for the hospital.
            cmd.CommandText = "INSERT INTO VISIT_DOCTORS (VSC_SLNOUNIQ, DO_CODE, DOC_MHCODE) VALUES (?, ?, ?)"
            cmd.Parameters.AddWithValue("?", visitKey)
            cmd.Parameters.AddWithValue("?", If(_visitDto.DoctorCode, ""))
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' VSC_SLNO (the serial) and VSC_SLNOUNIQ (the key) tie this row to the VISITKEY row.
            ' The financial year is derived from visitDate, not from SYSDATE.
            qry = "INSERT INTO VISITMAST (PT_NO, VSC_TYPE, VS_NO, VSD_DATE, VSC_SLNO, VSC_ENT, US_CODE, VSC_PATIENT, CN_CODE, VSC_FINYEAR, INS_SLNO, SC_CODE, "
            qry &= "VSC_SLNOUNIQ, VSC_MLC, EMERGENCY_VISIT, RPC_SLNO, VSD_EDDATE, MH_CODE) VALUES (?, 'D', ?, ?, ?, 'V', ?, 'N', ?, FN_GETFINYEAR(?), ?, ?, ?, ?, ?, ?, SYSDATE, ?)"
            cmd.CommandText = qry
            cmd.Parameters.AddWithValue("?", If(_visitDto.PatientNo, ""))
            cmd.Parameters.AddWithValue("?", visitNo)
            cmd.Parameters.AddWithValue("?", visitDate)
            cmd.Parameters.AddWithValue("?", visitSlno)
            ' The user code comes from the visit DTO, else from the patient DTO. This expression
            ' is repeated for VISITDETL and must stay in step with it.
            cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(_visitDto.us_Code), _patientDto.UserCode & "", _visitDto.us_Code))
            cmd.Parameters.AddWithValue("?", If(cnCode, ""))
            cmd.Parameters.AddWithValue("?", visitDate)
            cmd.Parameters.AddWithValue("?", If(_visitDto.InsuranceNo, ""))
            cmd.Parameters.AddWithValue("?", If(_visitDto.SchemeCode, ""))
            cmd.Parameters.AddWithValue("?", visitKey)
            cmd.Parameters.AddWithValue("?", If(_visitDto.MLC, "Y", "N"))
            cmd.Parameters.AddWithValue("?", If(_visitDto.EmergencyVisit, "Y", "N"))
            cmd.Parameters.AddWithValue("?", receiptSlno)
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.ExecuteNonQuery()

            cmd.Parameters.Clear()
            ' Status 'P' written here is the pending state that SaveNurseAssessmentRow in
            ' CareDeskDAL later moves to 'B'.
            qry = "INSERT INTO VISITDETL (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, VS_NO, VSD_DATE, VSC_SLNO, PT_NO, VSC_MARK, VSC_FEES, VSC_ENT, VSC_PATIENT, "
            qry &= "CN_CODE, US_CODE, VSC_ENTRY, VSC_FIRST, RPC_CACR, VSD_APPTIME, VSD_TOAPPTIME, VSC_ROOMCODE, VSC_STATUS, VSD_EDDATE, BK_SLNO, VSN_SERIALNO) "
            qry &= "VALUES (?, ?, ?, ?, ?, ?, ?, ?, 'N', ?, 'V', 'N', ?, ?, 'V', ?, 'O', ?, ?, ?, 'P', SYSDATE, ?, ?)"
            cmd.CommandText = qry
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.Parameters.AddWithValue("?", If(_visitDto.DoctorCode, ""))
            cmd.Parameters.AddWithValue("?", If(_visitDto.cs_Code, ""))
            cmd.Parameters.AddWithValue("?", _visitDto.vsn_Token)
            cmd.Parameters.AddWithValue("?", visitNo)
            cmd.Parameters.AddWithValue("?", visitDate.Date)
            cmd.Parameters.AddWithValue("?", visitSlno)
            cmd.Parameters.AddWithValue("?", If(_visitDto.PatientNo, ""))
            ' Fees are marked "Y" only when a receipt serial came back. For example, a receipt
            ' whose billing lines are all removed yields "" and so "N".
            cmd.Parameters.AddWithValue("?", If(receiptSlno = "", "N", "Y"))
            cmd.Parameters.AddWithValue("?", If(cnCode, ""))
            cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(_visitDto.us_Code), _patientDto.UserCode & "", _visitDto.us_Code))
            ' VSC_FIRST takes the "R"/"F" renewal result computed earlier.
            cmd.Parameters.AddWithValue("?", renewed)
            ' Appointment times left at Date.MinValue are stored as NULL rather than as that date.
            cmd.Parameters.AddWithValue("?", If(_visitDto.vsd_AppTime = Date.MinValue, DBNull.Value, CObj(_visitDto.vsd_AppTime)))
            cmd.Parameters.AddWithValue("?", If(_visitDto.vsd_ToappTime = Date.MinValue, DBNull.Value, CObj(_visitDto.vsd_ToappTime)))
            cmd.Parameters.AddWithValue("?", If(_visitDto.vsc_RoomCode, ""))
            ' A booking number is stored only when positive; zero or negative becomes NULL.
            cmd.Parameters.AddWithValue("?", If(_visitDto.App_BkSlno > 0, CObj(_visitDto.App_BkSlno), DBNull.Value))
            cmd.Parameters.AddWithValue("?", _visitDto.vsn_SerialNo)
            cmd.ExecuteNonQuery()

            ' A visit made from an advance booking marks that slot as used (PTC_MARK 'Y') and
            ' records the visit serial against it, matched by doctor, booking number and hospital.
            If _visitDto.App_BkSlno > 0 Then
                cmd.Parameters.Clear()
                cmd.CommandText = "UPDATE ADVBOOKBLCK SET PTC_MARK = 'Y', VSC_SLNO = ? WHERE DO_CODE = ? AND BK_SLNO = ? AND LH_CODE = ?"
                cmd.Parameters.AddWithValue("?", visitSlno)
                cmd.Parameters.AddWithValue("?", If(_visitDto.DoctorCode, ""))
                cmd.Parameters.AddWithValue("?", _visitDto.App_BkSlno)
                cmd.Parameters.AddWithValue("?", hoCode)
                cmd.ExecuteNonQuery()
            End If

            trans.Commit()
            cn.Close()
            ' The DTO is updated only after the commit, so a failed save leaves these fields as
            ' they were. By that point, however, a new patient's VisitSlno and the receipt DTO's
            ' serials may already have been changed.
            _visitDto.VisitSlNo = visitSlno
            _visitDto.VisitSlNoUnique = visitKey
            _visitDto.VisitNo = visitNo
            _visitDto.rpc_sLno = receiptSlno
            Return True
        Catch ex As Exception
            ' trans is Nothing when the failure happens before BeginTransaction, for example while
            ' opening the connection.
            If trans IsNot Nothing Then trans.Rollback()
            ' Logs the class and method names, the exception message and the current request's raw
            ' URL; the caller sees only False.
            u.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            ' Runs on success and on failure, so the connection is released either way.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes the visit's receipt on the caller's transaction: RPC_SLNO from GEN_RPCSLNO, RP_NO from
    ''' GEN_RPNO, one RECEIPTDETL row per fee line. Returns the receipt serial ("" with no lines).
    ''' </summary>
    Private Function SaveVisitReceipt(ByVal cmd As OleDbCommand, ByVal _receipt As CANewRegReceiptDto, ByVal hoCode As String, ByVal visitSlno As String, ByVal ptNo As String, ByVal _ListBilling As List(Of CANewRegReceiptDto), ByVal _ListVisitBilling As List(Of CANewRegReceiptDto)) As String
        Dim lines As New List(Of CANewRegReceiptDto)
        ' Removed lines are dropped before counting. Billing lines come before visit billing
        ' lines, and this order fixes the fallback line numbers below.
        If _ListBilling IsNot Nothing Then lines.AddRange(_ListBilling.Where(Function(l) Not l.IsRemoved))
        If _ListVisitBilling IsNot Nothing Then lines.AddRange(_ListVisitBilling.Where(Function(l) Not l.IsRemoved))
        ' With no remaining lines, nothing is written and "" is returned, so no RECEIPTMAST row
        ' exists for the visit.
        If lines.Count = 0 Then Return ""
        Dim qry As String = ""
        With _receipt
            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT GEN_RPCSLNO(?,?) FROM DUAL"
            ' The year is passed as a string here, whereas GEN_VSCSLNO received it as a number.
            cmd.Parameters.AddWithValue("?", DateTime.Now.Year.ToString())
            cmd.Parameters.AddWithValue("?", hoCode)
            ' Unlike the visit numbers, these receipt numbers have no fallback value.
            .Rpc_SlNo = CStr(cmd.ExecuteScalar())
            cmd.Parameters.Clear()
            cmd.CommandText = "SELECT GEN_RPNO(?,?,?,?) FROM DUAL"
            ' The receipt number depends on the bill code, the cash/credit flag and the patient
            ' type as well as the hospital.
            cmd.Parameters.AddWithValue("?", If(.Bl_Code, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_Cacr, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_Patient, ""))
            cmd.Parameters.AddWithValue("?", hoCode)
            .rp_no = CStr(cmd.ExecuteScalar())
            ' Writing the serials onto the receipt DTO lets the caller read them back after
            ' SaveVisit returns.
            .Vsc_SlNo = visitSlno
            .Pt_No = ptNo

            cmd.Parameters.Clear()
            ' The receipt date, the collection date and the financial year all come from SYSDATE,
            ' not from the visit date.
            qry = "INSERT INTO RECEIPTMAST (RP_NO, BL_CODE, RPD_DATE, RPC_TYPE, RPC_SLNO, RPC_CACR, RPC_ENT, CN_CODE, SA_CODE, PT_NO, PTC_NAME, DO_CODE, "
            qry &= "RPN_GROAMT, RPN_DISAMT, RPN_NETAMT, RPN_CASH, RPN_CARD, RPN_CHEQUE, RPN_CREDIT, RPN_PTPAYABLE, RPN_COLLEDCASH, RPN_BALANCECASHRETURN, "
            qry &= "RPC_PATIENT, RPC_FINYEAR, US_CODE, MH_CODE, VSC_SLNO, INS_SLNO, SC_CODE, RPC_CARDNO, RPC_CARDNAME, BKC_CODE, RPC_COLLUSCODE, RPD_COLLDATE) "
            qry &= "VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, FN_GETFINYEAR(SYSDATE), ?, ?, ?, ?, ?, ?, ?, ?, ?, SYSDATE)"
            cmd.CommandText = qry
            cmd.Parameters.AddWithValue("?", .rp_no)
            cmd.Parameters.AddWithValue("?", If(.Bl_Code, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_Type, ""))
            cmd.Parameters.AddWithValue("?", .Rpc_SlNo)
            cmd.Parameters.AddWithValue("?", If(.Rpc_Cacr, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_Ent, ""))
            cmd.Parameters.AddWithValue("?", If(.Cn_Code, ""))
            cmd.Parameters.AddWithValue("?", If(.Sa_Code, ""))
            cmd.Parameters.AddWithValue("?", ptNo)
            cmd.Parameters.AddWithValue("?", If(.Ptc_Name, ""))
            cmd.Parameters.AddWithValue("?", If(.Do_Code, ""))
            cmd.Parameters.AddWithValue("?", .Rpn_GroAmt)
            cmd.Parameters.AddWithValue("?", .Rpn_DisAmt)
            cmd.Parameters.AddWithValue("?", .Rpn_NetAmt)
            cmd.Parameters.AddWithValue("?", .Rpn_Cash)
            cmd.Parameters.AddWithValue("?", .Rpn_Card)
            cmd.Parameters.AddWithValue("?", .Rpn_Cheque)
            cmd.Parameters.AddWithValue("?", .Rpn_Credit)
            cmd.Parameters.AddWithValue("?", .Rpn_PtPayable)
            cmd.Parameters.AddWithValue("?", .Rpn_CollectedCash)
            cmd.Parameters.AddWithValue("?", .Rpn_BalanceCashReturn)
            cmd.Parameters.AddWithValue("?", If(.Rpc_Patient, ""))
            cmd.Parameters.AddWithValue("?", If(.Us_Code, ""))
            cmd.Parameters.AddWithValue("?", hoCode)
            cmd.Parameters.AddWithValue("?", visitSlno)
            cmd.Parameters.AddWithValue("?", If(.Ins_SlNo, ""))
            cmd.Parameters.AddWithValue("?", If(.Sc_Code, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_CardNo, ""))
            cmd.Parameters.AddWithValue("?", If(.Rpc_CardName, ""))
            cmd.Parameters.AddWithValue("?", If(.Bkc_Code, ""))
            ' Us_Code is bound twice, once as the entering user and once as the collecting user
            ' (RPC_COLLUSCODE).
            cmd.Parameters.AddWithValue("?", If(.Us_Code, ""))
            cmd.ExecuteNonQuery()

            ' lineNo runs across both lists rather than restarting for the second one.
            Dim lineNo As Integer = 0
            qry = "INSERT INTO RECEIPTDETL (RP_NO, BL_CODE, RPD_DATE, PT_NO, RPC_SLNO, RPC_CNT, RPC_CACR, RPC_CODE, DO_CODE, PD_CODE, RPC_PATIENT, "
            qry &= "RPN_GROAMT, RPN_NETAMT, US_CODE, MH_CODE, RPN_DISPER, RPN_DISAMT, DC_CODE, DA_CODE) VALUES (?, ?, SYSDATE, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?, ?)"
            For Each line As CANewRegReceiptDto In lines
                lineNo += 1
                cmd.Parameters.Clear()
                cmd.CommandText = qry
                cmd.Parameters.AddWithValue("?", .rp_no)
                cmd.Parameters.AddWithValue("?", If(.Bl_Code, ""))
                cmd.Parameters.AddWithValue("?", ptNo)
                cmd.Parameters.AddWithValue("?", .Rpc_SlNo)
                ' A line without Rpc_Cnt uses its position. For example, two billing lines and one
                ' visit line, none with a count, get "1", "2" and "3".
                cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(line.Rpc_Cnt), lineNo.ToString(), line.Rpc_Cnt))
                ' The cash/credit flag and the doctor fall back to the receipt header when the
                ' line leaves them empty.
                cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(line.Rpc_Cacr), .Rpc_Cacr, line.Rpc_Cacr))
                cmd.Parameters.AddWithValue("?", If(line.Rpc_Code, ""))
                cmd.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(line.Do_Code), .Do_Code, line.Do_Code))
                cmd.Parameters.AddWithValue("?", If(line.Pd_Code, ""))
                cmd.Parameters.AddWithValue("?", If(.Rpc_Patient, ""))
                cmd.Parameters.AddWithValue("?", line.Rpn_GroAmt)
                cmd.Parameters.AddWithValue("?", line.Rpn_NetAmt)
                cmd.Parameters.AddWithValue("?", If(.Us_Code, ""))
                cmd.Parameters.AddWithValue("?", hoCode)
                cmd.Parameters.AddWithValue("?", line.Rpn_DisPerc)
                cmd.Parameters.AddWithValue("?", line.Rpn_DisAmt)
                cmd.Parameters.AddWithValue("?", If(line.Dc_Code, ""))
                cmd.Parameters.AddWithValue("?", If(line.Da_Code, ""))
                cmd.ExecuteNonQuery()
            Next
            ' This serial is stored as VISITMAST.RPC_SLNO and decides VISITDETL's fee flag.
            Return .Rpc_SlNo
        End With
    End Function
End Class
