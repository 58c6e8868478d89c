' Saves a batch of outpatient visits, one transaction per VisitDto in the list. For each item it
' writes, in order: an optional VISITKEY row, a VISIT_DOCTORS row, VISITMAST, VISITDETL, the
' receipt link, an APPLOG row and the booking mark. On the first attempt the visit numbers come
' from database functions. If an insert fails on one of four named constraints, the item is rolled
' back and run again from the label at the top of the loop body, with only the clashing number or
' token raised by one. The numbers and retry flags are locals declared outside the loop, so they
' survive that jump, and each commit clears the flags.
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration.ConfigurationManager
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns True only after every item in the list has been committed, so an empty list gives
    ''' True and writes nothing. The first item that fails in a way that is not retried makes the
    ''' method return False. Items committed before it stay in the database, because each item has
    ''' its own transaction and there is no outer one.
    ''' </summary>
    Public Function SaveRevisitList(ByVal _visiMastertDto As VisitDto, ByVal _ListVisitBilling As List(Of VisitDto)) As Boolean

        ' One transaction variable is reused across items and retries. A new transaction is begun
        ' each time the loop body starts, and it ends in a commit or a rollback before the next
        ' one begins.
        Dim oTransaction As OleDb.OleDbTransaction
        Dim oAppSettings As New AppSettings
        Dim objdboperation As New ClassDbFunctions
        Dim objSettingDAL As New SettingsDAL
        Dim oAppointmentdto As New AppointmentDto
        Dim patientNo As String
        ' InsuranceNo is set only when an item carries a non-empty value, so an item with an empty
        ' InsuranceNo is saved with the last non-empty value seen earlier in the same batch.
        Dim InsuranceNo As String
        Dim IsTransactionSuccess As Boolean
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim visitKeySQL As String = ""
        Dim receiptCacr As String
        ' VisitSlNo, visitNo, VisitVSC_SLNOUNIQ, token and advSessionCode keep their values
        ' between attempts. A retry depends on them still holding the numbers of the failed
        ' attempt, which it then raises by one.
        Dim VisitSlNo As String = ""
        Dim visitNo As String = ""
        Dim VisitVSC_SLNOUNIQ As String = ""
        Dim VisitStatus As String = ""
        Dim VisitVSC_ERD As String = ""
        Dim sex As String
        Dim sOldPtNo As String
        Dim token As Integer = 0
        Dim advSessionCode As String = ""
        Dim hosSettings As New HospitalSettingsDto
        Dim slotintervel As Integer
        Dim slotstarttime As String
        Dim slotnextstart As String
        Dim oAdvanceDAL As New OPAdvanceDAL
        Dim oAdvancedto As New OPAdvanceDto
        Dim AdvLog As Boolean = False
        ' IsError and ErrorTyperr carry the outcome of a failed attempt into the retried run of
        ' the same item. They are set in the inner Catch and reset only after a commit.
        Dim IsError As Boolean = False
        Dim strSql As String = ""
        Dim ErrorTyperr As String = ""
        Dim dtToken As New DataTable

        Try
            cn.ConnectionString = oAppSettings.GetConnectionString()
            cn.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()

            cmd.Connection = cn
            hosSettings = objSettingDAL.GetHospitalSettings("")
            ' Each item is committed on its own before the next one starts, so a later failure
            ' never undoes an earlier item.
            For Each visitdto As VisitDto In _ListVisitBilling
