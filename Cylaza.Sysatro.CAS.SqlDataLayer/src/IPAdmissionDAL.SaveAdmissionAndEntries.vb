' Writes inpatient records through OleDb in Oracle-style SQL: admissions with bed occupation and
' services, room bookings, re-admission requests, advances, discount vouchers, OP-to-IP transfers,
' and death and birth registrations. Each public method opens its own connection and sends every
' statement through OPBillDAL.OpBillSql, whose values follow the '?' markers in order. Multi-table
' saves share one transaction, committed at the end and rolled back on any exception. Every method
' logs an exception and returns a failure value rather than throwing. Numbers come from the DTO,
' from database functions or from MAX+1, and blank hospital or user codes fall back to session
' values.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class IPAdmissionDAL

#Region "Admission"

    ''' <summary>
    ''' Saves an admission in one transaction and returns its IP_NO ("" after a logged error).
    ''' A new one (mode other than "E") takes the DTO's ipNo or a number from gen_ipadmission_no,
    ''' and writes the IPADMISS row GetAdmittedPatientDetails reads, its open RMALL row (as
    ''' GetRmallDetails reads it), the bed as occupied ('O') and each admission service as a
    ''' PATSERVICE row marked 'From IP Admission' (as GetPatServiceDetails reads them). Mode "E"
    ''' rewrites the IPADMISS row only.
    ''' </summary>
    Public Function SaveAdmission(ByVal _ipAdmissionDTO As IpAdmissionDTO, ByVal _ListAdmission As List(Of IPAdmissionDetailsDTO), Optional ByVal _insuranceDto As InsuranceDto = Nothing, Optional ByVal mode As String = "", Optional ByVal page As String = "", Optional ByVal permntipnumber As String = "", Optional ByVal _patientDto As PatientDto = Nothing) As String
        ' AppSettings supplies the connection string, the client address and the log writer used
        ' below.
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTrans As OleDbTransaction = Nothing
        ' cols and vals grow in step through Put, so item n of vals always belongs to column n;
        ' both the INSERT and the UPDATE below are built from this pair.
        Dim cols As New List(Of String)
        Dim vals As New List(Of Object)
        Dim Put As Action(Of String, Object) = Sub(c As String, v As Object)
                                                   cols.Add(c)
                                                   vals.Add(v)
                                               End Sub
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            ' The IPADMISS, RMALL, BED and PATSERVICE writes share this transaction, so a failure
            ' in any of them leaves none of them behind.
            oTrans = oCn.BeginTransaction()
            cmd.Transaction = oTrans
            With _ipAdmissionDTO
                ' Only a new admission without a number gets one, from the current calendar year
                ' and the hospital code; an edit keeps the ipNo it was given, which must name the
                ' row to rewrite. The number is written back into the DTO, so it stays there even
                ' if a later step fails and the transaction rolls back.
                If mode <> "E" AndAlso (.ipNo & "") = "" Then
                    .ipNo = OPBillDAL.OpBillSql(cmd, "select gen_ipadmission_no(?,?) from dual", Date.Now.Year.ToString, .mhCode).ExecuteScalar() & ""
                End If
                ' Each Put pairs an IPADMISS column with a DTO field; a column added here goes
                ' into both the INSERT and the UPDATE with no other change.
                Put("IPD_DATE", .admissionDate) : Put("PT_NO", .PatientNo) : Put("SA_CODE", .sa_Code) : Put("PTC_PTNAME", .PatientName)
                Put("IPC_GUARDIAN", .guardianName) : Put("IPC_GUARD_RECODE", .guardReCode) : Put("IPC_MOTHERNAME", .motherName) : Put("IPC_FATHERNAME", .fatherName)
                Put("PTD_DOB", .DOB) : Put("PTN_YEARAGE", .Ptn_YearAge) : Put("PTN_MONTHAGE", .Ptn_MonthAge) : Put("PTN_DAYAGE", .Ptn_DayAge)
                Put("PTC_SEX", .Ptc_Sex) : Put("OC_CODE", .ocCode) : Put("IPN_MARRIAGEAGE", .marriage_age) : Put("MS_CODE", .msCode)
                Put("PTC_LOADD1", .address1) : Put("PTC_LOADD2", .address2) : Put("PTC_LOADD3", .address3) : Put("PTC_LOADD4", .address4)
                Put("IPC_PRADD1", .pcaddress1) : Put("IPC_PRADD2", .pcaddress2) : Put("IPC_PRADD3", .pcaddress3) : Put("IPC_PRADD4", .pcaddress4)
                Put("PTC_LOPIN", .pin) : Put("PTC_LOPHONE", .landphone) : Put("PTC_MOBILE", .mobile)
                Put("IPC_PTQUALIFICATION", .qualification) : Put("IPC_SPOUSEQUALIFIATION", .spQualification)
                Put("RE_CODE", .reCode) : Put("PTC_RELATION", .relation) : Put("ST_CODE", .stCode) : Put("RL_CODE", .rlCode) : Put("RG_CODE", .rgcode)
                Put("ID_CODE", .id_code) : Put("IPC_IDNUMBER", .id_number)
                Put("PT_CODE", .ptCode) : Put("CU_CODE", .cuCode) : Put("IP_CARDNO", .cardno) : Put("IP_CUREF", .curef) : Put("IP_REFDATE", .refdate)
                Put("PTC_TYPE", .paymentype) : Put("BD_CODE", .bdCode) : Put("RC_CODE", .rcCode) : Put("IPC_RTCODE", .rt_code)
                Put("DO_CODE", .doCode) : Put("IPC_ADMITDOCODE", .admit_docode) : Put("IPC_ASSGN_DOCODE", .assignedDoctor) : Put("PTC_REFDOCTOR", .refDoctor)
                Put("IPC_REFDOCODE", .RefDocode) : Put("IPC_REFHOCODE", .RefHospitalCode)
                Put("RS_CODE", .rsCode) : Put("IP_REMARKS", .remark) : Put("IPC_ADMITTYPCODE", .IdmitTypeCode) : Put("IPC_ADMPLAN", .admplan) : Put("IPC_DIAGNOSIS", .ipcdiagnosis)
                Put("IPC_ICDCODE", .icdCode) : Put("US_CODE", .usCode) : Put("IPC_STATUS", .ipc_status) : Put("IP_STAY", .ipstay)
                Put("INS_SLNO", .insuranceSlno) : Put("IPC_INSCLAIM", .insclaim) : Put("IPC_INSPPROVALCODE", .insApprovalCode) : Put("IPC_EMPCODE", .empCode)
                Put("IPC_RECAL", .iprecal) : Put("SC_CODE", .scCode) : Put("IPC_CUSTAPPROVALNO", .apprvlno) : Put("IPD_CUSTAPPROVALDT", .apprvldate)
                Put("PK_CODE", .pkCode) : Put("PK_ADDEDON", .pkAddedOn) : Put("PK_ADDEDBY", .pkAddedBy) : Put("PKC_STATUS", .PkcStatus)
                Put("IPC_COPAYDED_SPLIT", .capaydedsplit) : Put("IPC_MLC", .mlc) : Put("IPC_INHOUSE", .inhouse) : Put("IPC_EXTRARENT", .ipc_extrarent)
                Put("IPC_ECCODE", .ec_code_encounter) : Put("IPC_ECCODE_START", .ec_code_start) : Put("IPC_TAXREQ", .ipc_taxreq)
                Put("IPC_BYSTANDERNAME", .ipc_BystanderName) : Put("IPC_BYSTANDERPHONE", .Ipc_BystanderPhone) : Put("IPC_MHCODE", .mhCode)
                ' IP_NO must be the last Put: the UPDATE drops the last column from its SET list
                ' and uses the last value for its WHERE clause.
                Put("IP_NO", .ipNo)
                If mode = "E" Then
                    ' Example: with columns IPD_DATE, PT_NO, IP_NO this builds 'UPDATE IPADMISS
                    ' SET IPD_DATE=?, PT_NO=? WHERE IP_NO=?', and the three values bind in that
                    ' order. An edit touches no RMALL, BED or PATSERVICE row, and the service list
                    ' is ignored.
                    OPBillDAL.OpBillSql(cmd, "UPDATE IPADMISS SET " & String.Join("=?, ", cols.GetRange(0, cols.Count - 1).ToArray()) & "=? WHERE IP_NO=?", vals.ToArray()).ExecuteNonQuery()
                Else
                    ' One '?' per column, so three columns give 'VALUES (?,?,?)'.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO IPADMISS (" & String.Join(", ", cols.ToArray()) & ") VALUES (" & String.Join(",", Enumerable.Repeat("?", cols.Count).ToArray()) & ")", vals.ToArray()).ExecuteNonQuery()
                    ' Without a given serial, RMALL is numbered one past its highest numeric
                    ' RM_SLNO, e.g. 57 gives 58, and 1 on an empty table because NVL turns the
                    ' null MAX into 0.
                    If (.rmSlNo & "") = "" Then .rmSlNo = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(RM_SLNO)),0)+1 FROM RMALL").ExecuteScalar() & ""
                    ' The occupation starts on occupDate, or on the admission date when the DTO
                    ' leaves it at Date.MinValue; a null occupType or occupBy is stored as 'A' or
                    ' 'P', RMN_NO is always 1, and the client IP address and OS user name are
                    ' recorded on the row.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO RMALL (RM_SLNO, IP_NO, BD_CODE, RMD_OCCUPDATE, RMC_OCCUPTYPE, RMC_OCCUPBY, RMN_NO, US_CODE, RMC_MHCODE, RMC_RCCODE, RMC_RTCODE, " &
                           "BDC_HOUR, BDC_MINHOUR, BDC_TELEACTIVATED, PK_CODE, RMC_INSMODULE, RMC_MACHINE, RMC_OSUSER) VALUES (?,?,?,?,NVL(?,'A'),NVL(?,'P'),1,?,?,?,?,?,?,?,?,?,?,?)",
                           .rmSlNo, .ipNo, .bdCode, If(.occupDate = Date.MinValue, .admissionDate, .occupDate), .occupType, .occupBy, .usCode, .mhCode, .rcCode, .rt_code,
                           .bdcHour, .bdcminHour, .teleActivated, .pkCode, .RMC_INSMODULE, objSettings.GetClientIPAddress, Environment.UserName).ExecuteNonQuery()
                    ' Marks the admission bed occupied; it is the same bdCode just written into
                    ' IPADMISS and RMALL.
                    OPBillDAL.OpBillSql(cmd, "UPDATE BED SET BDC_OCCUP='O' WHERE BD_CODE=?", .bdCode).ExecuteNonQuery()
                    ' A null service list adds no PATSERVICE rows, the same as an empty one.
                    If _ListAdmission IsNot Nothing Then
                        For Each oSv As IPAdmissionDetailsDTO In _ListAdmission
                            ' Each service without a serial gets one from GEN_SERVICE_SLNO for the
                            ' current year and the admission's hospital, and the serial is kept on
                            ' the list item.
                            If (oSv.sv_slno & "") = "" Then oSv.sv_slno = OPBillDAL.OpBillSql(cmd, "select GEN_SERVICE_SLNO(to_char(sysdate, 'YYYY'),?) from dual", .mhCode).ExecuteScalar() & ""
                            ' Blank per-service fields fall back to the admission: the date to
                            ' admissionDate when left at Date.MinValue, and the doctor, bed, room
                            ' category and hospital code to the admission's doCode, bdCode, rcCode
                            ' and mhCode.
                            OPBillDAL.OpBillSql(cmd, "INSERT INTO PATSERVICE (SV_SLNO, IP_NO, SVD_DATE, PD_CODE, DO_CODE, BD_CODE, RC_CODE, OU_CODE, SVN_QTY, SVN_RATE, SVN_HOSPITALRATE, " &
                                   "SVC_CANCEL, SVC_FLAG, RPC_SCHEME, US_CODE, SVC_MHCODE, SVC_RECADDED) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'From IP Admission')",
                                   oSv.sv_slno, .ipNo, If(oSv.svd_date = Date.MinValue, .admissionDate, oSv.svd_date), oSv.pd_code, If(oSv.do_code & "" <> "", oSv.do_code, .doCode),
                                   If(oSv.bd_Code & "" <> "", oSv.bd_Code, .bdCode), If(oSv.rc_code & "" <> "", oSv.rc_code, .rcCode), oSv.ou_code, oSv.svn_qty, oSv.svn_rate,
                                   oSv.hospitalrate, oSv.svc_cancel, oSv.svc_flag, oSv.RPC_SCHEME, .usCode, If(oSv.mhcode & "" <> "", oSv.mhcode, .mhCode)).ExecuteNonQuery()
                        Next
                    End If
                End If
            End With
            ' Reached only when every statement succeeded; the returned ipNo is the given or the
            ' generated one.
            oTrans.Commit()
            oCn.Close()
            Return _ipAdmissionDTO.ipNo
        Catch ex As Exception
            ' oTrans is Nothing when the failure came before BeginTransaction, such as on opening
            ' the connection, and then there is nothing to roll back.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            ' The log entry includes the request URL, so this path reads HttpContext.Current and
            ' expects to run inside a web request; the same holds for every method here.
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            ' Runs on success and on failure, so the command and connection are released even
            ' after the early Return.
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Books a room (BEDBOOKING) as GetRoomBookingData and checkRoomBooking read it: RSdate is
    ''' the day booked for (BKD_BOOKING), bkDate the day of booking. Mode "E" changes booking
    ''' BkSlNo; any other mode adds one with the next BK_SLNO.
    ''' </summary>
    Public Function SaveRoomBooking(ByVal ptno As String, ByVal patName As String, ByVal roomType As String, ByVal docCode As String, ByVal reasonCode As String, ByVal RSdate As Date, ByVal mhCode As String, ByVal bkDate As Date, ByVal Mode As String, Optional ByVal BkSlNo As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        ' Runs without a transaction: the edit is a single UPDATE, and the add reads the next
        ' serial and then inserts on the same connection.
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            If Mode = "E" Then
                ' Neither branch executes its statement here; OpBillSql prepares cmd, and the
                ' ExecuteNonQuery after the If runs whichever statement was set up. RSdate is
                ' stored without its time part, bkDate as given.
                OPBillDAL.OpBillSql(cmd, "UPDATE BEDBOOKING SET PT_NO=?, PTC_PTNAME=?, RT_CODE=?, DO_CODE=?, RS_CODE=?, BKD_BOOKING=?, BKC_MHCODE=?, BKD_DATE=? WHERE BK_SLNO=?",
                       ptno, patName, roomType, docCode, reasonCode, RSdate.Date, mhCode, bkDate, BkSlNo)
            Else
                ' The next serial is one past the highest numeric BK_SLNO, e.g. 41 gives 42, or 1
                ' on an empty table.
                BkSlNo = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(BK_SLNO)),0)+1 FROM BEDBOOKING").ExecuteScalar() & ""
                ' The booking user comes from the UserCode session value; an edit leaves US_CODE
                ' as it was.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO BEDBOOKING (PT_NO, PTC_PTNAME, RT_CODE, DO_CODE, RS_CODE, BKD_BOOKING, BKC_MHCODE, BKD_DATE, BK_SLNO, US_CODE) VALUES (?,?,?,?,?,?,?,?,?,?)",
                       ptno, patName, roomType, docCode, reasonCode, RSdate.Date, mhCode, bkDate, BkSlNo, HttpContext.Current.Session("UserCode") & "")
            End If
            ' CBool of the affected row count: 0 gives False, so an edit of a BkSlNo that matches
            ' no row reports False without an exception, while 1 gives True.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Raises a re-admission approval request (REIPAPPROVAL, as GetReapprovalDetails reads it)
    ''' with the next RI_SLNO, requested now; a request without a status is pending ('P').
    ''' </summary>
    Public Function SaveReApprovalRequest(ByVal _ReIPApprovaldto As ReIPApprovalDTO) As Boolean
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            With _ReIPApprovaldto
                ' The serial is one past MAX(RI_SLNO), 1 on an empty table, and is written back
                ' into the DTO.
                .RI_SLNO = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(RI_SLNO),0)+1 FROM REIPAPPROVAL").ExecuteScalar() & ""
                ' RID_REQDATE takes the database clock rather than a DTO value, and a blank
                ' RIC_REQUSCODE is replaced by the session user.
                OPBillDAL.OpBillSql(cmd, "INSERT INTO REIPAPPROVAL (RI_SLNO, RIC_PTNO, RIC_PREIPNO, RID_PREADMNDATE, RID_PREDISDATE, RIC_PREDISDOCODE, RIC_PREDISFROM, RID_REQDATE, RIC_REQREASON, RIC_REQUSCODE, RIC_STATUS) " &
                       "VALUES (?,?,?,?,?,?,?,SYSDATE,?,?,NVL(?,'P'))",
                       .RI_SLNO, .RIC_PTNO, .RIC_PREIPNO, .RID_PREADMNDATE, .RID_PREDISDATE, .RIC_PREDISDOCODE, .RIC_PREDISFROM, .RIC_REQREASON,
                       If(.RIC_REQUSCODE <> "", .RIC_REQUSCODE, HttpContext.Current.Session("UserCode") & ""), .RIC_STATUS)
            End With
            ' True when the INSERT prepared above added its row.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

#End Region

#Region "Advance and discount"

    ''' <summary>
    ''' Saves an IP advance (IPADVANCE, as AdvanceDetails reads it) in one transaction and returns
    ''' "True" or "False". Mode "E" changes its description, reference and payment details and
    ''' "D" sets its cancel flag, each with the applog row; any other mode adds it, taking a
    ''' serial from GEN_ADV_SLNO and a number from GEN_ADVANCE_NO_JJ when the DTO has none.
    ''' </summary>
    Public Function SaveAdvanceEntry(ByVal _advacnedto As IPAdvanceDTO, ByVal _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As String
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTrans As OleDbTransaction = Nothing
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            ' The advance change and its APPLOG row commit or roll back together.
            oTrans = oCn.BeginTransaction()
            cmd.Transaction = oTrans
            With _advacnedto
                ' An edit changes only the description, reference and payment details, leaving
                ' amounts, dates and the admission as stored; any mode other than "E" and "D", the
                ' default "" included, adds a new advance.
                If mode = "E" Then
                    OPBillDAL.OpBillSql(cmd, "UPDATE IPADVANCE SET ARC_DESCRIPTION=?, ARC_REF=?, ARC_TYPE=?, ARC_CHEQUNO=?, ARC_BANK=?, ARC_CARDNO=?, ARC_CARDNAME=?, ARC_CARDAPPCODE=?, ARC_CCAUTHCODE=?, " &
                           "ARC_NEFTREFNO=?, ARC_NEFTBANK=?, ARC_PAN=? WHERE AR_SLNO=?",
                           .AdvDescription, .Chqref, .AdvType, .CheqNo, .Bank, .CardNo, .CardName, .ARC_CARDAPPCODE, .CCAuthCode, .ARC_NEFTREFNO, .ARC_NEFTBANK, .Arc_Pan, .SLNO).ExecuteNonQuery()
                ElseIf mode = "D" Then
                    ' The cancel value is .Cancel, or .ARC_CANCEL when .Cancel is blank; the row
                    ' itself is kept and only flagged.
                    OPBillDAL.OpBillSql(cmd, "UPDATE IPADVANCE SET ARC_CANCEL=? WHERE AR_SLNO=?", If(.Cancel <> "", .Cancel, .ARC_CANCEL), .SLNO).ExecuteNonQuery()
                Else
                    InsertIpAdvance(cmd, _advacnedto)
                End If
            End With
            ' The audit row is written only for edits and cancellations, and only when the caller
            ' passes one; a new advance gets none.
            If (mode = "E" Or mode = "D") AndAlso _ApplogDTO IsNot Nothing Then
                With _ApplogDTO
                    ' APD_DATE and APD_DOCDATE both take the database clock; the before and after
                    ' texts are stored as the caller built them.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE , APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , APC_REASON , CREATED_US_CODE , apc_mhcode ) " &
                           "VALUES ( ? , SYSDATE , ? , SYSDATE , ? , ? , ? , ? , ? , ? , ? , ? , ? )",
                           .APC_MODULE, .APC_DOCNO, .APC_TYPE, .APC_BEFORE, .APC_ACTION, .APC_AFTER, .PT_NO, .US_CODE, .APC_REASON, .CREATED_US_CODE, .apc_mhcode).ExecuteNonQuery()
                End With
            End If
            oTrans.Commit()
            oCn.Close()
            Return "True"
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "False"
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ' Adds one IPADVANCE row from the DTO on the command's transaction, numbering it first when
    ' the DTO carries no serial or advance number, and puts the numbers back in the DTO.
    Private Sub InsertIpAdvance(ByVal cmd As OleDbCommand, ByVal _adv As IPAdvanceDTO)
        With _adv
            ' A blank hospital code takes the HoCode session value before numbering, since
            ' GEN_ADV_SLNO and the IAC_MHCODE column both use it.
            If .MH_CODE = "" Then .MH_CODE = HttpContext.Current.Session("HoCode") & ""
            ' The serial is generated for the DTO's FinYear, or for the current calendar year when
            ' FinYear is blank.
            If .SLNO = "" Then .SLNO = OPBillDAL.OpBillSql(cmd, "select GEN_ADV_SLNO(?,?) from dual", If(.FinYear <> "", .FinYear, Date.Now.Year.ToString), .MH_CODE).ExecuteScalar() & ""
            ' The advance number is generated from CN_CODE alone.
            If .AdvNO = "" Then .AdvNO = OPBillDAL.OpBillSql(cmd, "select GEN_ADVANCE_NO_JJ(?) from dual", .CN_CODE).ExecuteScalar() & ""
            ' CheqDate, CardExpDate and ARD_NEFTDATE go in as text read by TO_DATE with
            ' 'dd/MM/yyyy', so they must be day/month/four-digit-year strings. Val turns
            ' ARN_EXRATE into a number, blank text giving 0 and '1.5x' giving 1.5. ARD_DATE is the
            ' database clock, and a blank US_CODE falls back to the session user.
            OPBillDAL.OpBillSql(cmd, "INSERT INTO IPADVANCE (AR_SLNO, AR_NO, ARD_DATE, IP_NO, ARN_AMOUNT, ARN_CASH, ARN_CHEQUE, ARN_CARD, ARN_NEFT, ARC_TYPE, ARC_CRCODE, ARC_DESCRIPTION, ARC_REF, " &
                   "ARC_CHEQUNO, ARC_CHEQDATE, ARC_BANK, ARC_CARDNO, ARC_CARDNAME, ARD_EXPDATE, ARC_CARDAPPCODE, ARC_CCAUTHCODE, ARC_NEFTREFNO, ARD_NEFTDATE, ARC_NEFTBANK, " &
                   "ARC_HOSBKCCODE, ARC_PAN, SW_CODE, BP_CODE, ARC_FINYEAR, ARC_ENT, ARC_DISBILLONLY, ARN_EXRATE, ARC_TRANSFER, CN_CODE, US_CODE, IAC_MHCODE) " &
                   "VALUES (?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,?,?,?,?,?,?,?,?,?,?)",
                   .SLNO, .AdvNO, .IPNO, .TotAdvAmount, .CashAmount, .CheqAmount, .CardAmount, .ARN_NEFT, .AdvType, .ARC_CRCODE, .AdvDescription, .Chqref,
                   .CheqNo, .CheqDate, .Bank, .CardNo, .CardName, .CardExpDate, .ARC_CARDAPPCODE, .CCAuthCode, .ARC_NEFTREFNO, .ARD_NEFTDATE, .ARC_NEFTBANK,
                   .ARC_HOSBKCCODE, .Arc_Pan, .sw_code, .bp_code, .FinYear, .ARC_ENT, .ARC_DISBILLONLY, Val(.ARN_EXRATE), .ARC_TRANSFER, .CN_CODE,
                   If(.US_CODE <> "", .US_CODE, HttpContext.Current.Session("UserCode") & ""), .MH_CODE).ExecuteNonQuery()
        End With
    End Sub

    ''' <summary>
    ''' Saves a discount voucher as an IPRECEIPT row of screen 'DISCOUNT' (as getirno and
    ''' getdiscount read it). sMode "E" changes voucher SerialNo; otherwise a voucher is added,
    ''' numbered by GEN_RECP_SLNO and GEN_RECEIPT_NO_JJ unless SerialNo and IrNumber are given,
    ''' and both numbers come back to the caller.
    ''' </summary>
    Public Function savediscount(ByVal discountdetail As DiscountVoucherDto, Optional ByRef SerialNo As String = "", Optional ByRef IrNumber As String = "", Optional ByVal sMode As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        ' Runs without a transaction; the number lookups and the write share one connection.
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            With discountdetail
                ' The hospital code used for numbering and stored in IPC_MHCODE is the DTO's, or
                ' else HoCode from the session.
                Dim sMhCode As String = If(.IPC_MHCODE <> "", .IPC_MHCODE, HttpContext.Current.Session("HoCode") & "")
                ' The edit is limited to rows of screen 'DISCOUNT', so a receipt of another screen
                ' with the same IRC_SLNO is left alone. The caller's SerialNo wins over the DTO's
                ' IRC_SLNO, and IrNumber is left unchanged.
                If sMode = "E" Then
                    OPBillDAL.OpBillSql(cmd, "UPDATE IPRECEIPT SET IRN_DISCOUNT=?, DA_CODE=?, DC_CODE=?, IRC_DESC=?, IRN_TOTAL=?, IRN_BALANCE=? WHERE IRC_SLNO=? AND IRC_SCREEN='DISCOUNT'",
                           Val(.IRN_DISCOUNT), .DA_CODE, .DC_CODE, .IRC_DESC, Val(.IRN_TOTAL), Val(.IRN_BALANCE), If(SerialNo <> "", SerialNo, .IRC_SLNO))
                Else
                    ' Order of precedence for the serial: the caller's SerialNo, then the DTO's
                    ' IRC_SLNO, then GEN_RECP_SLNO for the current year and hospital. Because
                    ' SerialNo is ByRef, the chosen value reaches the caller.
                    If SerialNo = "" Then SerialNo = If(.IRC_SLNO <> "", .IRC_SLNO, OPBillDAL.OpBillSql(cmd, "select GEN_RECP_SLNO(TO_CHAR(SYSDATE,'YYYY'),?) from dual", sMhCode).ExecuteScalar() & "")
                    ' The receipt number follows the same order and is generated from CN_CODE when
                    ' neither is given.
                    If IrNumber = "" Then IrNumber = If(.IR_NO <> "", .IR_NO, OPBillDAL.OpBillSql(cmd, "select GEN_RECEIPT_NO_JJ('',?) from dual", .CN_CODE).ExecuteScalar() & "")
                    ' Each Val turns an amount string into a number, blank giving 0; the two
                    ' cheque dates are 'dd/MM/yyyy' text for TO_DATE.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO IPRECEIPT (IRC_SLNO, IR_NO, IRD_DATE, DMC_SLNO, DMC_TYPE, PT_NO, IRN_DISCOUNT, DA_CODE, DC_CODE, IRC_DESC, IRN_AMOUNT, IRN_CHEQUE, IRC_CHQNO, IRD_CHQDATE, " &
                           "IRC_ACCNO, IRC_BANK, IRN_CARD, IRC_CARDNO, IRC_CARDNAME, IRN_NEFT, IRN_BALANCE, IRN_REFCHEQ, IRC_REFCHQNO, IRD_REFCHQDT, IRC_REFACCNO, IRC_REFBANK, IRN_COLLECTED, " &
                           "IRN_OUTSTAND, IRN_ADJPAID, IRN_ADJRECV, IRN_TOTAL, IRN_SALETAX, IRN_CESS, IRN_SALETAXCOLL, IRN_CESSCOLL, IRC_CLOSE, IRC_FINYEAR, IRC_PATIENT, IPC_ENT, CN_CODE, " &
                           "US_CODE, IPC_MHCODE, IRC_SCREEN) VALUES (?,?,SYSDATE,?,?,?,?,?,?,?,?,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,?,?,?,?,?,?,TO_DATE(?,'dd/MM/yyyy'),?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,'DISCOUNT')",
                           SerialNo, IrNumber, .DMC_SLNO, .DMC_TYPE, .PT_NO, Val(.IRN_DISCOUNT), .DA_CODE, .DC_CODE, .IRC_DESC, Val(.IRN_AMOUNT), Val(.IRN_CHEQUE), .IRC_CHQNO, .IRD_CHQDATE,
                           .IRC_ACCNO, .IRC_BANK, Val(.IRN_CARD), .IRC_CARDNO, .IRC_CARDNAME, Val(.IRN_NEFT), Val(.IRN_BALANCE), Val(.IRN_REFCHEQ), .IRC_REFCHQNO, .IRD_REFCHQDT, .IRC_REFACCNO,
                           .IRC_REFBANK, Val(.IRN_COLLECTED), Val(.IRN_OUTSTAND), Val(.IRN_ADJPAID), Val(.IRN_ADJRECV), Val(.IRN_TOTAL), Val(.IRN_SALETAX), Val(.IRN_CESS),
                           Val(.IRN_SALETAXCOLL), Val(.IRN_CESSCOLL), .IRC_CLOSE, .IRC_FINYEAR, .IRC_PATIENT, .IPC_ENT, .CN_CODE,
                           If(.US_CODE <> "", .US_CODE, HttpContext.Current.Session("UserCode") & ""), sMhCode)
                End If
            End With
            ' As in SaveRoomBooking, the statement the branch prepared runs here, and the affected
            ' row count becomes the result, False when an edit matches no discount row.
            Return CBool(cmd.ExecuteNonQuery())
        Catch ex As Exception
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Moves a patient's OP dues to admission ipNo in one transaction: the listed lab bills
    ''' (BILLMAST) and pharmacy bills (PBILLMAST) get the IP number and BMC_TRANSFER 'Y', the
    ''' listed consultation receipts (RECEIPTMAST) RPC_TRANSFER 'Y'; each listed advance balance
    ''' is added as an IP advance marked transferred and the patient's open OP advances are marked
    ''' transferred (ARC_TRANSFER 'Y'), so GetAdvanceDataOpTransfer no longer offers them. The
    ''' admission takes _TaxRqd as IPC_TAXREQ, and visitSlno, when given, is marked IP transferred.
    ''' </summary>
    Public Function SaveOpBillTransfer(ByVal billMastList As List(Of billMastDto), ByVal PhBillMastList As List(Of OPBillTransferDto), ByVal IpAdvanceList As List(Of IPAdvanceDTO), ByVal ReceiptmastDtoList As List(Of ReceiptDTO), ByVal ipNo As String, Optional ByVal _TaxRqd As String = "N", Optional ByVal visitSlno As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTrans As OleDbTransaction = Nothing
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            oTrans = oCn.BeginTransaction()
            ' All bill, receipt, advance, admission and visit updates commit together or not at
            ' all.
            cmd.Transaction = oTrans
            ' Each null list is skipped; each listed lab bill is moved onto ipNo and flagged as
            ' transferred.
            If billMastList IsNot Nothing Then
                For Each oBill As billMastDto In billMastList
                    OPBillDAL.OpBillSql(cmd, "UPDATE BILLMAST SET IP_NO=?, BMC_TRANSFER='Y' WHERE BMC_SLNO=?", ipNo, oBill.BMC_SLNO).ExecuteNonQuery()
                Next
            End If
            If PhBillMastList IsNot Nothing Then
                For Each oBill As OPBillTransferDto In PhBillMastList
                    OPBillDAL.OpBillSql(cmd, "UPDATE PBILLMAST SET IP_NO=?, BMC_TRANSFER='Y' WHERE BMC_SLNO=?", ipNo, oBill.BMC_SLNO).ExecuteNonQuery()
                Next
            End If
            If ReceiptmastDtoList IsNot Nothing Then
                For Each oRcp As ReceiptDTO In ReceiptmastDtoList
                    ' Consultation receipts are only flagged; no IP number is written to them.
                    OPBillDAL.OpBillSql(cmd, "UPDATE RECEIPTMAST SET RPC_TRANSFER='Y' WHERE RPC_SLNO=?", oRcp.Rpc_SlNo).ExecuteNonQuery()
                Next
            End If
            If IpAdvanceList IsNot Nothing Then
                For Each oAdv As IPAdvanceDTO In IpAdvanceList
                    If oAdv.MH_CODE = "" Then oAdv.MH_CODE = HttpContext.Current.Session("HoCode") & ""
                    ' Flags every open OP advance of the patient at that hospital, not just one
                    ' advance; rows that are cancelled or already transferred are left out. With
                    ' two listed advances for one patient, the first pass flags them all and the
                    ' second matches nothing.
                    OPBillDAL.OpBillSql(cmd, "UPDATE OPADVANCE SET ARC_TRANSFER='Y' WHERE PT_NO=? AND MH_CODE=? AND NVL(ARC_CANCEL,'N')='N' AND NVL(ARC_TRANSFER,'N')='N'", oAdv.PT_NO, oAdv.MH_CODE).ExecuteNonQuery()
                    ' The listed DTO is changed in place, so the caller's item afterwards carries
                    ' ipNo, ARC_TRANSFER 'Y', and the serial and number that InsertIpAdvance fills
                    ' in.
                    oAdv.IPNO = ipNo
                    oAdv.ARC_TRANSFER = "Y"
                    ' Runs on this method's command, so the new IP advance joins the transfer
                    ' transaction.
                    InsertIpAdvance(cmd, oAdv)
                Next
            End If
            ' Runs on every call, so an omitted _TaxRqd sets IPC_TAXREQ to 'N'.
            OPBillDAL.OpBillSql(cmd, "UPDATE IPADMISS SET IPC_TAXREQ=? WHERE IP_NO=?", _TaxRqd, ipNo).ExecuteNonQuery()
            If visitSlno <> "" Then
                ' 'I' marks the visit as moved to IP.
                OPBillDAL.OpBillSql(cmd, "UPDATE VISITDETL SET VSC_STATUS='I' WHERE VSC_SLNO=?", visitSlno).ExecuteNonQuery()
            End If
            oTrans.Commit()
            oCn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

#End Region

#Region "Birth and death"

    ''' <summary>
    ''' Saves a death registration (DEATHREGMAST, as GetDeathDetails reads it) with its ICD rows
    ''' (DEATHICDS) in one transaction and returns its DR_SLNO ("" after a logged error). SaveMode
    ''' "N" adds it with a serial from gen_dr_slno; any other mode rewrites registration DR_SLNO
    ''' and replaces its ICD rows.
    ''' </summary>
    Public Function SaveDeathEntry(ByVal _ListDeathICDDto As List(Of DeathIcdDto), ByVal ObjDeathEntryDto As DeathEntryDto, ByVal SaveMode As String) As String
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTrans As OleDbTransaction = Nothing
        ' DR_SLNO must stay last and vals must follow this order: the INSERT uses the whole list,
        ' while the UPDATE strips DR_SLNO and binds the last value to its WHERE clause.
        Dim cols As String = "DR_NO, DRD_DATE, PT_NO, SA_CODE, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_LOADD4, DRC_SEX, PTN_YEARAGE, PTN_MONTHAGE, PTN_DAYAGE, " &
                             "RE_CODE, DRC_RELATIVE, DRD_ADMN, DRD_DEATH, BD_CODE, DRC_ADDOCODE, DRC_DECDOCODE, DRC_TYPE, IPOP, US_CODE, DRC_MHCODE, DRC_REGNO, IP_NO, " &
                             "DRD_REPORTDT, DRC_BRAUGHTDEAD, DRC_MLC, VSC_SLNO, DR_SLNO"
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            oTrans = oCn.BeginTransaction()
            cmd.Transaction = oTrans
            With ObjDeathEntryDto
                ' A blank hospital code falls back to HoCode before gen_dr_slno runs; the ICD rows
                ' use the same code.
                If .DRC_MHCODE = "" Then .DRC_MHCODE = HttpContext.Current.Session("HoCode") & ""
                If SaveMode = "N" Then
                    ' Only mode "N" generates a serial, for the current calendar year and
                    ' hospital; any other mode relies on the DTO's DR_SLNO to find the row.
                    .DR_SLNO = OPBillDAL.OpBillSql(cmd, "select gen_dr_slno(?,?) from dual", Date.Today.Year.ToString, .DRC_MHCODE).ExecuteScalar() & ""
                End If
                ' Ages go through Val, so blank ages store 0, and a blank US_CODE takes the
                ' session user. The 31 values match the 31 columns above.
                Dim vals() As Object = {.DR_NO, .DRD_DATE, .PT_NO, .SA_CODE, .PTC_PTNAME, .PTC_LOADD1, .PTC_LOADD2, .PTC_LOADD3, .PTC_LOADD4, .DRC_SEX,
                                        Val(.PTN_YEARAGE), Val(.PTN_MONTHAGE), Val(.PTN_DAYAGE), .RE_CODE, .DRC_RELATIVE, .DRD_ADMN, .DRD_DEATH, .BD_CODE,
                                        .DRC_ADDOCODE, .DRC_DECDOCODE, .DRC_TYPE, .IPOP, If(.US_CODE <> "", .US_CODE, HttpContext.Current.Session("UserCode") & ""), .DRC_MHCODE,
                                        .DRC_REGNO, .IP_No, .DRD_REPORTDT, .DRC_BRAUGHTDEAD, .DRC_MLC, .vsc_slno, .DR_SLNO}
                If SaveMode = "N" Then
                    ' One '?' per value, 31 in all.
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO DEATHREGMAST (" & cols & ") VALUES (" & String.Join(",", Enumerable.Repeat("?", vals.Length).ToArray()) & ")", vals).ExecuteNonQuery()
                Else
                    ' Example: 'DR_NO, DRD_DATE, DR_SLNO' becomes 'DR_NO, DRD_DATE', then
                    ' 'DR_NO=?, DRD_DATE', and with the appended '=?' it gives 'DR_NO=?,
                    ' DRD_DATE=? WHERE DR_SLNO=?'. The removal matches only ', DR_SLNO', which no
                    ' other column contains.
                    OPBillDAL.OpBillSql(cmd, "UPDATE DEATHREGMAST SET " & cols.Replace(", DR_SLNO", "").Replace(", ", "=?, ") & "=? WHERE DR_SLNO=?", vals).ExecuteNonQuery()
                    ' An edit replaces all ICD rows; with a null ICD list the registration ends up
                    ' with none.
                    OPBillDAL.OpBillSql(cmd, "DELETE FROM DEATHICDS WHERE DR_SLNO=?", .DR_SLNO).ExecuteNonQuery()
                End If
                If _ListDeathICDDto IsNot Nothing Then
                    For Each oIcd As DeathIcdDto In _ListDeathICDDto
                        ' Every ICD row takes the registration's serial and hospital code rather
                        ' than values of its own.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO DEATHICDS (DR_SLNO, IC_CODE, DIC_MHCODE, ODN_REPORT, PRIMARY, ICC_VERSION) VALUES (?,?,?,?,?,?)",
                               .DR_SLNO, oIcd.IC_CODE, .DRC_MHCODE, oIcd.ODN_REPORT, oIcd.PRIMARY, oIcd.ICC_VERSION).ExecuteNonQuery()
                    Next
                End If
            End With
            oTrans.Commit()
            oCn.Close()
            Return ObjDeathEntryDto.DR_SLNO
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a birth registration in one transaction, in the tables loadBirthPatientOPDetails,
    ''' loadChildDetails, loadStillBirth and loadBirthDoctor read: the mother's BIRTHREGMAST row,
    ''' one BRITHREGDETL row per live birth, one STILLBRITHREGDETL row per still birth and one
    ''' BRITHREGDOC row per doctor. Mode "E" rewrites registration brSlno; any other mode adds one
    ''' with the next BR_SLNO, put back in brSlno. The babies are stored under the patient and
    ''' admission numbers given in the lists.
    ''' </summary>
    Public Function SaveBirthEntry(ByVal _birthregDto As BirthRegDto, ByVal _ListStillBirthRegDto As List(Of BirthRegDto), ByVal _ListLiveBirthRegDto As List(Of BirthRegDto), ByVal _ListDoctor As List(Of String), Optional ByVal mode As String = "") As Boolean
        Dim objSettings As New AppSettings
        Dim oCn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oTrans As OleDbTransaction = Nothing
        Try
            oCn.ConnectionString = objSettings.GetConnectionString
            oCn.Open()
            cmd.Connection = oCn
            oTrans = oCn.BeginTransaction()
            cmd.Transaction = oTrans
            With _birthregDto
                ' A blank MHCode falls back to HoCode; the master row and every detail row store
                ' this code.
                Dim sMhCode As String = If(.MHCode & "" <> "", .MHCode, HttpContext.Current.Session("HoCode") & "")
                If mode = "E" Then
                    ' An edit first clears the doctor, still-birth and live-birth rows of brSlno,
                    ' which are written again from the lists below; a null list leaves that kind
                    ' of row empty.
                    For Each sTable As String In New String() {"BRITHREGDOC", "STILLBRITHREGDETL", "BRITHREGDETL"}
                        OPBillDAL.OpBillSql(cmd, "DELETE FROM " & sTable & " WHERE BR_SLNO=?", .brSlno).ExecuteNonQuery()
                    Next
                Else
                    ' A new registration is numbered one past the highest numeric BR_SLNO, 1 on an
                    ' empty table, and the number is kept in the DTO for the detail rows.
                    .brSlno = OPBillDAL.OpBillSql(cmd, "SELECT NVL(MAX(TO_NUMBER(BR_SLNO)),0)+1 FROM BIRTHREGMAST").ExecuteScalar() & ""
                End If
                ' The order matches both the UPDATE SET list and the INSERT column list, with
                ' BR_SLNO last so that it binds to the UPDATE's WHERE clause. Age, total and live
                ' counts go through Val, blank giving 0.
                Dim vals() As Object = {.PtDate, .PtNo, .PatIpno, .PatName, .PtAddress1, .PtAddress2, .PtAddress3, .PtAddress4, Val(.BrnAge), .BdCode, .BrcHusband, Val(.BrnTotal),
                                        Val(.BrnLive), .BRD_REPORTDT, sMhCode, .brcRegNo, .brcInformedBy, .BRN_PREGDURATION, .UsCode, .brSlno}
                If mode = "E" Then
                    OPBillDAL.OpBillSql(cmd, "UPDATE BIRTHREGMAST SET BRD_DATE=?, PT_NO=?, IP_NO=?, PTC_PTNAME=?, PTC_LOADD1=?, PTC_LOADD2=?, PTC_LOADD3=?, PTC_LOADD4=?, BRN_AGE=?, BD_CODE=?, " &
                           "BRC_HUSBAND=?, BRN_TOTAL=?, BRN_LIVE=?, BRD_REPORTDT=?, BRC_MHCODE=?, BRC_REGNO=?, BRC_INFORMEDBY=?, BRN_PREGDURATION=?, US_CODE=? WHERE BR_SLNO=?", vals).ExecuteNonQuery()
                Else
                    OPBillDAL.OpBillSql(cmd, "INSERT INTO BIRTHREGMAST (BRD_DATE, PT_NO, IP_NO, PTC_PTNAME, PTC_LOADD1, PTC_LOADD2, PTC_LOADD3, PTC_LOADD4, BRN_AGE, BD_CODE, BRC_HUSBAND, BRN_TOTAL, " &
                           "BRN_LIVE, BRD_REPORTDT, BRC_MHCODE, BRC_REGNO, BRC_INFORMEDBY, BRN_PREGDURATION, US_CODE, BR_SLNO) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)", vals).ExecuteNonQuery()
                End If
                If _ListLiveBirthRegDto IsNot Nothing Then
                    For Each oChild As BirthRegDto In _ListLiveBirthRegDto
                        ' Each live birth uses its own childPtNo and childIpno, but its IP_NO is
                        ' the mother's PatIpno.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO BRITHREGDETL (BR_SLNO, PT_NO, BRC_SEX, BRD_DATE, RS_CODE, IP_NO, CHILD_IPNO, BDC_MHCODE, DL_CODE, DT_CODE, GV_CODE, PR_CODE, " &
                               "BRN_APGARSCORE, BRC_PRIMDELIVERY, BRN_WEIGHT) VALUES (?,?,?,?,?,?,?,?,?,?,?,?,?,?,?)",
                               .brSlno, oChild.childPtNo, oChild.brcSex, oChild.brdDate, oChild.rsCode, .PatIpno, oChild.childIpno, sMhCode, oChild.DL_CODE, oChild.DT_CODE,
                               oChild.GV_CODE, oChild.PR_CODE, oChild.BRN_APGARSCORE, oChild.brc_primdelivery, oChild.BRN_WEIGHT).ExecuteNonQuery()
                    Next
                End If
                If _ListStillBirthRegDto IsNot Nothing Then
                    For Each oStill As BirthRegDto In _ListStillBirthRegDto
                        ' Still births carry no patient or admission number, only date, sex,
                        ' cause, doctor and ICD code.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO STILLBRITHREGDETL (BR_SLNO, BRD_DATE, BRC_SEX, BR_CAUSE, DO_CODE, IC_CODE, STC_MHCODE) VALUES (?,?,?,?,?,?,?)",
                               .brSlno, oStill.brdDate, oStill.brcSex, oStill.brCause, oStill.DoCode, oStill.IcCode, sMhCode).ExecuteNonQuery()
                    Next
                End If
                If _ListDoctor IsNot Nothing Then
                    For Each sDoCode As String In _ListDoctor
                        ' One row per doctor code in the list; a repeated code gives a repeated
                        ' row.
                        OPBillDAL.OpBillSql(cmd, "INSERT INTO BRITHREGDOC (BR_SLNO, DO_CODE, BDC_MHCODE) VALUES (?,?,?)", .brSlno, sDoCode, sMhCode).ExecuteNonQuery()
                    Next
                End If
            End With
            ' True is returned only after the commit; any failure rolls back the master row and
            ' all detail rows.
            oTrans.Commit()
            oCn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            oCn.Dispose()
        End Try
    End Function

#End Region

End Class
