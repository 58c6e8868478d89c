' Reads and writes doctor reference requests kept in VISITREQMAST, the cross-visit rows in
' PATCROSSVISIT that link to them, and a few patient and visit lookups used around them, all as
' Oracle SQL text run over OleDb. Each public method opens its own connection from the AppSettings
' connection string, runs its statements and disposes command and connection in Finally. The
' session value "HoCode" scopes most queries to one hospital. The sClinicalUser field is refreshed
' from AppSettings.GetClinicalUser by the methods that need it and is prefixed to the clinical
' table names. Caller strings placed inside quoted literals go through SqlText, and comma lists go
' through SqlInList. On failure every method logs through AppSettings.SaveTextToFile, after which
' some return Nothing or False and others rethrow a wrapped exception.
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Web

Partial Public Class ReferenceDAL
    ''' <summary>
    ''' Prefix joined straight onto clinical table names such as OPMEDICINEPRESC with no separator
    ''' between them, so the stored value must supply any separator itself. It starts empty and is
    ''' an instance field, so it keeps the last value read by any method on this instance.
    ''' </summary>
    Dim sClinicalUser As String = ""
    ''' <summary>
    ''' Returns the patient's reference requests that are not cancelled and were raised in the
    ''' session hospital, newest request date first. Each row is joined to the target doctor's
    ''' department, the requesting doctor, an optional booking block, an admission reason and the
    ''' target hospital. Each optional argument adds its filter only when it is non-empty or
    ''' non-default. The result is Nothing when anything fails.
    ''' </summary>
    Public Function GetReferenceItems(ByVal PtNo As String, Optional ByVal DoCode As String = "", Optional ByVal VisitDate As DateTime = Nothing, _
                                     Optional ByVal DeptCode As String = "", Optional ByVal Callfrom As String = "", Optional sVrqSlno As String = "", Optional ByVal IpNo As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        Dim objTrn As OleDbTransaction = Nothing
        objCmd = New OleDbCommand
        Dim dt As DataTable
        objDt = New DataTable
        Dim sTokenChk As String
        Dim strCon As String = ""
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            ' A transaction wraps the two reads. No statement here writes, so the Commit at the
            ' end has no data effect, and the Catch rolls it back only if it was begun.
            objTrn = objCon.BeginTransaction
            objCmd.Transaction = objTrn
            strCon = "select OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            objCmd.CommandText = strCon
            ' A hospital with no parameter row makes ExecuteScalar return Nothing, and
            ' concatenating it with an empty string gives "", so the Trim below does not fail.
            sTokenChk = objCmd.ExecuteScalar() & ""
            sTokenChk = sTokenChk.Trim()
            strCon = " SELECT  "
            strCon += "   A.VRQ_SLNO VREQSLNO, A.VRD_DATE VREQBYDATE, A.PT_NO PTNO,  "
            strCon += "   A.DO_CODE VREQTODOCODE, A.VRC_REQBY VREQBYDOCODE, A.VRC_REMARKS VISITREMARKS, A.VRC_REPLYREMARKS as ReplyRemark,D.DPC_DESC as DocDeptDesc,"
            ' Booking requests ('B') show the visit date with a 12-hour time and AM/PM, while
            ' every other type shows the date only. VRD_VISITDATE is also returned raw for callers
            ' that need to sort or compare.
            strCon += "(CASE WHEN A.VSC_TYPE = 'B'"
            strCon += " THEN to_char( A.VRD_VISITDATE,'dd/mm/yyyy hh:mi AM') "
            strCon += "  ELSE to_char( A.VRD_VISITDATE,'dd/mm/yyyy') "
            strCon += "  END) AS VREQTODATE,A.VRD_VISITDATE,"
            ' Codes missing from this Decode, for example 'S' or 'R', which GetReferenceHistory
            ' does label, come back as null in VISITTYPE, while VISITTYPECODE still carries the
            ' raw code.
            strCon += "   Decode(A.VSC_TYPE,'B','Advance Booking','V','Consultation','A','Admission','D','Diet Counseling','O','Reference to OP','I','Reference to IP') VISITTYPE,A.VSC_TYPE VISITTYPECODE, A.VRC_CANCEL VREQCANCEL,  "
            strCon += "   A.VRC_CLOSE VREQCLOSE, A.VSC_SLNO VISITSLNO, A.EDDATE EDITDATE,  "
            strCon += "   A.US_CODE USERCODE, A.VRC_CLOSEDUSCODE VREQCLOSEDUSERCODE, A.VRD_CLOSEDDATE VREQCLOSEDDATE,  "
            strCon += "   A.VRC_REQIPNO VREQIPNO, A.VSC_PRESCAPPRREQ VAPPROVALREQ,B.DOC_NAME DOCTORTONAME,  "
            ' A null request type is treated as 'R' in both the label and the raw column, so
            ' callers never see a null VRC_REQTYPE from this query.
            strCon += "decode(nvl(A.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as ReqType,nvl(A.VRC_REQTYPE,'R') VRC_REQTYPE ,MH.MHC_DESC,A.VRC_REQTOMHCODE  "
            ' Token mode "T" takes the appointment time and serial from the booking block. Any
            ' other value, including "" when no parameter row exists, takes the plain date and the
            ' DON_TOKEN column. Both branches use the same aliases, so callers read
            ' TknApoinmentDate and TokenNumber either way.
            If sTokenChk = "T" Then
                strCon += ",to_char(E.ptd_datetime,'dd/mm/yyyy hh:mi AM') TknApoinmentDate,E.apn_serialno TokenNumber"
            Else
                strCon += " ,to_char(E.PTD_DATE,'dd/mm/yyyy') TknApoinmentDate,E.DON_TOKEN TokenNumber"
            End If
            strCon += " ,F.RSC_DESC AdmnReason,G.doc_name doctorbyname,A.VSC_OBSTATUS  "
            strCon += "   FROM VISITREQMAST A,DOCTOR B,SPECIALITY C,DEPARTMENT D,ADVBOOKBLCK E,MultiHospital MH  "
            strCon += " , ADMNREASON F,doctor G "
            strCon += "   WHERE "
            ' NVL(...,'P')='P' keeps rows whose cancel flag is null or 'P', so the 'Y' written by
            ' CancelVisit removes a request from this list. The (+) joins here, at the booking
            ' block and at the admission reason keep requests that lack those rows and return
            ' nulls for their columns.
            strCon += "   NVL(VRC_CANCEL,'P')='P' AND A.VRC_REQTOMHCODE=MH.MH_CODE(+)"
            strCon += "   AND  A.DO_CODE=B.DO_CODE "
            strCon += "   AND  B.SP_CODE=C.SP_CODE "
            strCon += "   AND  C.DP_CODE=D.DP_CODE "
            strCon += "   AND  A.PT_NO ='" + SqlText(PtNo) + "'"
            strCon += "   AND  E.VRQ_SLNO(+) = A.VRQ_SLNO "
            strCon += "   AND  A.VRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
            ' This is an inner join on the requesting doctor, so a request whose VRC_REQBY has no
            ' doctor row is dropped.
            strCon += "   AND  A.vrc_reqby = G.do_code"
            If sVrqSlno.Trim() <> "" Then
                strCon += "   AND  A.VRQ_SLNO='" & SqlText(sVrqSlno) & "' "
            End If
            ' DoCode limits the list to requests raised by that doctor, except when Callfrom is
            ' "NS", which keeps requests from every requesting doctor.
            If Callfrom <> "NS" And DoCode <> "" Then
                strCon += " AND   VRC_REQBY='" & SqlText(DoCode) & "'"
            End If
            ' An omitted VisitDate holds the default Date value, which equals Nothing, so the
            ' filter is skipped. When a date is given, it is compared with the request date
            ' VRD_DATE truncated to the day, not with the visit date. Formatting with the
            ' invariant culture keeps the dd/MM/yyyy text stable on any server culture.
            If VisitDate <> Nothing Then
                strCon += " AND  TRUNC(A.VRD_DATE)=to_date('" & VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            If Not String.IsNullOrEmpty(DeptCode) Then
                strCon += " AND D.DP_CODE='" + SqlText(DeptCode) + "' "
            End If
            ' An IP number restricts the list to requests raised from that admission.
            If IpNo <> "" Then
                strCon += " and A.VRC_REQIPNO        = '" & SqlText(IpNo) & "' "
            End If

            strCon += " AND  A.RS_CODE = F.RS_CODE (+) "
            strCon += " order by  A.VRD_DATE DESC "

            objCmd.CommandText = strCon
            ' DataTable.Load reads every row from the reader. The Using block closes the reader
            ' before the Commit.
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using
            objTrn.Commit()
            objCon.Close()
            dt = objDt
        Catch ex As Exception
            If objTrn IsNot Nothing Then objTrn.Rollback()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists consultation requests ('V') raised by DoCode whose linked prescription is marked as
    ''' needing approval (VSC_PRESCAPPRREQ 'Y') and is not yet approved; a null APPROVAL counts as
    ''' 'N'. DISTINCT spans every selected column, including opnkey, so one request can appear once
    ''' per distinct prescription key. Runs with no transaction and returns Nothing on error.
    ''' </summary>
    Public Function GetPendingApproval(ByVal DoCode As String) As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        objDt = New DataTable
        Dim strQry As String = ""
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            ' The clinical prefix must be read before the query is built, because OPMEDICINEPRESC
            ' is named through it.
            sClinicalUser = AppSet.GetClinicalUser()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "  SELECT   "
            strQry += "   DISTINCT A.VRQ_SLNO VREQSLNO, to_char(A.VRD_DATE,'dd/MM/yyyy') VREQBYDATE, A.PT_NO PTNO,   "
            strQry += "   A.DO_CODE VREQTODOCODE, A.VRC_REQBY VREQBYDOCODE, A.VRC_REMARKS VISITREMARKS,   "
            strQry += "   to_char(A.VRD_VISITDATE,'dd/MM/yyyy') VREQTODATE, A.VSC_TYPE VISITTYPE, A.VRC_CANCEL VREQCANCEL,   "
            strQry += "   A.VRC_CLOSE VREQCLOSE, A.VSC_SLNO VISITSLNO, A.EDDATE EDITDATE,   "
            strQry += "   A.US_CODE USERCODE, A.VRC_CLOSEDUSCODE VREQCLOSEDUSERCODE, A.VRD_CLOSEDDATE VREQCLOSEDDATE,   "
            ' 'Dr. ' is joined before InitCap, so the whole name, prefix included, is capitalised
            ' word by word.
            strQry += "   A.VRC_REQIPNO VREQIPNO, A.VSC_PRESCAPPRREQ VAPPROVALREQ,Initcap('Dr. ' ||B.DOC_NAME) DOCTORTONAME,   "
            ' Dots are stripped from the salutation alias and ". " is added back, so "Mr." and
            ' "Mr" both become "Mr. " before the name. A patient with no salutation still gets ".
            ' " in front, because the salutation join at the outer-join condition is optional.
            strQry += "   Initcap(replace(SAC_ALIAS,'.','') || '. ' || D.PTC_PTNAME) PATIENTNAME,D.PTC_SEX SEX,D.PTN_YEARAGE AGE,opn_key opnkey"
            strQry += "   FROM VISITREQMAST A,DOCTOR B, " & sClinicalUser & "OPMEDICINEpresc C,PATIENT D ,Salutation E "
            strQry += "   WHERE VRC_REQBY='" & SqlText(DoCode) & "'  "
            strQry += "   AND  A.DO_CODE=B.DO_CODE  "
            strQry += "   AND  A.VSC_TYPE='V'  "
            strQry += "   AND A.VSC_SLNO=C.VSC_SLNO  "
            strQry += "  AND A.PT_NO=D.PT_NO  "
            strQry += "  AND D.SA_CODE=E.SA_CODE(+)  "
            strQry += "   AND A.VSC_PRESCAPPRREQ='Y' and nvl(C.APPROVAL,'N')='N'   "

            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using
            objCon.Close()
            dt = objDt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Saves a batch of reference requests. Each list item runs in its own transaction on one
    ''' shared connection, so items are committed or rolled back one at a time. An item with
    ''' sRefEditSlno set only rewrites its remarks. A new item gets a generated serial and a
    ''' VISITREQMAST row, plus an optional PATCROSSVISIT row and an optional conversion into a
    ''' visit. strSavedCount reports how many items were saved.
    ''' </summary>
    Public Function Save(ByVal _ReferenceDtoList As List(Of ReferenceDto), Optional ByRef strSavedCount As String = "", Optional ByVal sHocode As String = "", Optional ByVal _OpConsultDto As OpConsultDto = Nothing, Optional ByVal CModule As String = "") As Boolean
        Dim result As Boolean
        Dim AppSet As New AppSettings
        Dim clsdb As New ClassDbFunctions
        Dim oTran As OleDbTransaction = Nothing
        Dim objConnection As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim clsdbfunction As New ClassDbFunctions
        Dim VisitSlNo As Integer = 0
        Dim VisitRequestIpNo As String = ""
        Dim sQry As String = ""
        Dim RowsAffected As Integer
        Dim sCvSlNo As String
        Dim sHospital As String = HttpContext.Current.Session("hoCode")
        Dim VisiReqTodate As DateTime
        Dim _OpConsultdal As New OpConsultDAL
        Dim objOpConsult As New OpConsultDto
        Dim oSettingsDAL As New SettingsDAL
        Dim HospitalSetting As HospitalSettingsDto
        HospitalSetting = New HospitalSettingsDto
        Dim IPCvsFromMaint As String = ""
        Dim SavedCount As Integer = 0
        ' Hospital code used for serial generation and stored as VRC_MHCODE. It starts as the
        ' session hospital and is replaced by sHocode when the caller passes a non-blank one.
        Dim strAdtToOp As String = HttpContext.Current.Session("hoCode")
        Dim objOpConsult1 As New OpConsultDto
        Dim _OpConsultdal1 As New OpConsultDAL
        Dim _opdal As IPConsultDAL
        Dim _ipdto As IPConsultDto
        _ipdto = New IPConsultDto
        Dim _ipdto1 As IPConsultDto
        Try
            Dim sSQL As String = ""
            Dim HideAdmitReq As String = ""
            Dim objdal As New OpConsultDAL
            Dim appsetting As New AppSettings
            Dim OpVisitcounter As Integer = 0
            Dim sVisitslNo As String = ""

            If sHocode.Trim() <> "" Then
                strAdtToOp = sHocode
            End If
            ' For "WE", an OP consultation for the same visit, patient and doctor is found or
            ' created before any reference is written, and a key still 0 after saving aborts the
            ' whole call through the Catch. Both "WE" and "WI" read _OpConsultDto, so callers
            ' using them must pass one.
            If CModule = "WE" Then
                objOpConsult1 = _OpConsultdal1.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
                If objOpConsult1.OpnKey = 0 Then
                    _OpConsultDto = _OpConsultdal1.Save(_OpConsultDto, Nothing, Nothing, "")
                Else
                    _OpConsultDto = objOpConsult1
                End If

                If _OpConsultDto.OpnKey = 0 Then
                    Throw New Exception("Failed to Save OpConsultation.")
                End If
            ElseIf CModule = "WI" Then
                _ipdto1 = New IPConsultDto
                _opdal = New IPConsultDAL
                _ipdto.DoctorCode = _OpConsultDto.DoctorCode
                _ipdto.VisitSlNo = _OpConsultDto.VisitSlNo
                _ipdto.PatientNo = _OpConsultDto.PatientNo
                _ipdto.VisitDate = _OpConsultDto.VisitDate
                _ipdto.CVSlno = _OpConsultDto.CvSlno
                _ipdto.TRSlno = _OpConsultDto.TrSlno

                _ipdto1 = _opdal.GetIPConsultation(_ipdto.VisitSlNo, _ipdto.PatientNo, _ipdto.DoctorCode, _ipdto.VisitDate, _ipdto.CVSlno, _ipdto.TRSlno, _ipdto.PrevEntDate)
                If _ipdto1.OpnKey = 0 Then
                    _ipdto = _opdal.Save(_ipdto, Nothing, Nothing)
                Else
                    _ipdto = _ipdto1
                End If
            End If

            ' The connection is opened only after the consultation step, so those saves are
            ' outside the per-item transactions below and are not undone when a reference item
            ' later rolls back.
            objConnection.ConnectionString = AppSet.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection

            Dim sPrescAppReq As String = "N"

            ' Settings are read once per call, so AutoReqConversion, OpVisitCounter and
            ' AppointmentMode apply equally to every item in the list.
            HospitalSetting = oSettingsDAL.GetHospitalSettings("")
            For Each item As ReferenceDto In _ReferenceDtoList
                ' Each item starts a fresh transaction on the shared command. Because of this,
                ' items committed earlier survive when a later item rolls back or is skipped.
                oTran = objConnection.BeginTransaction
                objCommand.Transaction = oTran

                ' Edit path: only VRC_REMARKS is rewritten, matched by serial alone. The item
                ' counts as saved even when no row matched, because the ExecuteNonQuery result is
                ' not checked.
                If item.sRefEditSlno <> "" Then
                    ' update remark
                    sSQL = "update VISITREQMAST set VRC_REMARKS='" & SqlText(item.RemarksBy) & "' where VRQ_SLNO='" & SqlText(item.sRefEditSlno) & "'"
                    objCommand.CommandText = sSQL
                    objCommand.ExecuteNonQuery()

                    SavedCount = SavedCount + 1

                Else

                    ' The serial comes from the database function for the current year and the
                    ' target hospital, inside the item's transaction. An empty result falls back
                    ' to the four-digit year followed by 000001.
                    sSQL = " select gen_VisitReq_Slno('" & Date.Now.Year & "','" & SqlText(strAdtToOp) & "') from Dual"
                    objCommand.CommandText = sSQL
                    Dim sSlno As String
                    sSlno = (objCommand.ExecuteScalar()) & ""
                    If sSlno = "" Then
                        sSlno = Date.Now.Year & "000001"
                    End If

                    Dim objPendingReferenceRequestDto As New PendingReferenceRequestDto
                    ' An item with an IP number, when AutoReqConversion is on, also gets a
                    ' cross-visit serial. That one value serves as the request's VSC_SLNO and as
                    ' the CV_SLNO of the PATCROSSVISIT row inserted below. And evaluates both
                    ' sides, so VisitRequestIpNo must not be Nothing.
                    If Not String.IsNullOrEmpty(item.VisitRequestIpNo.Trim()) And HospitalSetting.AutoReqConversion = True Then
                        sSQL = "select gen_crossvisit_slno('" & Date.Now.Year & "','" & SqlText(strAdtToOp) & "') from dual"
                        objCommand.CommandText = sSQL
                        objPendingReferenceRequestDto.VscSlNo = CStr(objCommand.ExecuteScalar())
                        objPendingReferenceRequestDto.CvSlNo = objPendingReferenceRequestDto.VscSlNo

                    Else
                        objPendingReferenceRequestDto.VscSlNo = ""
                    End If

                    sPrescAppReq = "N"
                    ' And binds tighter than Or, so this reads as (AutoReqConversion and type "I")
                    ' or (AutoVisitConversion "Y" and type "V"). The flag is reset at the top of
                    ' each item, so one item's value never carries into the next.
                    If HospitalSetting.AutoReqConversion = True And item.VisitType = "I" Or item.AutoVisitConversion = "Y" And item.VisitType = "V" Then
                        sPrescAppReq = "Y"
                    End If
                    ' Columns and values are matched by position. Both optional tails test the
                    ' same condition, so VRD_CLOSEDDATE and VSC_SLNO are added to the column list
                    ' and the VALUES list together. By position, sPrescAppReq fills VRC_CLOSE and
                    ' item.VisitPresReqApprove fills VSC_PRESCAPPRREQ.
                    sSQL = " INSERT INTO VISITREQMAST ( "
                    sSQL += "   VRQ_SLNO, VRD_DATE, PT_NO,  "
                    sSQL += "   DO_CODE, VRC_REQBY, VRC_REMARKS,  "
                    sSQL += "   VRD_VISITDATE, VSC_TYPE, VRC_CANCEL,  "
                    sSQL += "   VRC_CLOSE,  EDDATE,  "
                    sSQL += "   US_CODE, VRC_CLOSEDUSCODE,"
                    sSQL += "   RS_CODE,"
                    sSQL += "   REQ_VISITSLNO,"
                    sSQL += "   VRC_REQIPNO, VSC_PRESCAPPRREQ,VRC_MHCODE,VRC_REQTYPE,VSC_DONOR,VSC_ER,VRC_REQTOMHCODE"
                    If Not String.IsNullOrEmpty(item.VisitRequestIpNo.Trim()) And HospitalSetting.AutoReqConversion = True Then
                        sSQL += ",VRD_CLOSEDDATE,VSC_SLNO)  "
                    Else
                        sSQL += ")"
                    End If
                    sSQL += "VALUES ( '" & sSlno & "', "
                    ' Dates are written with the invariant culture and a 24-hour mask and read
                    ' back with hh24, so the time of day is kept whatever the web server culture
                    ' is.
                    sSQL += " to_date('" & item.VisiReqByDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss '), "
                    sSQL += " '" & SqlText(item.PtNo) & "', "
                    sSQL += " '" & SqlText(item.ReqToDoctorCode) & "', "
                    sSQL += " '" & SqlText(item.ReqByDoctorCode) & "', "
                    ' Remarks are escaped with Replace directly instead of SqlText, so RemarksBy
                    ' must not be Nothing here or at the cross-visit insert.
                    sSQL += " '" & item.RemarksBy.Replace("'", "''") & "', "
                    sSQL += " to_date('" & item.VisiReqToDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                    sSQL += " '" & SqlText(item.VisitType) & "', "
                    sSQL += " '" & SqlText(item.VisitRequestCancel) & "', "
                    sSQL += " '" & sPrescAppReq & "', "
                    sSQL += " sysdate, "
                    sSQL += " '" & SqlText(item.UserCode) & "', "
                    sSQL += " '" & SqlText(item.ClosedUserCode) & "', "
                    sSQL += " '" & SqlText(item.RsCode) & "', "
                    sSQL += " '" & SqlText(item.VisitslNo) & "', "
                    sSQL += " '" & SqlText(item.VisitRequestIpNo) & "', "
                    sSQL += " '" & SqlText(item.VisitPresReqApprove) & "','" & SqlText(strAdtToOp) & "', "
                    sSQL += " '" & SqlText(item.RequestType) & "', "
                    ' IIf turns the two Boolean flags into 'Y' or 'N' text for VSC_DONOR and
                    ' VSC_ER.
                    sSQL += " '" & IIf(item.IsDonor, "Y", "N") & "',"
                    sSQL += " '" & IIf(item.EmergencyPatient, "Y", "N") & "','" & SqlText(item.RequestToHospital) & "'  "
                    If Not String.IsNullOrEmpty(item.VisitRequestIpNo.Trim()) And HospitalSetting.AutoReqConversion = True Then
                        sSQL += " ,sysdate "
                        sSQL += " ,'" & objPendingReferenceRequestDto.VscSlNo & "') "
                    Else
                        sSQL += " ) "
                    End If

                    objCommand.CommandText = sSQL
                    objCommand.ExecuteNonQuery()

                    ' The cross-visit row stores the target doctor, the requested visit date and
                    ' status 'P', with the visit type in CVC_IPOP. CVC_VRQSLNO links back to the
                    ' new request serial, which is how ReferedPatientConsultedCancel finds this
                    ' row. Its hospital comes from item.MultiHospitalCode, not from strAdtToOp.
                    If Not String.IsNullOrEmpty(item.VisitRequestIpNo.Trim()) And HospitalSetting.AutoReqConversion = True Then

                        sSQL = " INSERT INTO PATCROSSVISIT (DO_CODE, "
                        sSQL += "                            CV_DATE, "
                        sSQL += "                            CV_CODE, "
                        sSQL += "                            CV_REASON, "
                        sSQL += "                            CV_EDITDATE, "
                        sSQL += "                            CV_SLNO, "
                        sSQL += "                            IP_NO, "
                        sSQL += "                            US_CODE, "
                        sSQL += "                            CV_STATUS, "
                        sSQL += "                            CVC_IPOP, "
                        sSQL += "                            CVC_VRQSLNO, "
                        sSQL += "                            CVC_CLOSE,"
                        sSQL += "                            CVC_MHCODE) "
                        sSQL += "     VALUES ('" & SqlText(item.ReqToDoctorCode) & "', "
                        sSQL += "             to_date('" & item.VisiReqToDate.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                        sSQL += "             'WWW', "
                        sSQL += " '" & item.RemarksBy.Replace("'", "''") & "', "
                        sSQL += "             sysdate, "
                        sSQL += "             '" & objPendingReferenceRequestDto.CvSlNo & "', "
                        sSQL += "             '" & SqlText(item.VisitRequestIpNo) & "', "
                        sSQL += " '" & SqlText(item.UserCode) & "', "
                        sSQL += "             'P', "
                        sSQL += " '" & SqlText(item.VisitType) & "', "
                        sSQL += "             '" & sSlno & "', "
                        sSQL += "             NULL, "
                        sSQL += "             '" & SqlText(item.MultiHospitalCode) & "') "
                        objCommand.CommandText = sSQL
                        objCommand.ExecuteNonQuery()
                    End If
                    ' A consultation request with AutoVisitConversion "Y" is turned into a visit
                    ' by RefToVisitConversion on the same command, so it runs inside this item's
                    ' transaction. On success the request is closed by stamping VRD_CLOSEDDATE and
                    ' the returned visit serial.
                    If item.VisitType = "V" And item.AutoVisitConversion = "Y" Then
                        Dim sVslno As String = ""
                        Dim Res As Boolean = RefToVisitConversion(item, objCommand, HospitalSetting.OpVisitCounter, HospitalSetting.AppointmentMode, sVslno)
                        If Res Then
                            sSQL = "Update VISITREQMAST  set VRD_CLOSEDDATE=sysdate,VSC_SLNO='" & sVslno & "' where VRQ_SLNO='" & sSlno & "' and PT_NO ='" & SqlText(item.PtNo) & "' "
                            objCommand.CommandText = sSQL
                            objCommand.ExecuteNonQuery()
                        Else
                            ' A failed conversion rolls back this item's insert and skips it
                            ' without counting it. Continue For bypasses the Commit below, and the
                            ' next item begins its own transaction.
                            oTran.Rollback()
                            Continue For
                        End If
                    End If

                    SavedCount = SavedCount + 1
                End If

                oTran.Commit()
            Next
            ' Edited and inserted items both count. For example, three items with one failed
            ' conversion give "2 Out of  3", with the two spaces taken from the literal.
            strSavedCount = SavedCount & " Out of  " & _ReferenceDtoList.Count
            objConnection.Close()
            ' The result is True when at least one item was saved, even if others were skipped. An
            ' empty list gives "0 Out of  0" and False.
            If SavedCount = 0 Then
                result = False
            Else
                result = True
            End If


        Catch ex As Exception
            ' Only the item in progress is rolled back, and items committed earlier stay. The
            ' wrapped exception keeps the original as its inner exception.
            If oTran IsNot Nothing Then oTran.Rollback()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Doctor Reference.", ex)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Counts the same pending-approval requests that GetPendingApproval lists, but as distinct
    ''' request serials and without the doctor and patient joins. A request with several unapproved
    ''' prescriptions therefore counts once here, while it may appear several times there. Errors
    ''' are rethrown wrapped rather than returned as 0.
    ''' </summary>
    Public Function CheckMedicineApprovalPendingCount(ByVal DoCode As String) As Integer
        Dim AppSet As New AppSettings
        Dim objCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        objCommand = New OleDbCommand
        Dim clsdbfunction As New ClassDbFunctions
        Dim Result As Integer
        Dim count As Integer = 0

        Dim sSQL As String = ""
        Try
            sClinicalUser = AppSet.GetClinicalUser()
            objConnection.ConnectionString = AppSet.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection

            sSQL = "  SELECT  count(distinct A.VRQ_SLNO) "
            sSQL += "   FROM VISITREQMAST A," & sClinicalUser & "OPMEDICINEPRESC C"
            sSQL += "   WHERE VRC_REQBY='" & SqlText(DoCode) & "'  "
            sSQL += "   AND  A.VSC_TYPE='V'  "
            sSQL += "   AND A.VSC_SLNO=C.VSC_SLNO  "
            sSQL += "   AND A.VSC_PRESCAPPRREQ='Y' and nvl(C.APPROVAL,'N')='N'   "

            objCommand.CommandText = sSQL
            ' Oracle returns the count as a number object, and the assignment to Integer relies on
            ' the implicit conversion VB allows when strict typing is off.
            count = objCommand.ExecuteScalar()

            objConnection.Close()
            Result = count

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save CheckMedicineApprovalPending.", ex)
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return Result
    End Function


    ''' <summary>
    ''' Sets VRC_CANCEL to 'Y' for one request in the session hospital, which removes it from the
    ''' lists that keep only null, 'P' or 'N' cancel flags. The single UPDATE runs outside any
    ''' explicit transaction. The method returns True whenever the statement runs, even if no row
    ''' matched, and False only when an exception is logged.
    ''' </summary>
    Public Function CancelVisit(ByVal VisitSlno As String) As Boolean
        Dim AppSet As New AppSettings
        Dim objCommand As OleDbCommand
        Dim objConnection As New OleDbConnection
        objCommand = New OleDbCommand
        Dim clsdbfunction As New ClassDbFunctions
        Dim Result As Boolean
        Dim count As Integer = 0

        Dim sSQL As String = ""
        Try

            objConnection.ConnectionString = AppSet.GetConnectionString()
            objConnection.Open()
            objCommand.Connection = objConnection

            sSQL = "UPDATE VISITREQMAST SET VRC_CANCEL='Y' WHERE VRQ_SLNO='" & SqlText(VisitSlno) & "' AND VRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
            objCommand.CommandText = sSQL
            objCommand.ExecuteNonQuery()

            Result = True

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Result = False
        Finally
            objCommand.Dispose()
            objConnection.Dispose()
        End Try
        Return Result
    End Function
    ''' <summary>
    ''' Lists the patient's requests raised from one IP admission whose cancel flag is null or 'N',
    ''' newest first. Unlike GetReferenceItems, a 'P' flag is excluded here. Doctor, speciality and
    ''' department are joined twice, once for the target doctor and once for the requesting doctor,
    ''' and both as inner joins, so a request missing either chain is dropped.
    ''' </summary>
    Public Function GetPtDocReference(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        objDt = New DataTable
        Dim strQry As String = ""
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = " SELECT  "
            strQry += "   A.VRQ_SLNO VREQSLNO, A.VRD_DATE VREQBYDATE, A.PT_NO PTNO, REQBYDOC.DOC_NAME as ReqDocName,REDBYDEPT.DPC_DESC as ReqDept,  "
            strQry += "   A.DO_CODE VREQTODOCODE, A.VRC_REQBY VREQBYDOCODE, A.VRC_REMARKS VISITREMARKS, A.VRC_REPLYREMARKS as ReplyRemark,D.DPC_DESC as DocDeptDesc,"
            strQry += "   to_char( A.VRD_VISITDATE,'dd/mm/yyyy') VREQTODATE, "
            ' This Decode has no 'D', so diet counselling requests show a null VISITTYPE in this
            ' list.
            strQry += "   Decode(A.VSC_TYPE,'B','Advance Booking','V','Consultation','A','Admission','O','Reference to OP','I','Reference to IP') VISITTYPE, A.VRC_CANCEL VREQCANCEL,  "
            strQry += "   A.VRC_CLOSE VREQCLOSE, A.VSC_SLNO VISITSLNO, A.EDDATE EDITDATE,  "
            strQry += "   A.US_CODE USERCODE, A.VRC_CLOSEDUSCODE VREQCLOSEDUSERCODE, A.VRD_CLOSEDDATE VREQCLOSEDDATE,  "
            strQry += "   A.VRC_REQIPNO VREQIPNO, A.VSC_PRESCAPPRREQ VAPPROVALREQ,B.DOC_NAME DOCTORTONAME,  "
            strQry += "   decode(nvl(A.VRC_REQTYPE,'R'),'R','Routine','U','Urgent','E','Emergency') as ReqType "
            strQry += "   FROM VISITREQMAST A,DOCTOR B,SPECIALITY C,DEPARTMENT D,DOCTOR REQBYDOC,SPECIALITY REQBYSPC,DEPARTMENT REDBYDEPT  "
            strQry += "   WHERE VRC_REQIPNO='" & SqlText(IpNo) & "'"
            strQry += "   AND  NVL(VRC_CANCEL,'N')='N' "
            strQry += "   AND  A.DO_CODE=B.DO_CODE "
            strQry += "   AND  B.SP_CODE=C.SP_CODE "
            strQry += "   AND  C.DP_CODE=D.DP_CODE "

            strQry += "   AND  A.VRC_REQBY=REQBYDOC.DO_CODE "
            strQry += "   AND  REQBYDOC.SP_CODE=REQBYSPC.SP_CODE "
            strQry += "   AND  REQBYSPC.DP_CODE=REDBYDEPT.DP_CODE "

            strQry += "   AND  A.PT_NO ='" + SqlText(PtNo) + "'"
            strQry += " order by  A.VRD_DATE DESC "

            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using
            objCon.Close()
            dt = objDt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function


    ''' <summary>
    ''' Cancels a request only if the patient has not yet been seen under it, and returns True only
    ''' when the cancel ran. The request's cross-visit row gives a visit key: CV_SLNO when OpIp is
    ''' "O", IP_NO otherwise. It also gives the doctor. A matching row in the OP or IP consultation
    ''' table means the patient was consulted, so the method returns False and changes nothing.
    ''' </summary>
    Public Function ReferedPatientConsultedCancel(ByVal PtNo As String, ByVal VscReqCode As String, ByVal ReferDate As Date, ByVal OpIp As String) As Boolean
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        objDt = New DataTable
        Dim strQry As String = ""
        Dim sVsc As String = ""
        Dim sDoCode As String = ""
        Try
            sClinicalUser = AppSet.GetClinicalUser()
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = " SELECT "
            If OpIp = "O" Then
                strQry += " PATCROSSVISIT.CV_SLNO as VscSlno,"
            Else
                strQry += " PATCROSSVISIT.IP_NO as VscSlno,"
            End If
            strQry += "       PATCROSSVISIT.DO_CODE as DoCode "
            strQry += "  FROM PATCROSSVISIT "

            ' The lookup is limited to the session hospital, so a cross-visit row stored under
            ' another CVC_MHCODE is not found and the method returns False.
            strQry += "   WHERE PATCROSSVISIT.CVC_VRQSLNO='" & SqlText(VscReqCode) & "'"

            strQry += "   AND PATCROSSVISIT.CVC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "

            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using
            ' No cross-visit row means there is nothing to check or delete. The early Return still
            ' runs Finally, which closes and disposes the connection.
            If objDt.Rows.Count <= 0 Then
                Return False
            End If
            ' Only the first cross-visit row is used. Concatenating with an empty string turns a
            ' null column into "", which sends the method straight to cancelling.
            sVsc = objDt.Rows(0).Item("VscSlno") & ""
            sDoCode = objDt.Rows(0).Item("DoCode") & ""
            objDt = New DataTable

            If Not IsDBNull(sVsc) Then
                If Not String.IsNullOrEmpty(sVsc) Then

                    If OpIp = "O" Then
                        strQry = " SELECT OPPATIENTCONSULT.OPN_KEY OpnKey, "
                        strQry += "       OPPATIENTCONSULT.VSC_SLNO as VscSlno, "
                        strQry += "       OPPATIENTCONSULT.PT_NO as PtNo, "
                        strQry += "       OPPATIENTCONSULT.DO_CODE as DoCode, "
                        strQry += "       OPPATIENTCONSULT.VSD_DATE as Visdate"
                        strQry += "  FROM " & sClinicalUser & "OPPATIENTCONSULT "
                        strQry += "   WHERE OPPATIENTCONSULT.PT_NO ='" + SqlText(PtNo) + "' "
                        strQry += "   AND OPPATIENTCONSULT.VSC_SLNO ='" + SqlText(sVsc) + "'"
                        strQry += "    and   OPPATIENTCONSULT.DO_CODE='" + SqlText(sDoCode) + "'"

                    ElseIf OpIp = "I" Then
                        strQry = " SELECT IPPATIENTCONSULT.OPN_KEY as OpnKey, "
                        strQry += "       IPPATIENTCONSULT.VSC_SLNO as VscSlno, "
                        strQry += "       IPPATIENTCONSULT.PT_NO as Ptno, "
                        strQry += "       IPPATIENTCONSULT.DO_CODE as Docode, "
                        strQry += "       IPPATIENTCONSULT.VSD_DATE as VisDate"
                        strQry += "  FROM " & sClinicalUser & "IPPATIENTCONSULT "
                        strQry += "   WHERE IPPATIENTCONSULT.PT_NO ='" + SqlText(PtNo) + "' "
                        strQry += "   AND IPPATIENTCONSULT.VSC_SLNO ='" + SqlText(sVsc) + "'"
                        strQry += "    and   IPPATIENTCONSULT.DO_CODE='" + SqlText(sDoCode) + "'"

                    End If
                    ' The reassignment above already gave an empty table. This fresh one holds
                    ' only the consultation rows, which the check below counts.
                    objDt = New DataTable
                    objCmd.CommandText = strQry
                    Using dr As OleDbDataReader = objCmd.ExecuteReader()
                        objDt.Load(dr)
                    End Using

                End If

            End If
            ' Any consultation row for this patient, visit key and doctor blocks the cancel. For
            ' example, an OP request whose CV_SLNO already has an OPPATIENTCONSULT row returns
            ' False.
            If objDt.Rows.Count > 0 Then
                Return False
            End If
            ' The UPDATE and the DELETE run as separate statements with no explicit transaction.
            ' The UPDATE matches on request serial only, without the hospital filter used in the
            ' lookup.
            strQry = " UPDATE VISITREQMAST"
            strQry += " SET VRC_CANCEL='Y' "
            strQry += " WHERE VRQ_SLNO='" & SqlText(VscReqCode) & "' "
            objCmd.CommandText = strQry
            objCmd.ExecuteNonQuery()

            strQry = " DELETE FROM PATCROSSVISIT"
            strQry += " WHERE CVC_VRQSLNO='" & SqlText(VscReqCode) & "' "
            ' The DELETE uses the same key the lookup found. When the key was empty, it matches
            ' rows where that column is null, and Oracle also stores an empty string as null.
            If sVsc = "" Then
                strQry += If(OpIp = "O", " AND PATCROSSVISIT.CV_SLNO IS NULL", " AND PATCROSSVISIT.IP_NO IS NULL")
            ElseIf OpIp = "O" Then
                strQry += " AND PATCROSSVISIT.CV_SLNO ='" & SqlText(sVsc) & "'"
            Else
                strQry += " AND PATCROSSVISIT.IP_NO ='" & SqlText(sVsc) & "'"
            End If

            objCmd.CommandText = strQry
            objCmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCon.Close()
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns True only when the visit with this serial in the session hospital has EMERGENCY_REG
    ''' 'Y'. The (+) join keeps visits with no VISITKEY row, whose flag then defaults to 'N'. An
    ''' unknown visit makes ExecuteScalar return Nothing, which is not "Y", so it also gives False.
    ''' Because errors also return False, False alone does not show which case occurred.
    ''' </summary>
    Public Function CheckEmergencyPatient(ByVal VisitSlNo As String) As Boolean
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        objDt = New DataTable
        Dim strQry As String = ""
        Dim sType As String = ""
        Try
            sClinicalUser = AppSet.GetClinicalUser()
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "SELECT NVL(EMERGENCY_REG,'N') FROM VISITKEY,VISITMAST WHERE  "
            strQry += " VISITMAST.VSC_SLNOUNIQ=VISITKEY.VSC_SLNO(+)  "
            strQry += "AND VISITMAST.VSC_SLNO='" + SqlText(VisitSlNo) + "'"
            strQry += " AND VISITMAST.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' "
            objCmd.CommandText = strQry
            sType = objCmd.ExecuteScalar()

            If sType = "Y" Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            objCon.Close()
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns PDC_DISTYPE from an active ('Y') status row for the patient. ExecuteScalar takes the
    ''' first column of the first row, so with several active rows the one returned depends on the
    ''' database's row order. The result is Nothing when no row matches or when an error is logged.
    ''' </summary>
    Public Function CheckInfectionStatus(ByVal PtNo As String) As String
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        objDt = New DataTable
        Dim strQry As String = ""
        Dim sType As String = ""
        Try
            sClinicalUser = AppSet.GetClinicalUser()
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "SELECT PDC_DISTYPE FROM pat_dis_status WHERE  "
            strQry += " pdc_status ='Y' "
            strQry += " AND pat_dis_status.pt_no='" + SqlText(PtNo) + "'"
            objCmd.CommandText = strQry
            sType = objCmd.ExecuteScalar()
            Return sType

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objCon.Close()
            objCmd.Dispose()
            objCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Asks the database function CHK_TOKEN_DUPLICATION about a token for a day, doctor, p_cscode,
    ''' patient and hospital. The answer comes back as a one-row table with the column TokenStatus,
    ''' whose meaning is set by the function. Only the date part of p_date is sent, and the integer
    ''' token is passed as quoted text. Errors are rethrown wrapped.
    ''' </summary>
    Public Function CheckTokenDuplicate(p_date As DateTime, p_docode As String, p_cscode As String, p_token As Integer, p_ptno As String, p_mhcode As String) As DataTable
        Dim AppSet As New AppSettings
        Dim objCmd As New OleDbCommand
        Dim objCon As New OleDbConnection
        Dim dt As DataTable
        Dim strQry As String = ""
        Dim objDt As New DataTable
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "Select CHK_TOKEN_DUPLICATION (TO_DATE('" & p_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),'" & SqlText(p_docode) & "', '" & SqlText(p_cscode) & "', '" & p_token & "', '" & SqlText(p_ptno) & "','" & SqlText(p_mhcode) & "') AS TokenStatus from dual"
            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using
            dt = objDt
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Lists inpatient cross-visit references for the doctors in DoCode that are admitted in the
    ''' session hospital, ordered by admission date and then doctor name. Each row carries
    ''' admission, bed, ward and patient details plus subqueries for diagnosis, today's rounds,
    ''' infection status and scheme. Optional arguments narrow the ward list and the closing-date
    ''' window.
    ''' </summary>
    Public Function GetReferencePatient(ByVal DoCode As String, Optional ByVal nsCode As String = "", Optional ByVal Dishours As String = "", Optional ByVal sAlert As String = "N") As DataTable
        Dim AppSet As New AppSettings
        Dim objdata As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        Dim strQry As String = ""
        Dim sVersion As String
        objdata = New DataTable
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            sClinicalUser = AppSet.GetClinicalUser()
            sVersion = AppSet.GetOracleVersion()
            objCon.Open()
            objCmd.Connection = objCon
            strQry += "SELECT PATCROSSVISIT.ip_no, "
            strQry += "       IPADMISS.pt_no, "
            strQry += "       PATCROSSVISIT.DO_CODE Docode, "
            strQry += "       IPADMISS.IPD_DATE, "
            strQry += "       INITCAP (IPADMISS.ptc_ptname) ptname, "
            strQry += "       NURSTATION.nsc_alias, "
            strQry += "       IPADMISS.PTN_YEARAGE, "
            strQry += "       IPADMISS.ptn_monthage, "
            strQry += "       IPADMISS.ptn_dayage, "
            strQry += "       IPADMISS.PTC_SEX, "
            strQry += "       IPADMISS.PTD_DOB, "
            strQry += "       bed.BDC_NO, "
            strQry += "       ADMNREASON.rsc_desc, "
            strQry += "       INITCAP (salutation.sac_alias) sac_alias, "
            strQry += "       NVL (PATCROSSVISIT.CV_STATUS, 'P') ipc_status, "
            strQry += "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
            strQry += "       ipadmiss.PTC_CARETYPE, "
            strQry += "       NULL TRD_DATE, "
            strQry += "       NVL (cvc_close, 'N') cvc_close, "
            strQry += "       PATCROSSVISIT.CV_SLNO, "
            strQry += "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
            ' OTHDIAGNOSIS takes the text from this doctor's consultation with the highest opn_key
            ' that has a non-null DIAGNOSIS for this patient and admission, where VSC_SLNO holds
            ' the IP number.
            strQry += "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "
            ' Both branches build a list of "description(code)" entries from the latest diagnosis
            ' key for this doctor, patient and admission, cut to 3900 characters. A version string
            ' of exactly "10" uses wm_concat, and any other value uses listagg ordered by ICD_CODE
            ' with comma separators.
            If sVersion = "10" Then
                strQry += "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
            Else
                strQry += "        (select  DBMS_LOB.SUBSTR(listagg(ICC_DESC||'('|| trim(ic_code)||')',',') within group(order by ICD_CODE),3900,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE and IPDIAGNOSIS.ICD_VERSION=ICDSCODES.ICC_VERSION(+)  and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=PATCROSSVISIT.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
            End If
            ' Counts this doctor's rounds on this admission between midnight and 23:59:59 of the
            ' database server's current day.
            strQry += "        (select count(*) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE= PATCROSSVISIT.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
            ' Nested Decode: 'CN' when the patient's CN status row is 'Y', otherwise 'VL' when the
            ' VL row is 'Y', otherwise 'N'. A missing row counts as 'N' through nvl. Each subquery
            ' must return at most one row.
            strQry += " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            strQry += "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus , "
            strQry += " nvl(patient.ptc_pttype,'NO') pttype, "
            strQry += "       IPADMISS.IPC_OPERSTATUS as OprStatus,"
            strQry += "       NURSTATION.Nsc_Desc Nurstation,"
            strQry += "       nvl(IPADMISS.IPC_DICREQSTATUS,'N') IPC_DICREQSTATUS"
            strQry += "       ,nvl(PATIENT.PTC_SCANNED,'N') PTC_SCANNED"
            strQry += "       ,nvl(CVC_DISSUMSTATUS,'N') Dissumstatus,"
            strQry += " (select scc_desc from schememast where sc_code=ipadmiss.SC_CODE) SchemeName,nvl(IPADMISS.ipc_mlc,'N')ipc_mlc "
            strQry += "  FROM IPADMISS, "
            strQry += "       PATCROSSVISIT, "
            strQry += "       Salutation, "
            strQry += "       bed, "
            strQry += "       ADMNREASON, "
            strQry += "       NURSTATION, "
            strQry += "       Patient, "
            strQry += "       Doctor "
            strQry += " WHERE     IPADMISS.IP_NO = PATCROSSVISIT.IP_NO "
            strQry += "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
            strQry += "       AND  PATCROSSVISIT.DO_CODE = Doctor.do_code "
            strQry += "       AND IPADMISS.SA_CODE = SALUTATION.SA_CODE "
            ' SqlInList turns a list such as "A1, 'B2'" into 'A1','B2'. An empty DoCode becomes
            ' '', which Oracle treats as null, so no row matches.
            strQry += "       AND PATCROSSVISIT.DO_CODE in (" + SqlInList(DoCode) + ") "
            strQry += "       AND ipadmiss.bd_code = bed.bd_code "
            strQry += "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
            strQry += "       AND bed.ns_code = NURSTATION.ns_code "
            ' The ward filter uses the same comma-list handling and is added only when nsCode is
            ' non-empty.
            If nsCode <> "" Then
                strQry += "      And NURSTATION.ns_code in (" + SqlInList(nsCode) + ") "
            End If
            ' With sAlert "Y", only cross visits that are still open are kept. Otherwise a
            ' non-empty, non-zero Dishours keeps rows that are open or were closed within that
            ' many hours: "24" sets the cutoff to now minus 24 hours, written in 12-hour form with
            ' AM/PM to match the mask. Dishours is converted implicitly, so it must be numeric
            ' text. With no Dishours, rows closed since midnight or still open are kept.
            If sAlert = "Y" Then
                strQry += "       AND CVD_CLOSEDDATE is null "
            ElseIf Not String.IsNullOrEmpty(Dishours) AndAlso Not Dishours = 0 Then
                strQry += "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" + (Date.Now.AddHours(-Dishours)).ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy hh:mi:ss am')  "
            Else
                strQry += "       AND NVL (CVD_CLOSEDDATE, SYSDATE) >= TO_DATE ('" + Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy')  "
            End If
            ' Null status counts as 'P', so only rows explicitly set to 'C' are excluded. A null
            ' CV_DATE becomes sysdate and always passes the upper bound of the end of today.
            strQry += "       AND NVL (PATCROSSVISIT.CV_STATUS, 'P') != 'C' "
            strQry += "       AND NVL (CV_DATE, SYSDATE) <= "
            strQry += "               TO_DATE ('" + Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) + " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            strQry += "       AND cvc_IPOP = 'I' "
            strQry += "       AND ipadmiss.IPC_MHCODE='" & HttpContext.Current.Session("hoCode") & "' "
            strQry += "ORDER BY IPD_DATE,Doc_Name "
            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objdata.Load(dr)
            End Using
            objCon.Close()
            dt = objdata
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns open requests for the patient sent to the session hospital: not cancelled, not
    ''' closed and with no visit linked yet. With dFromdate, requested visit dates from the start of
    ''' that day to the end of dTodate are matched, so callers must pass dTodate whenever they pass
    ''' dFromdate. Without it, only requests created today count. Codes other than V, B and A are
    ''' labelled 'Diet'.
    ''' </summary>
    Public Function CheckReference(ByVal PtNo As String, Optional ByVal dFromdate As Date = Nothing, Optional ByVal dTodate As Date = Nothing) As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        Dim sQry As String = ""
        objDt = New DataTable
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon

            sQry = "SELECT VRQ_SLNO, VISITREQMAST.DO_CODE, VRC_REQBY, VRC_REMARKS, VRC_CANCEL, VRC_CLOSE, VSC_SLNO, VRC_MHCODE,Doctor.doc_name ToDr,reqDr.doc_name ByDr ,"
            sQry += " decode(VISITREQMAST.VSC_TYPE,'V','Consultation','B','Advance Booking','A','Admission','Diet') ReqType "
            sQry += " from VISITREQMAST,DOCTOR,DOCTOR ReqDr WHERE  "
            sQry += " VISITREQMAST.do_code=DOCTOR.do_code AND VISITREQMAST.VRC_REQBY=ReqDr.do_code AND pt_no='" + SqlText(PtNo) + "'"
            sQry += " and nvl(VRC_CANCEL,'N') ='N' and nvl(VRC_CLOSE,'N') ='N' and VSC_SLNO is null "
            sQry += " and VRC_REQTOMHCODE='" & HttpContext.Current.Session("HoCode") & "' "
            If dFromdate <> Nothing Then
                sQry += " AND VRD_VISITDATE between to_date('" & dFromdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sQry += " AND to_date('" & dTodate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            Else
                sQry += " AND VRD_DATE between to_date('" & Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                sQry += " AND to_date('" & Date.Today.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            End If


            objCmd.CommandText = sQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using

            dt = objDt



        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to check reference.", ex)
        Finally
            objCon.Close()
            objCmd.Dispose()
            objCon.Dispose()
        End Try

        Return dt
    End Function

    ''' <summary>
    ''' Builds an inline view of every non-cancelled request with its doctor, department, hospital,
    ''' booking block, admission reason and outer-joined cross-visit data, then filters it by
    ''' patient and the optional arguments, newest request first. The cross-visit join is
    ''' one-to-many, so a request with several PATCROSSVISIT rows appears once per row. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetReferenceHistory(ByVal PtNo As String, Optional ByVal DoCode As String = "", Optional ByVal VisitDate As DateTime = Nothing, _
                                       Optional ByVal DeptCode As String = "", Optional ByVal Callfrom As String = "", Optional ByVal DirectRef As String = "", _
                                       Optional ByVal VReqSlNo As String = "") As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        Dim objTrn As OleDbTransaction = Nothing
        objCmd = New OleDbCommand
        Dim dt As DataTable
        objDt = New DataTable
        Dim strQry As String = ""
        Dim sTokenChk As String

        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "select OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            objCmd.CommandText = strQry
            sTokenChk = objCmd.ExecuteScalar() & ""
            sTokenChk = sTokenChk.Trim()
            ' Every outer column must be produced by the inner view. The four columns added when
            ' VReqSlNo is non-empty are appended to both select lists under the same condition, so
            ' they stay in step.
            strQry = " SELECT "

            strQry += "vreqslno, "
            strQry += "vreqbydate, "
            strQry += "ptno, "
            strQry += "vreqtodocode, "
            strQry += "vreqbydocode, "
            strQry += "visitremarks, "
            strQry += "replyremark, "
            strQry += "docdeptdesc, "
            strQry += "vreqtodate, "
            strQry += "vreqdate, "
            strQry += "visittype, "
            strQry += "visittypecode, "
            strQry += "vreqcancel, "
            strQry += "vreqclose, "
            strQry += "visitslno, "
            strQry += "editdate, "
            strQry += "usercode, "
            strQry += "vreqclosedusercode, "
            strQry += "vreqcloseddate, "
            strQry += "vreqipno, "
            strQry += "vapprovalreq, "
            strQry += "doctortoname, "
            strQry += "reqtype, "
            strQry += "mhc_desc, "
            strQry += "vrc_reqtomhcode, "

            strQry += "tknapoinmentdate, "
            strQry += "tokennumber, "
            strQry += "admnreason, "
            strQry += "treatmentcompleted, "
            strQry += "cvc_closedremarks, "
            strQry += "cv_slno, "
            strQry += "cvc_close, "
            strQry += "ip_no, "
            strQry += "cvc_ipop, "

            strQry += "vsc_type, "
            strQry += "admitdocode, "
            If VReqSlNo.Trim.Length > 0 Then
                strQry += "reqtodr, "
                strQry += "spec, "
                strQry += "tohospital, "
                strQry += "printeduser, "
            End If
            strQry += "vrc_externaltype, "
            strQry += "emergency,vrc_mhcode,DO_CODE ,DP_CODE,VRC_CLOSE  "
            strQry += " ,VRC_RESCHD_DOCODE , ReshDoc  "
            strQry += "FROM "
            strQry += "( "
            strQry += "SELECT "

            strQry += "a.vrq_slno vreqslno, "
            strQry += "a.vrd_date vreqbydate, "
            strQry += "a.pt_no ptno, "
            strQry += "a.do_code vreqtodocode, "
            strQry += "a.vrc_reqby vreqbydocode, "
            strQry += "initcap(a.vrc_remarks) visitremarks, "
            strQry += "initcap(a.vrc_replyremarks) AS replyremark, "
            strQry += "initcap(d.dpc_desc) AS docdeptdesc, "
            strQry += "( "
            strQry += "CASE "
            strQry += "WHEN a.vsc_type = 'B' THEN TO_CHAR(a.vrd_visitdate,'dd/mm/yyyy hh:mi AM') "
            strQry += "ELSE TO_CHAR(a.vrd_visitdate,'dd/mm/yyyy') "
            strQry += "END "
            strQry += ") AS vreqtodate, "
            strQry += "TO_CHAR(a.vrd_date,'dd/mm/yyyy hh:mi:ss AM') vreqdate, "
            strQry += "DECODE(a.vsc_type,'B','Advance Booking','V','Consultation','A','Admission','S','IP Surgery','D','Diet Counseling','O','Reference to OP' "
            strQry += ",'I','Reference to IP','R','Direct Referral','G','Day Surgery') visittype, "
            strQry += "a.vsc_type visittypecode, "
            strQry += "a.vrc_cancel vreqcancel, "
            strQry += "a.vrc_close vreqclose, "
            strQry += "a.vsc_slno visitslno, "
            strQry += "a.eddate editdate, "
            strQry += "a.us_code usercode, "
            strQry += "a.vrc_closeduscode vreqclosedusercode, "
            strQry += "a.vrd_closeddate vreqcloseddate, "
            strQry += "a.vrc_reqipno vreqipno, "
            strQry += "a.vsc_prescapprreq vapprovalreq, "
            strQry += "initcap(b.doc_name) doctortoname, "
            strQry += "DECODE(nvl(a.vrc_reqtype,'R'),'R','Routine','U','Urgent','E','Emergency') AS reqtype, "
            strQry += "initcap(mh.mhc_desc) mhc_desc, "
            strQry += "a.vrc_reqtomhcode, "
            strQry += "TO_CHAR(e.ptd_datetime,'dd/mm/yyyy hh:mi AM') tknapoinmentdate, "
            strQry += "e.apn_serialno tokennumber, "
            strQry += "f.rsc_desc admnreason, "
            strQry += "nvl(pc.cvc_close,'N') treatmentcompleted, "
            strQry += "'' cvc_closedremarks, "
            strQry += "pc.cv_slno, "
            strQry += "nvl(pc.cvc_close,'N') cvc_close, "
            strQry += "pc.ip_no, "
            strQry += "pc.cvc_ipop, "

            strQry += "a.vsc_type, "
            strQry += "( "
            strQry += "SELECT "
            strQry += "do_code "
            strQry += "FROM "
            ' admitdocode is a scalar subquery keyed by the cross-visit IP number, so it is null
            ' when there is no cross-visit row and needs at most one admission per IP number.
            strQry += "ipadmiss "
            strQry += "WHERE "
            strQry += "ip_no = pc.ip_no "
            strQry += ") admitdocode, "
            If VReqSlNo.Trim.Length > 0 Then
                strQry += "( "
                strQry += "SELECT "
                strQry += "doc_name "
                strQry += "FROM "
                strQry += "doctor g "
                strQry += "WHERE "
                strQry += "g.do_code = a.do_code "
                strQry += ") reqtodr, "
                strQry += "( "
                strQry += "SELECT "
                strQry += "spc_desc "
                strQry += "FROM "
                strQry += "speciality h "
                strQry += "WHERE "
                strQry += "h.sp_code = ( "
                strQry += "SELECT "
                strQry += "sp_code "
                strQry += "FROM "
                strQry += "doctor i "
                strQry += "WHERE "
                strQry += "i.do_code = a.do_code "
                strQry += ") "
                strQry += ") spec, "
                strQry += "( "
                strQry += "SELECT "
                strQry += "mhc_desc "
                strQry += "FROM "
                strQry += "multihospital j "
                strQry += "WHERE "
                strQry += "j.mh_code = a.vrc_reqtomhcode "
                strQry += ") tohospital, "
                strQry += "( "
                strQry += "SELECT "
                ' The user's real name is shown when present, and the login name otherwise.
                strQry += "DECODE(usc_realname,NULL,usc_name,usc_realname) "
                strQry += "FROM "
                strQry += "users k "
                strQry += "WHERE "
                strQry += "us_code = a.us_code "
                strQry += ") printeduser, "

            End If
            strQry += " 'I' vrc_externaltype, "
            strQry += "nvl(vsc_er,'N') emergency ,a.vrc_mhcode,A.DO_CODE DO_CODE,D.DP_CODE,NVL(a.vrc_close,'N') vrc_close "
            strQry += "  ,'' VRC_RESCHD_DOCODE       ,  '' ReshDoc "
            strQry += "FROM "
            strQry += "visitreqmast a, "
            strQry += "doctor b, "
            strQry += "speciality c, "
            strQry += "department d, "
            strQry += "advbookblck e, "
            strQry += "multihospital mh, "
            strQry += "admnreason f, "
            strQry += "patcrossvisit pc "
            strQry += "WHERE "
            strQry += "nvl(vrc_cancel,'P') = 'P' "
            strQry += "AND a.vrc_reqtomhcode = mh.mh_code (+) "
            strQry += "AND a.do_code = b.do_code "
            strQry += "AND b.sp_code = c.sp_code "
            strQry += "AND c.dp_code = d.dp_code "
            strQry += "AND e.vrq_slno (+) = a.vrq_slno "
            strQry += "AND a.rs_code = f.rs_code (+) "
            strQry += "AND a.vrq_slno = pc.cvc_vrqslno (+) "
            strQry += ") "

            strQry += " WHERE ptno = '" + SqlText(PtNo) + "'  "
            ' Callfrom "PRC" drops the hospital filter, so requests raised in any hospital for
            ' this patient appear.
            If Callfrom <> "PRC" Then
                strQry += "   AND  VRC_MHCODE = '" & HttpContext.Current.Session("HoCode") & "' "
            End If
            ' The requesting-doctor filter applies unless Callfrom is "NS" or DirectRef is set. An
            ' empty DoCode on this path compares with '', which Oracle treats as null, so nothing
            ' matches.
            If Callfrom <> "NS" AndAlso DirectRef = "" Then
                strQry += " AND   vreqbydocode='" & SqlText(DoCode) & "'"
            End If

            If VisitDate <> Nothing Then
                strQry += " AND  TRUNC(vreqbydate)=to_date('" & VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            If Not String.IsNullOrEmpty(DeptCode) Then
                strQry += " AND DP_CODE='" + SqlText(DeptCode) + "' "
            End If

            If DirectRef = "Y" Then
                strQry += " AND visittypecode='R'"
                strQry += " AND DO_CODE='" + SqlText(DoCode) + "'"
            ElseIf DirectRef = "Both" Then
                strQry += " AND visittypecode IN('R','I')"
            End If
            ' "AppView" keeps open booking requests ('B') and reads VReqSlNo as a comma list
            ' through SqlInList. Every other caller treats VReqSlNo as one serial.
            If Callfrom = "AppView" Then
                strQry += " AND nvl(vrc_close,'P') <> 'Y' "
                strQry += " AND visittypecode ='B'"
                strQry += " AND vrc_externaltype <> 'E' "
                If VReqSlNo.Trim.Length > 0 Then
                    strQry += " AND vreqslno in (" + SqlInList(VReqSlNo) + ")  "
                End If
            Else
                If VReqSlNo.Trim.Length > 0 Then
                    strQry += " AND vreqslno = '" + SqlText(VReqSlNo) + "'  "
                End If
            End If

            strQry += " order by  vreqbydate DESC "

            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using

            objCon.Close()
            dt = objDt

        Catch ex As Exception
            If objTrn IsNot Nothing Then objTrn.Rollback()
            ' Unlike the other methods, this logs a fixed text plus the message and passes Nothing
            ' instead of the exception object.
            AppSet.SaveTextToFile("Reference :GetReferenceItems()" & ex.Message, Nothing, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ''' <summary>
    ''' Returns open requests that match a new one on patient, visit type, requesting doctor, target
    ''' doctor and target hospital, with a requested visit date on the same calendar day as dDate. A
    ''' non-empty table means a duplicate exists. The hospital comes from HoCode, not from the
    ''' session, and errors are rethrown wrapped.
    ''' </summary>
    Public Function CheckDuplicateReference(ByVal PtNo As String, ByVal sType As String, ByVal ByDocode As String, ByVal ToDocode As String, ByVal HoCode As String, ByVal dDate As DateTime) As DataTable
        Dim AppSet As New AppSettings
        Dim objDt As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        Dim sQry As String = ""
        objDt = New DataTable
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon

            sQry = "SELECT VRQ_SLNO, VISITREQMAST.DO_CODE, VRC_REQBY, VRC_REMARKS, VRC_CANCEL, VRC_CLOSE, VSC_SLNO, VRC_MHCODE,Doctor.doc_name ToDr,reqDr.doc_name ByDr "
            sQry += " from VISITREQMAST,DOCTOR,DOCTOR ReqDr WHERE  "
            sQry += " VISITREQMAST.do_code=DOCTOR.do_code AND VISITREQMAST.VRC_REQBY=ReqDr.do_code AND pt_no='" + SqlText(PtNo) + "'"
            sQry += " and nvl(VRC_CANCEL,'N') ='N' and nvl(VRC_CLOSE,'N') ='N' and VSC_SLNO is null "
            sQry += " and VRC_REQTOMHCODE='" & SqlText(HoCode) & "' and VRC_REQBY='" & SqlText(ByDocode) & "' and VISITREQMAST.DO_CODE='" & SqlText(ToDocode) & "' and VSC_TYPE='" & SqlText(sType) & "' "
            sQry += " AND VRD_VISITDATE between to_date('" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sQry += " AND to_date('" & dDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            objCmd.CommandText = sQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDt.Load(dr)
            End Using

            dt = objDt

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to check duplicate reference.", ex)
        Finally
            objCon.Close()
            objCmd.Dispose()
            objCon.Dispose()
        End Try

        Return dt
    End Function

    Public Function GetPatAge(ByVal _PtNo As String) As DataTable
        Dim AppSet As New AppSettings
        Dim objDataTable As DataTable
        Dim objCmd As OleDbCommand
        Dim objCon As New OleDbConnection
        objCmd = New OleDbCommand
        Dim dt As DataTable
        Dim strQry As String = ""
        objDataTable = New DataTable
        Try
            objCon.ConnectionString = AppSet.GetConnectionString()
            objCon.Open()
            objCmd.Connection = objCon
            strQry = "Select "
            ' *************************** Year Age **************************************    
            strQry += " NVL(PTN_YEARAGE,0)PTN_YEARAGE , "
            '*************************** MONTH AGE ************************************** 
            strQry += " NVL(PTN_MONTHAGE, 0) PTN_MONTHAGE ,  "
            '*************************** Day AGE ***************************************
            strQry += " NVL (PTN_DAYAGE, 0) PTN_DAYAGE   "
            ' An unknown patient gives an empty table rather than a row of zeros. Null age parts
            ' become 0 through NVL.
            strQry += " From patient where pt_no='" & SqlText(_PtNo) & "'   "

            objCmd.CommandText = strQry
            Using dr As OleDbDataReader = objCmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using
            objCon.Close()
            dt = objDataTable

        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dt = Nothing
        Finally
            objCmd.Dispose()
            objCon.Dispose()
        End Try
        Return dt
    End Function

    ' Doubles single quotes so a value can sit inside an Oracle string literal.
    Private Shared Function SqlText(ByVal value As String) As String
        ' Nothing is treated as an empty string, and each quote is doubled, so it's becomes it''s
        ' and stays one literal.
        Return If(value, "").Replace("'", "''")
    End Function

    ' Builds a comma separated list of quoted Oracle string literals for an IN clause.
    Private Shared Function SqlInList(ByVal value As String) As String
        ' Splitting on commas and trimming spaces and stray quotes lets callers pass "A1, 'B2'" or
        ' "A1,B2" and get 'A1','B2' either way. An empty or Nothing value, or a doubled comma,
        ' yields a '' entry. Duplicates are kept.
        Dim parts As String() = If(value, "").Split(","c)
        For i As Integer = 0 To parts.Length - 1
            parts(i) = "'" & SqlText(parts(i).Trim().Trim("'"c)) & "'"
        Next
        Return String.Join(",", parts)
    End Function

End Class