1:
                Try
                    ' The transaction is begun again on every attempt, including retries after a
                    ' rollback. The command must carry it, or OLE DB refuses to run it on a
                    ' connection that has an open transaction.
                    oTransaction = cn.BeginTransaction
                    cmd.Transaction = oTransaction
                    If visitdto.InsuranceNo <> "" Then
                        InsuranceNo = visitdto.InsuranceNo
                    End If

                    ' On a retry, the numbers are not fetched again. The one named by ErrorTyperr
                    ' is raised by one, and the others are reused from the failed attempt as they
                    ' stand.
                    If IsError Then
                        If ErrorTyperr = "PR_VSNO" Then 'voucher no
                            ' The first four characters are dropped, the rest is raised by one and
                            ' padded to ten digits, its first four digits are dropped, and then
                            ' the current two-digit year and the hospital code are put in front.
                            ' For example, a remainder of 12000123 becomes 12000124, then
                            ' 0012000124, then 000124, and then the year and hospital code are
                            ' added.
                            VisitSlNo = VisitSlNo.Remove(0, 4)
                            Dim nextNo As Integer = Convert.ToInt32(VisitSlNo) + 1
                            VisitSlNo = nextNo.ToString().PadLeft(10, "0"c)
                            VisitSlNo = VisitSlNo.Remove(0, 4).Insert(0, Date.Now.ToString("yy"))
                            VisitSlNo = VisitSlNo.Insert(0, visitdto.HospitalCode)
                        End If
                        If ErrorTyperr = "VISITKEY_PK" Then 'visitkey
                            ' The visit key is rebuilt in the same way as VisitSlNo above. Only
                            ' the six trailing digits of the incremented value are kept, under the
                            ' current two-digit year.
                            VisitVSC_SLNOUNIQ = VisitVSC_SLNOUNIQ.Remove(0, 4)
                            Dim nextNo As Integer = Convert.ToInt32(VisitVSC_SLNOUNIQ) + 1
                            VisitVSC_SLNOUNIQ = nextNo.ToString().PadLeft(10, "0"c)
                            VisitVSC_SLNOUNIQ = VisitVSC_SLNOUNIQ.Remove(0, 4).Insert(0, Date.Now.ToString("yy"))
                            VisitVSC_SLNOUNIQ = VisitVSC_SLNOUNIQ.Insert(0, visitdto.HospitalCode)
                        End If
                        If ErrorTyperr = "CON_VSUNIQUE" Then
                            ' visitNo is raised by one and padded to six digits, so "000041"
                            ' becomes "000042".
                            Dim nextNo As Integer = Convert.ToInt32(visitNo) + 1
                            visitNo = nextNo.ToString().PadLeft(6, "0"c)
                        End If
                    Else

                        ' The year is written into the SQL text as a literal, and only the
                        ' hospital code is bound. Concatenating with "" turns a null result into
                        ' "" before it is used.
                        visitKeySQL = " Select  GEN_VSCSLNO(" & Date.Today.Year & ",?) from dual "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                        cmd.CommandText = visitKeySQL
                        Dim vNo As String = cmd.ExecuteScalar & ""


                        ' The first two characters of the generated number are replaced by the
                        ' item's hospital code.
                        VisitSlNo = (visitdto.HospitalCode & vNo.Substring(2))
                        If VisitSlNo = "" Then
                            VisitSlNo = Date.Today.Year & "000001"
                        End If
                        ' The visit key is generated for today's date, formatted as text, and gets
                        ' the same hospital-code prefix as VisitSlNo.
                        visitKeySQL = " Select  gen_visitkey(to_date('" & objdboperation.GetDateString(Date.Today, "dd/MM/yyyy") & "','dd/MM/yyyy'),?) from dual "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                        cmd.CommandText = visitKeySQL
                        VisitVSC_SLNOUNIQ = cmd.ExecuteScalar & ""
                        VisitVSC_SLNOUNIQ = (visitdto.HospitalCode & VisitVSC_SLNOUNIQ.Substring(2))
                        If VisitVSC_SLNOUNIQ = "" Then
                            VisitVSC_SLNOUNIQ = Date.Today.Year.ToString.Substring(2) & "000001"
                        End If

                        ' GEN_VSNO supplies the visit number, and an empty result falls back to
                        ' "000001".
                        visitKeySQL = " Select  GEN_VSNO('N',?) from dual "
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                        cmd.CommandText = visitKeySQL
                        visitNo = cmd.ExecuteScalar

                        If visitNo = "" Then
                            visitNo = "000001"
                        End If
                        ' A unique key supplied on the item overrides the generated one. The
                        ' VISITKEY insert, VISIT_DOCTORS, VISITMAST and the receipt link then all
                        ' use it.
                        If visitdto.VisitSlNoUnique <> "" Then
                            VisitVSC_SLNOUNIQ = visitdto.VisitSlNoUnique
                        End If
                        AdvLog = True
                    End If
                    ' When the receipt lookup returns rows, the RPC_CACR of the first row replaces
                    ' the item's own value, which VISITDETL later writes.
                    Dim dtReceipt As DataTable = OPReceiptDetail(visitdto.rpc_sLno, "", "")

                    If Not dtReceipt Is Nothing AndAlso dtReceipt.Rows.Count > 0 Then
                        visitdto.rpc_Cacr = dtReceipt.Rows(0)("RPC_CACR")
                    End If

                    ' The check takes the doctor, the patient, the new VisitSlNo, a fixed 0 and
                    ' the hospital code. A result of "Y" sets VSC_FIRST to 'F'; any other result
                    ' sets it to 'R'.
                    visitKeySQL = " select chk_patvisitstatus(?,?,?,0,?) VisitStatus from dual "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                    cmd.Parameters.AddWithValue("?", "" & visitdto.PatientNo)
                    cmd.Parameters.AddWithValue("?", "" & VisitSlNo)
                    cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                    cmd.CommandText = visitKeySQL
                    VisitStatus = cmd.ExecuteScalar
                    If VisitStatus <> "Y" Then
                        VisitVSC_ERD = "R"
                    Else
                        VisitVSC_ERD = "F"
                    End If

                    ' The old and current MRD serial numbers are made equal, so VISITMAST gets the
                    ' same value in PTC_MRDSERNO and PTC_OLDMRDSERNO.
                    visitdto.PTC_OLDMRDSERNO = visitdto.PTC_MRDSERNO
                    If visitdto.VisitKeyGeneration = "Y" Then
9:
                        ' A VISITKEY row is added only when the item asks for key generation. It
                        ' is keyed by VisitVSC_SLNOUNIQ and has fixed values: not billed ('N'),
                        ' from 'V', and no package code.
                        cmd.Parameters.Clear()
                        visitKeySQL = " INSERT INTO VISITKEY ( VSC_SLNO, VSD_DATE, PT_NO, VSD_BILLGENERATED,VSC_FROM,VSC_MHCODE,VSC_PKCODE,VSC_TAXREQ)  "
                        visitKeySQL += " VALUES ( ?,"
                        cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                        visitKeySQL += " to_date(?,'dd/MM/yyyy hh:mi:ss AM'), "
                        ' InvariantCulture yields "AM" or "PM" to match the Oracle AM mask. For
                        ' example, 14:05:09 is sent as 02:05:09 PM.
                        cmd.Parameters.AddWithValue("?", visitdto.VisitDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                        visitKeySQL += " ?, 'N', "
                        cmd.Parameters.AddWithValue("?", "" & visitdto.pt_No)

                        visitKeySQL += " 'V' "
                        visitKeySQL += ",?,NULL,?) "
                        cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                        cmd.Parameters.AddWithValue("?", "" & visitdto.VSC_TAXREQ)
                        cmd.CommandText = visitKeySQL
                        cmd.ExecuteNonQuery()
                    End If

                    Dim ConvertToOpExist As String = ""
                    Dim ConvertToOpVisitDoc As Integer = 0
                    ' If the visit key already has a VISIT_DOCTORS row for the old doctor, that
                    ' row is moved to the new doctor further down. Otherwise a row is inserted for
                    ' the new doctor, but only when none exists yet and the item's isseparatebill
                    ' is not "0".
                    cmd.CommandText = "Select Count(Do_Code) From Visit_Doctors Where Vsc_Slnouniq =? And Do_Code = ?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                    cmd.Parameters.AddWithValue("?", "" & visitdto.Old_Docode)
                    ConvertToOpVisitDoc = cmd.ExecuteScalar

                    If IsDBNull(ConvertToOpVisitDoc) Or ConvertToOpVisitDoc = 0 Then
                        cmd.CommandText = "Select Count(Do_Code) From Visit_Doctors Where Vsc_Slnouniq =? And Do_Code = ?"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                        cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                        ConvertToOpVisitDoc = cmd.ExecuteScalar

                        If IsDBNull(ConvertToOpVisitDoc) Or ConvertToOpVisitDoc = 0 Then
10:
                            ' The new VISIT_DOCTORS row starts with bill status 'N' and null
                            ' closing, cash and credit fields. It is tied to the item's hospital.
                            If visitdto.isseparatebill <> "0" Then
                                With visitdto
                                    cmd.Parameters.Clear()
                                    visitKeySQL = "INSERT INTO VISIT_DOCTORS( "
                                    visitKeySQL += " VSC_SLNOUNIQ, DO_CODE, VSC_BILLSTATUS, OPC_SLNOCASH, OPC_SLNOCEDIT, CLOSED_US_CODE,"
                                    visitKeySQL += " CLOSED_DATE, VSC_INSPENDAPPROVAL, VSC_REOPENED, DOC_MHCODE) "
                                    visitKeySQL += "VALUES (  "
                                    visitKeySQL += "?,  "
                                    cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                                    visitKeySQL += "?,  "
                                    cmd.Parameters.AddWithValue("?", "" & .DoctorCode)
                                    visitKeySQL += " 'N',  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += " NULL,  "
                                    visitKeySQL += "? ) "
                                    cmd.Parameters.AddWithValue("?", "" & .HospitalCode)
                                    cmd.CommandText = visitKeySQL
                                    cmd.ExecuteNonQuery()
                                End With
                            End If
                        End If
                    Else
                        ' When the visit key already has a row for the old doctor, the doctor is
                        ' changed in place, and no second row is added.
                        cmd.CommandText = "Update Visit_Doctors Set Do_Code = ? Where  Vsc_Slnouniq =? And Do_Code = ?"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                        cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                        cmd.Parameters.AddWithValue("?", "" & visitdto.Old_Docode)
                        cmd.ExecuteNonQuery()
                    End If

                    Dim visitDocExist As Integer = 0
                    visitKeySQL = " select count(VSC_SLNOUNIQ)counts from VISIT_DOCTORS where do_code =? and VSC_SLNOUNIQ =? "
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                    cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                    cmd.CommandText = visitKeySQL
                    visitDocExist = cmd.ExecuteScalar
                    Dim CACRcount As String = ""
                    ' The receipt count is the highest RPC_CNT for the receipt plus one, or 1 when
                    ' the receipt has no detail rows, padded to three digits. For example, a
                    ' maximum of 4 gives "005".
                    visitKeySQL = "SELECT NVL(MAX(RPC_CNT),0)+1   FROM RECEIPTDETL WHERE RPC_SLNO=?"
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", "" & visitdto.rpc_sLno)
                    cmd.CommandText = visitKeySQL
                    CACRcount = CStr(cmd.ExecuteScalar)
                    visitdto.Rpc_Cnt = CACRcount.PadLeft(3, "0"c)
                    ' The generated numbers are copied onto the item because VISITDETL reads them
                    ' from the item, whereas VISITMAST uses the locals. Both hold the same values.
                    visitdto.VisitNo = visitNo
                    visitdto.VisitSlNo = VisitSlNo
                    With visitdto
11:
                        cmd.Parameters.Clear()
                        ' The 29 columns and 29 values line up in order. VSC_ENT 'V', VSC_PATIENT
                        ' 'N', VSC_OLDPT NULL, the MLC and emergency flags, 'WO', SYSDATE and
                        ' module 'OP' are written into the text, so they take no "?" slot.
                        visitKeySQL = " INSERT INTO VISITMAST ( PT_NO, VSC_TYPE, VS_NO, VSD_DATE, VSC_SLNO, "
                        visitKeySQL += " VSC_CANCEL, VSC_ENT, US_CODE, "
                        visitKeySQL += " VSC_PATIENT, CN_CODE, VSC_FINYEAR, VSC_OLDPT, INS_SLNO, SC_CODE, VSC_SLNOUNIQ, VSC_MLC,"
                        visitKeySQL += " EMERGENCY_VISIT,VISIT_FROM_CLINICAL,VSD_EDDATE,MH_CODE,RPC_SLNO,VSC_MODULE,VSC_MACHINE,"
                        visitKeySQL += "VSC_OSUSER,VSC_INHOUSE,PTC_MRDSERNO,PTC_OLDMRDSERNO,VSC_MLCODE,VSC_USERREMARKS ) "
                        visitKeySQL += "  VALUES ( "
                        visitKeySQL += "        ?,  "
                        cmd.Parameters.AddWithValue("?", "" & .PatientNo)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .vsc_Type)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & visitNo)
                        visitKeySQL += "       to_date(?,'dd/MM/yyyy hh:mi:ss AM'), "
                        cmd.Parameters.AddWithValue("?", .VisitDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & VisitSlNo)
                        visitKeySQL += "       ?, "
                        cmd.Parameters.AddWithValue("?", "" & .vsc_Cancel)
                        visitKeySQL += "        'V',  "
                        visitKeySQL += "        ? ,"
                        cmd.Parameters.AddWithValue("?", "" & .UserCode)
                        visitKeySQL += "        'N' , "
                        visitKeySQL += "        ?,  "
                        cmd.Parameters.AddWithValue("?", "" & .cn_Code)
                        visitKeySQL += "        ?,  "
                        ' The financial year is worked out from the visit date, not from today's
                        ' date.
                        cmd.Parameters.AddWithValue("?", "" & objSettingDAL.GetFinancialYear(.VisitDate))
                        visitKeySQL += "        NULL,  "
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & InsuranceNo)
                        visitKeySQL += "        ?,  "
                        cmd.Parameters.AddWithValue("?", "" & .SchemeCode)
                        visitKeySQL += "        ?,  "
                        cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                        ' The two Boolean flags become 'Y' or 'N' literals in the SQL text. Adding
                        ' a "?" here would shift every later binding by one.
                        visitKeySQL += "        '" & IIf(.MLC, "Y", "N") & "',  "
                        visitKeySQL += "        '" & IIf(.EmergencyVisit, "Y", "N") & "',  "
                        visitKeySQL += "        'WO',  "
                        visitKeySQL += "        sysdate,  "
                        visitKeySQL += "        ?,  "
                        cmd.Parameters.AddWithValue("?", "" & .HospitalCode)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .rpc_sLno)
                        visitKeySQL += "        'OP',  "
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .vsc_Machine)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .vsc_OsUser)
                        visitKeySQL += "        ? ,"
                        cmd.Parameters.AddWithValue("?", "" & .vsc_InHouse)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .PTC_MRDSERNO)
                        visitKeySQL += "        ?, "
                        cmd.Parameters.AddWithValue("?", "" & .PTC_OLDMRDSERNO)
                        visitKeySQL += "        ?,? "
                        cmd.Parameters.AddWithValue("?", "" & .Vsc_Mlcode)
                        cmd.Parameters.AddWithValue("?", "" & .userRemarks)
                        visitKeySQL += "    ) "

                        cmd.CommandText = visitKeySQL
                        cmd.ExecuteNonQuery()
                    End With
                    Dim visitdtlSql As String = ""
                    Dim qDate As DateTime
                    Dim qName As String
                    Dim intRoominTime As String
                    Dim qFollowUp As String
                    Dim dt As New DataTable
                    Dim receipt As New ReceiptDTO
12:
                    ' On a first attempt, the token and session come from the linked appointment
                    ' when App_BkSlno is above 0. Otherwise they stay at 0 and "".
                    If Not IsError Then
                        token = 0
                        advSessionCode = ""
                        If visitdto.App_BkSlno > 0 Then
                            Dim csCriteria As New Criteria
                            Dim objAppoDAL As New AppointmentDAL
                            csCriteria.Add("ApBk_SLNO", "=", visitdto.App_BkSlno, "")
                            ' Only the first appointment returned is used. If none matches,
                            ' indexing it throws, the item is rolled back and the method returns
                            ' False.
                            oAppointmentdto = objAppoDAL.GetAppointment(csCriteria, "")(0)
                            token = oAppointmentdto.ApBk_AppToken
                            advSessionCode = oAppointmentdto.ApBk_SessionCode
                            receipt.sessioncode = oAppointmentdto.ApBk_SessionCode
                            receipt.tokenno = token
                        End If
                    Else
                        ' On a retry, the token and session of the failed attempt are kept, and
                        ' the token is raised by one only after a CON_VDTOKEN clash. For example,
                        ' token 12 clashing is tried again as 13.
                        If ErrorTyperr = "CON_VDTOKEN" Then
13:
                            token = token + 1
                        End If
                        receipt.tokenno = token
                        receipt.sessioncode = advSessionCode
                    End If

14:
                    cmd.Parameters.Clear()
                    ' A duplicate is another live booking in advbookblck with the same doctor,
                    ' session, date, token and hospital. Excluding the item's own BK_SLNO stops
                    ' the item's own booking from counting against it.
                    visitKeySQL = " select count(DON_TOKEN) tokenCnt from advbookblck where DO_CODE=? and CS_CODE=? "
                    cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                    cmd.Parameters.AddWithValue("?", "" & receipt.sessioncode)
                    visitKeySQL += " and PTD_DATE=to_date(?,'dd/MM/yyyy')"
                    cmd.Parameters.AddWithValue("?", visitdto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                    ' The token number and the booking number go into the text as literals, so the
                    ' binding order is doctor, session, date and hospital only.
                    visitKeySQL += " AND DON_TOKEN=" & receipt.tokenno & " and BK_SLNO<> "
                    visitKeySQL += "" & visitdto.App_BkSlno & " and nvl(ADC_CANCEL,'N')='N' and LH_CODE=?"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                    cmd.CommandText = visitKeySQL
                    Dim tokenCnt As Integer = cmd.ExecuteScalar
                    If tokenCnt > 0 Then
                        ' "DuplicateToken" contains none of the constraint names checked in the
                        ' Catch, so it rolls back the item and the method returns False without a
                        ' retry.
                        Throw New Exception("DuplicateToken", New Exception("DuplicateToken"))
                    End If
                    cmd.Parameters.Clear()
                    visitKeySQL = " SELECT  count(APN_FROMTOKEN) cnt "
                    visitKeySQL += "  FROM AppBlock "
                    ' The two bounds cover the whole visit day, from 00:00:00 to 23:59:59.
                    visitKeySQL += "  where DO_CODE =? and APD_DATE between to_date(?,'dd/MM/yyyy hh24:mi:ss')"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                    cmd.Parameters.AddWithValue("?", visitdto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00")
                    visitKeySQL += "  and to_date(?,'dd/MM/yyyy hh24:mi:ss')  And APC_CANCELED = 'N'"
                    cmd.Parameters.AddWithValue("?", visitdto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59")
                    visitKeySQL += "  and MH_CODE=?  AND CS_CODE = ? and "
                    cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                    cmd.Parameters.AddWithValue("?", "" & receipt.sessioncode)
                    ' Both ends of a block are inclusive, so a block of tokens 5 to 8 refuses
                    ' tokens 5, 6, 7 and 8.
                    visitKeySQL += " " & receipt.tokenno & " >=  APN_FROMTOKEN and "
                    visitKeySQL += " " & receipt.tokenno & " <= APN_TOTOKEN "
                    cmd.CommandText = visitKeySQL
                    tokenCnt = cmd.ExecuteScalar
                    If tokenCnt > 0 Then
                        ' "BlockedToken" is handled in the same way as "DuplicateToken": a
                        ' rollback and a False return, with no retry.
                        Throw New Exception("BlockedToken", New Exception("BlockedToken"))
                    End If
                    With visitdto
                        cmd.Parameters.Clear()
                        ' VISITDETL gets the token, the visit numbers copied onto the item, the
                        ' receipt count and the first-visit flag worked out above. Fixed values
                        ' such as VSC_FEES 'Y', VSC_ENT 'V' and VSN_ORDER '0' are literals with no
                        ' binding.
                        visitKeySQL = " INSERT INTO VISITDETL (MH_CODE, DO_CODE, CS_CODE, VSN_TOKEN, VS_NO, VSD_DATE, VSC_SLNO, PT_NO, VSC_FEES,  "
                        visitKeySQL += "   VSC_ENT, RPC_CNT, VSC_PATIENT, DOC_CONTYPE, CN_CODE, US_CODE,  VSC_IND, VSN_ORDER,  "
                        visitKeySQL += "   VSC_ADVBKFEE, VSC_ENTRY, VSC_FIRST, PRIORITY, RPC_CACR, VSC_INSCLAME, VSC_REFDOCTOR, VSC_REFDOCODE,  "
                        visitKeySQL += "   VSC_REFHOSNAME, VSC_CONFEE_RENEWED, VSD_CONFEE_RENEWDT, VSC_STATUS, VSD_VISTFOLLOWUPDT, VSC_DRCOMMENTS,VSC_FOLLOWUP,VSD_EDDATE,BK_SLNO ,VSC_ROOMCODE, "
                        visitKeySQL += "    VSD_CHARTOUTDATE,VSD_LASTFEEDT,VSC_OPDCODE,VSD_APPTIME,VSD_TOAPPTIME,VSC_REGRENFEES,VSC_REFREQDOCODE,VSC_REFREQHOCODE, VSC_CANCEL,VSC_ECCODE,"
                        visitKeySQL += "VSC_ECCODE_START,CCC_SLNO,VSC_TAXREQ,vsc_teleconsult,VSN_SERIALNO,PTC_STANDBY,vsc_actslno,VSC_REFDOCNAME) "
                        visitKeySQL += "    VALUES (  "
                        visitKeySQL += "    ?,  " 'MH_CODE
                        cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                        visitKeySQL += "    ?,  " 'DO_CODE
                        cmd.Parameters.AddWithValue("?", "" & visitdto.DoctorCode)
                        visitKeySQL += "    ?,  " 'CS_CODE
                        cmd.Parameters.AddWithValue("?", "" & receipt.sessioncode)
                        ' The token is written into the text and takes no "?" slot.
                        visitKeySQL += "    " & receipt.tokenno & ",  " 'VSN_TOKEN
                        visitKeySQL += "    ?,  " 'VS_NO
                        cmd.Parameters.AddWithValue("?", "" & visitdto.VisitNo)
                        visitKeySQL += "  to_date(?,'dd/MM/yyyy'),"
                        cmd.Parameters.AddWithValue("?", visitdto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
                        visitKeySQL += "    ?,  " 'VSC_SLNO
                        cmd.Parameters.AddWithValue("?", "" & visitdto.VisitSlNo)
                        visitKeySQL += "    ?,  " 'PT_NO
                        cmd.Parameters.AddWithValue("?", "" & visitdto.PatientNo)
                        visitKeySQL += "    'Y',  " 'VSC_FEES
                        visitKeySQL += "    'V',  " 'VSC_ENT
                        visitKeySQL += "    ?,  " ' RPC_CNT
                        cmd.Parameters.AddWithValue("?", "" & visitdto.Rpc_Cnt)
                        visitKeySQL += "    'N',  " ' VSC_PATIENT
                        visitKeySQL += "    'N',  " ' DOC_CONTYPE
                        visitKeySQL += "        ?,  " 'CN_CODE
                        cmd.Parameters.AddWithValue("?", "" & visitdto.cn_Code)
                        visitKeySQL += "    ?,  " ' US_CODE
                        cmd.Parameters.AddWithValue("?", "" & receipt.UserCode)
                        visitKeySQL += "    'N',  " ' VSC_IND
                        visitKeySQL += "    '0',  " ' VSN_ORDER
                        visitKeySQL += "    'N',  " ' VSC_ADVBKFEE
                        visitKeySQL += "    'V',  " ' VSC_ENRY
                        ' VSC_FIRST holds the 'F' or 'R' from the visit status check above.
                        visitKeySQL += "    '" & VisitVSC_ERD & "',  " & "" 'VSC_FIRST
                        visitKeySQL += "    'N',  " ' PRIORITY
                        visitKeySQL += "     ?,  " ' RPC_CACR
                        cmd.Parameters.AddWithValue("?", "" & visitdto.rpc_Cacr)
                        visitKeySQL += "    '', " ' VSC_INSCLAME
                        visitKeySQL += "    ?," 'VSC_REFDOCOTOR
                        cmd.Parameters.AddWithValue("?", "" & visitdto.DO_NAME)
                        visitKeySQL += "    ?,"
                        cmd.Parameters.AddWithValue("?", "" & visitdto.DO_CODE)
                        visitKeySQL += "    NULL, " ' VSC_REFHOSNAME
                        visitKeySQL += "     ?,  " ' VSC_CONFEE_RENEWED
                        cmd.Parameters.AddWithValue("?", "" & visitdto.vsc_confeeRenewd)
                        visitKeySQL += "    '',  " ' VSD_CONFEE_RENEWDT
                        If dt.Rows.Count > 0 Then
                            visitKeySQL += "'" & intRoominTime & "', " ' VSC_STATUS
                        Else
                            visitKeySQL += "NULL,  " ' VSC_STATUS
                        End If
                        If dt.Rows.Count > 0 Then
                            If qDate <> Nothing Then
                                visitKeySQL += "to_date('" & objdboperation.GetDateString(qDate, "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                            Else
                                visitKeySQL += "NULL,  " ' VSD_VISTFOLLOWUPDT
                            End If
                        Else
                            visitKeySQL += "NULL,  " ' VSD_VISTFOLLOWUPDT
                        End If
                        If dt.Rows.Count > 0 Then
                            visitKeySQL += "'" & qName & "', " ' VSC_DRCOMMENTS
                        Else
                            visitKeySQL += "NULL,  " ' VSC_DRCOMMENTS
                        End If
                        If dt.Rows.Count > 0 Then
                            visitKeySQL += "'" & qFollowUp & "', " 'VSC_FOLLOWUP
                        Else
                            visitKeySQL += "NULL,  " 'VSC_FOLLOWUP
                        End If
                        visitKeySQL += "    sysdate , "
                        ' A booking number of 0 is written as NULL. Any other number is written as
                        ' a quoted literal.
                        visitKeySQL += IIf(.App_BkSlno = 0, "NULL", "'" & CStr(.App_BkSlno) & "'") & ","
                        visitKeySQL += "     ?, "
                        ' The item's room code is used when it is not blank. Otherwise the
                        ' receipt's room code is used.
                        cmd.Parameters.AddWithValue("?", "" & If(.vsc_RoomCode.Trim.Length > 0, .vsc_RoomCode, receipt.roomcode))
                        visitKeySQL += "       NULL, "
                        ' VSD_LASTFEEDT takes today's date from the web server's clock, while
                        ' VSD_EDDATE uses the database server's SYSDATE.
                        visitKeySQL += "        to_date('" & objdboperation.GetDateString(Date.Now, "dd/MM/yyyy") & "','dd/MM/yyyy'), "
                        visitKeySQL += "     ?, "
                        cmd.Parameters.AddWithValue("?", "" & .vsc_OpdCode)
                        If receipt.VSD_APPTIME <> Nothing Then
                            visitKeySQL += "     to_date('" & receipt.VSD_APPTIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY hh12:mi:ss AM') ,"
                        Else
                            visitKeySQL += "NULL ,"
                        End If
                        If receipt.VSD_TOAPPTIME <> Nothing Then
                            visitKeySQL += "     to_date('" & receipt.VSD_TOAPPTIME.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "' ,'dd/mm/YYYY hh12:mi:ss AM'),"
                        Else
                            visitKeySQL += "NULL, "
                        End If
                        ' The 'Y' fills VSC_REGRENFEES. The next five slots are the referral
                        ' doctor, the referral hospital, cancel, and the two EC codes. Then come a
                        ' NULL CCC_SLNO, five more slots, and '' for VSC_REFDOCNAME, which Oracle
                        ' stores as NULL.
                        visitKeySQL += " 'Y',?,?,?,?,?,"
                        cmd.Parameters.AddWithValue("?", "" & .VSC_REFREQDOCODE)
                        cmd.Parameters.AddWithValue("?", "" & .VSC_REFREQHOCODE)
                        cmd.Parameters.AddWithValue("?", "" & .vsc_Cancel)
                        cmd.Parameters.AddWithValue("?", "" & .VSC_ECCODE)
                        cmd.Parameters.AddWithValue("?", "" & .VSC_ECCODE_START)
                        visitKeySQL += "NULL, "
                        visitKeySQL += "?,?,?,?,?,'') "
                        cmd.Parameters.AddWithValue("?", "" & .VSC_TAXREQ)
                        cmd.Parameters.AddWithValue("?", "" & .telecons.Trim)
                        cmd.Parameters.AddWithValue("?", "" & .vsn_SerialNo)
                        cmd.Parameters.AddWithValue("?", "" & .ptc_StandBy)
                        cmd.Parameters.AddWithValue("?", "" & .vsc_ActSlNo)
                        cmd.CommandText = visitKeySQL
                        cmd.ExecuteNonQuery()
                    End With

15:
                    With visitdto
                        ' When the item has a receipt, the receipt is pointed at the visit key,
                        ' not at VisitSlNo.
                        If .rpc_sLno <> "" Then
                            visitKeySQL = "UPDATE RECEIPTMAST SET VSC_SLNO=? WHERE RPC_SLNO=?"
                            cmd.Parameters.Clear()
                            cmd.Parameters.AddWithValue("?", "" & VisitVSC_SLNOUNIQ)
                            cmd.Parameters.AddWithValue("?", "" & .rpc_sLno)
                            cmd.CommandText = visitKeySQL
                            cmd.ExecuteNonQuery()
                        End If
                    End With

                    Dim auditTrail As String = ""
                    cmd.Parameters.Clear()
                    ' The audit row uses the visit date for both its log date and its document
                    ' date, with a fixed action text. Its bindings run: two dates, patient, user,
                    ' user again as creator, hospital, machine and OS user.
                    auditTrail += " INSERT INTO APPLOG ( APC_MODULE, APD_DATE, APC_DOCNO, APD_DOCDATE, APC_TYPE, APC_BEFORE, APC_ACTION,APC_AFTER,PT_NO,US_CODE, APC_REASON,    "
                    auditTrail += "  CREATED_US_CODE, APC_MHCODE, apc_machine, apc_osuser, apc_modulefrom) "
                    auditTrail += "VALUES (  "
                    auditTrail += " 'OP',  "
                    auditTrail += " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    cmd.Parameters.AddWithValue("?", objdboperation.GetDateString(visitdto.VisitDate, "dd/MM/yyyy HH:mm:ss"))
                    auditTrail += " '',  "
                    auditTrail += " to_date(?,'dd/MM/yyyy hh24:mi:ss'),"
                    cmd.Parameters.AddWithValue("?", objdboperation.GetDateString(visitdto.VisitDate, "dd/MM/yyyy HH:mm:ss"))
                    auditTrail += " '',  "
                    auditTrail += " '',  "
                    auditTrail += " '',  "
                    auditTrail += " 'Visit conversion from appointment list',  "
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.pt_No)
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.UserCode)
                    auditTrail += " '',"
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.UserCode)
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.HospitalCode)
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.vsc_Machine)
                    auditTrail += " ?,"
                    cmd.Parameters.AddWithValue("?", "" & visitdto.vsc_OsUser)
                    auditTrail += " 'OP' ) "
                    cmd.CommandText = auditTrail
                    cmd.ExecuteNonQuery()

                    ' The booking is marked using the hospital code held in the session, not the
                    ' item's HospitalCode.
                    If Not visitdto.App_BkSlno = 0 Or Not visitdto.App_BkSlno.ToString = "" Then
                        visitKeySQL = " update advbookblck set ADVBOOKBLCK.PTC_MARK ='Y'  "
                        visitKeySQL += "where ADVBOOKBLCK.BK_SLNO =? and ADVBOOKBLCK.LH_CODE=?"
                        cmd.Parameters.Clear()
                        cmd.Parameters.AddWithValue("?", "" & visitdto.App_BkSlno)
                        cmd.Parameters.AddWithValue("?", "" & System.Web.HttpContext.Current.Session("HoCode"))
                        cmd.CommandText = visitKeySQL
                        cmd.ExecuteNonQuery()
                    End If
16:
                    ' The commit ends this item. Clearing IsError and ErrorTyperr makes the next
                    ' item fetch fresh numbers instead of raising the old ones.
                    oTransaction.Commit()
                    IsError = False
                    ErrorTyperr = ""

                Catch ex As Exception
                    ' The rollback undoes every write of this attempt, including any VISITKEY,
                    ' VISIT_DOCTORS or VISITMAST rows inserted before the failure.
                    If oTransaction IsNot Nothing Then oTransaction.Rollback()
                    oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

                    ' Constraint violations are recognized only by their names appearing in the
                    ' exception message text.
                    If ex.Message.Contains("VISITKEY_PK") Or ex.Message.Contains("CON_RPUNIKEY") Or ex.Message.Contains("PR_RPCSLNO") Or ex.Message.Contains("PK_INSSLNO") Or ex.Message.Contains("SYS_C00510215") _
                        Or ex.Message.Contains("PR_VSNO") Or ex.Message.Contains("PR_VSRPCSLNO") Or ex.Message.Contains("CON_VSUNIQUE") _
                        Or ex.Message.Contains("UK_VISITMAST") Or ex.Message.Contains("PR_PTNO") Or ex.Message.Contains("CON_PRVISITDETL") Or ex.Message.Contains("CON_VDTOKEN") Then '---Primary Key Violation

                        ' The first name that matches, in this order, decides ErrorTyperr.
                        If ex.Message.Contains("VISITKEY_PK") Then
                            ErrorTyperr = "VISITKEY_PK"
                        ElseIf ex.Message.Contains("CON_RPUNIKEY") Then
                            ErrorTyperr = "CON_RPUNIKEY"
                        ElseIf ex.Message.Contains("PR_RPCSLNO") Then
                            ErrorTyperr = "PR_RPCSLNO"
                        ElseIf ex.Message.Contains("PK_INSSLNO") Then
                            ErrorTyperr = "PK_INSSLNO"
                        ElseIf ex.Message.Contains("SYS_C00510215") Then
                            ErrorTyperr = "SYS_C00510215"
                        ElseIf ex.Message.Contains("PR_VSNO") Then
                            ErrorTyperr = "PR_VSNO"
                        ElseIf ex.Message.Contains("PR_VSRPCSLNO") Then
                            ErrorTyperr = "PR_VSRPCSLNO"
                        ElseIf ex.Message.Contains("CON_VSUNIQUE") Then
                            ErrorTyperr = "CON_VSUNIQUE"
                        ElseIf ex.Message.Contains("UK_VISITMAST") Then
                            ErrorTyperr = "UK_VISITMAST"
                        ElseIf ex.Message.Contains("PR_PTNO") Then
                            ErrorTyperr = "PR_PTNO"
                        ElseIf ex.Message.Contains("CON_PRVISITDETL") Then
                            ErrorTyperr = "CON_PRVISITDETL"
                        ElseIf ex.Message.Contains("CON_VDTOKEN") Then
                            ErrorTyperr = "CON_VDTOKEN"
                        End If
17:
                        ' Only these four clashes are retried. The jump goes back to the top of
                        ' the loop body for the same item, with a new transaction and IsError set,
                        ' so the branch at the start raises the clashing number or the token.
                        If ErrorTyperr = "VISITKEY_PK" Or ErrorTyperr = "PR_VSNO" Or ErrorTyperr = "CON_VSUNIQUE" Or ErrorTyperr = "CON_VDTOKEN" Then
                            IsError = True
                            GoTo 1
                        End If
                        ' The other named clashes are logged and return False, just like unnamed
                        ' errors, with earlier items left committed.
                        IsTransactionSuccess = False
                        Return IsTransactionSuccess
                    Else
                        IsTransactionSuccess = False
                        Return IsTransactionSuccess
                    End If

                End Try
            Next
            ' This point is reached only when every item has been committed.
            cn.Close()
            IsTransactionSuccess = True
            Return IsTransactionSuccess
        Catch ex As Exception
            ' This handler catches failures outside the per-item Try, such as opening the
            ' connection or loading hospital settings.
            If oTransaction IsNot Nothing Then
                If oTransaction IsNot Nothing Then oTransaction.Rollback()
            End If
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " + ex.Message + " Exception Path : " + Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, ex, "", "")

            If ex.Message.Contains("VISITKEY_PK") Or ex.Message.Contains("CON_RPUNIKEY") Or ex.Message.Contains("PR_RPCSLNO") Or ex.Message.Contains("PK_INSSLNO") Or ex.Message.Contains("SYS_C00510215") _
                Or ex.Message.Contains("PR_VSNO") Or ex.Message.Contains("PR_VSRPCSLNO") Or ex.Message.Contains("CON_VSUNIQUE") _
                Or ex.Message.Contains("UK_VISITMAST") Or ex.Message.Contains("PR_PTNO") Or ex.Message.Contains("CON_PRVISITDETL") Or ex.Message.Contains("CON_VDTOKEN") Then '---Primary Key Violation

                If ex.Message.Contains("VISITKEY_PK") Then
                    ErrorTyperr = "VISITKEY_PK"
                ElseIf ex.Message.Contains("CON_RPUNIKEY") Then
                    ErrorTyperr = "CON_RPUNIKEY"
                ElseIf ex.Message.Contains("PR_RPCSLNO") Then
                    ErrorTyperr = "PR_RPCSLNO"
                ElseIf ex.Message.Contains("PK_INSSLNO") Then
                    ErrorTyperr = "PK_INSSLNO"
                ElseIf ex.Message.Contains("SYS_C00510215") Then
                    ErrorTyperr = "SYS_C00510215"
                ElseIf ex.Message.Contains("PR_VSNO") Then
                    ErrorTyperr = "PR_VSNO"
                ElseIf ex.Message.Contains("PR_VSRPCSLNO") Then
                    ErrorTyperr = "PR_VSRPCSLNO"
                ElseIf ex.Message.Contains("CON_VSUNIQUE") Then
                    ErrorTyperr = "CON_VSUNIQUE"
                ElseIf ex.Message.Contains("UK_VISITMAST") Then
                    ErrorTyperr = "UK_VISITMAST"
                ElseIf ex.Message.Contains("PR_PTNO") Then
                    ErrorTyperr = "PR_PTNO"
                ElseIf ex.Message.Contains("CON_PRVISITDETL") Then
                    ErrorTyperr = "CON_PRVISITDETL"
                ElseIf ex.Message.Contains("CON_VDTOKEN") Then
                    ErrorTyperr = "CON_VDTOKEN"
                End If
18:
                ' IsError is set, and control falls through to the final Return, where
                ' IsTransactionSuccess is still False.
                IsError = True
            Else
                ' Any other failure here reaches callers as "Failed to Save Visit", with the real
                ' cause in InnerException.
                Throw New Exception("Failed to Save Visit", ex)

            End If

        Finally
            ' The command and the connection are disposed on every path, including the early
            ' returns inside the loop.
            cmd.Dispose()
            cn.Dispose()
        End Try
        ' This Return is reached only through the constraint branch of the outer Catch, so it
        ' returns False.
        Return IsTransactionSuccess
    End Function

End Class
