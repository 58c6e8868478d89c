' Saves a consultation's graphical radiology orders in one Oracle transaction, which the caller
' either supplies or which is opened and committed here. It makes sure a consultation row exists
' and rewrites the GRAPHICAL rows of OPPATIENTINVGST with one row per PD_CODE. It then makes two
' passes over the PD_CODE-sorted items: the first removes each item's earlier unbilled request
' rows, and the second rebuilds them under either a PATPROCDREQMST or an INSPROCREQMST request,
' picked by the approval flags. For a sent request on an insured visit, it then checks the
' insurance-scheme total against the card's OP limit and moves unbilled items between the two
' request kinds.
Imports System.Data.OracleClient
Imports System.Web
Imports System.String
Imports VB = Microsoft.VisualBasic
Imports Cylaza.Sysatro.CAS.Core
Imports System.Collections.Generic

Partial Public Class GraphicalRadiologyDAL
    ''' <summary>
    ''' Returns True only when every step succeeds. Any exception is logged and turned into a False
    ''' result instead of being rethrown. When the caller passes its own transaction, nothing is
    ''' committed or rolled back here, so the caller must check the result and finish that
    ''' transaction itself. HttpContext.Current is read throughout for Session values (HoCode,
    ''' UserCode) and, on failure, for Request.RawUrl, so the method must run inside a web request
    ''' that has session state.
    ''' </summary>
    Public Function Save(ByVal _invDtoList As List(Of GraphicalRadiologyDto), ByVal _OpConsultDto As OpConsultDto,
                         ByVal bSendRequest As Boolean, ByVal DrComments As String,
                         Optional ByVal _sqlCon As OracleConnection = Nothing,
                         Optional ByVal _oleDbTrans As OracleTransaction = Nothing) As Boolean

        ' Supplies the clinical user prefix and the connection string, and writes the failure log
        ' in the Catch block.
        Dim _AppSettings As New AppSettings
        ' sql and sqlSelect are rebuilt from scratch before each statement. Most statements below
        ' are whole SQL texts built by string concatenation rather than bound parameters.
        Dim sql As String
        Dim sqlSelect As String
        ' These two flags record ownership. Only a connection or transaction created here is
        ' committed, rolled back, closed or disposed by this method. Anything the caller passed in
        ' is left for the caller to manage.
        Dim IsConnectionOpenedHere As Boolean = False
        Dim IsTransactionStartedHere As Boolean = False
        ' One command object serves every statement. Its Connection and Transaction are set once,
        ' and each later step only replaces CommandText, so every statement joins the same
        ' transaction.
        Dim oleDbCmd As New OracleCommand

        ' dt and dt1 are reusable scratch tables. Each reuse calls Clear and then Reset, so the
        ' next Load takes on the new query's columns instead of keeping the previous schema, which
        ' would otherwise mix unrelated columns.
        Dim dt As New DataTable
        Dim dt1 As New DataTable

        ' sOutCode and sInsOutCode hold the LB_CODE of the last patient or insurance request
        ' header created. While consecutive items keep the same LB_CODE, they attach to that
        ' header instead of opening a new one.
        Dim sOutCode As String = ""
        Dim sInsOutCode As String = ""
        ' Despite its name, sOPNKEY receives each newly generated PE_SLNO for a
        ' PatProcdReqExamdetl row, not the consultation key.
        Dim sOPNKEY As String = ""
        ' sPrNo and sInsNo carry the current PATPROCDREQMST and INSPROCREQMST numbers across loop
        ' iterations. A later item that does not open its own header writes its detail and exam
        ' rows against whichever number was set last.
        Dim sPrNo As String
        Dim sInsNo As String
        ' Receive MAX(inc_slno) lookups of an open insurance header. An empty value means no such
        ' header was found and a new one must be inserted.
        Dim sFutureInvReqNo As String = ""
        Dim sFutureReqNo As String = ""
        sInsNo = ""
        sPrNo = ""

        Dim _OpConsultDAL As New OpConsultDAL
        Dim _OpConsultDtoSaved As New OpConsultDto
        Dim _VisitDto As New VisitDto
        Dim _VisitDAL As New VisitDAL
        ' dtPrReqData and dtInsReqData hold the existing-request lookups of the second pass, so
        ' they do not disturb dt, which that pass also uses for other checks.
        Dim dtPrReqData As New DataTable
        Dim dtInsReqData As New DataTable
        Try

            ' sClinicalUser is set before any query and is prepended, exactly as returned and with
            ' no separator added, to the clinicalparam, OPPATIENTINVGST and FUTUREINVGSTREQ table
            ' names below.
            sClinicalUser = _AppSettings.GetClinicalUser
            ' Both lookups run before any connection is opened here and are not given this
            ' method's connection or transaction. The saved consultation decides whether a new one
            ' must be created; the visit supplies the insurance number, scheme code, patient
            ' number and VisitSlNoUnique used later.
            _OpConsultDtoSaved = _OpConsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            _VisitDto = _VisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")
            ' An empty VisitSlNo is treated as "no visit found". The exception is caught below and
            ' the method returns False before anything has been written.
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If
            ' A caller that already holds a connection passes it in. Otherwise one is opened here
            ' from the function connection string and marked as owned, so only this method closes
            ' it.
            If VB.IsNothing(_sqlCon) Then
                _sqlCon = New OracleConnection
                _sqlCon.ConnectionString = _AppSettings.GetConnectionStringForFunc
                _sqlCon.Open()
                IsConnectionOpenedHere = True
            End If

            ' The connection is attached before the transaction is checked, because
            ' BeginTransaction below is called on this same connection.
            oleDbCmd.Connection = _sqlCon

            ' Every statement below runs in this one transaction. When the transaction is owned
            ' here, the whole save either commits together or rolls back together, including a
            ' consultation created a few lines down.
            If VB.IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction()
                IsTransactionStartedHere = True
            End If
            oleDbCmd.Transaction = _oleDbTrans
            ' An OpnKey of 0 means no consultation row exists yet. It is then saved through the
            ' same connection and transaction, so a later failure undoes it as well. The returned
            ' DTO replaces the argument, and all later statements read the visit, patient, doctor
            ' and key from it.
            If _OpConsultDtoSaved.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDAL.SaveByOracleConnection(_OpConsultDto, _sqlCon, _oleDbTrans, "")
            Else
                ' An existing consultation is used as loaded, so the caller's DTO values are
                ' replaced by the stored ones for the rest of the save.
                _OpConsultDto = _OpConsultDtoSaved
            End If


            ' Guards the key used by the OPPATIENTINVGST delete and inserts and by the
            ' FUTUREINVGSTREQ updates. Without this check, those rows would be written or matched
            ' against key 0.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            'Collect HO OutletOrderCode
            Dim sHOOrdCode As String
            ' Finds the head-office outlet order code in clinicalparam for the session's HoCode.
            ' ExecuteScalar gives Nothing when no row matches, and appending an empty string turns
            ' that, or a null column, into an empty string.
            sql = "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            oleDbCmd.CommandText = (sql)
            sHOOrdCode = oleDbCmd.ExecuteScalar & ""
            ' Empty means no clinicalparam value, so the outlet whose description is CLINICAL is
            ' used instead. The result becomes OU_CODE on the OPPATIENTINVGST rows, the
            ' PATPROCDREQMST headers and the over-limit INSPROCREQMST headers.
            If sHOOrdCode = "" Then
                sql = " select ou_code from outlet where ouc_desc='CLINICAL' "
                oleDbCmd.CommandText = (sql)
                sHOOrdCode = oleDbCmd.ExecuteScalar & ""
            End If
            ' Saving replaces rather than appends. Every GRAPHICAL row for this consultation is
            ' deleted first and then rebuilt from the list, while rows with any other procname
            ' stay untouched.
            sql = " Delete from  " & sClinicalUser & "OPPATIENTINVGST where OPN_KEY=" & _OpConsultDto.OpnKey & " and procname='GRAPHICAL'"
            oleDbCmd.CommandText = (sql)
            oleDbCmd.ExecuteNonQuery()
            Dim sPD_CODE As String
            sPD_CODE = ""
            ' Items whose PD_CODE is empty are dropped; VB string comparison treats Nothing as
            ' empty, so null codes are dropped too. Sorting by PD_CODE puts equal codes next to
            ' each other, which every change check on sPD_CODE below relies on to write one row
            ' per code.
            _invDtoList = _invDtoList.Where(Function(p) p.PD_CODE <> "").OrderBy(Function(p) p.PD_CODE).Select(Function(p) p).ToList

            Dim Tet As Double
            ' For example, items with PD_CODE A (Quantity 1), A (Quantity 2) and B (Quantity 1)
            ' give Tet 3 at the first A, which inserts one row with OPN_QTY 3. The second A is
            ' skipped because sPD_CODE is already A. B then inserts a row with OPN_QTY 1.
            For Each drGrpwise As GraphicalRadiologyDto In _invDtoList
                Tet = 0
                ' Tet totals Quantity over the whole filtered list for this PD_CODE, not only the
                ' current item. Because it is recomputed on every iteration, the skipped items of
                ' a run simply repeat the same sum.
                Tet = _invDtoList.Where(Function(p) p.PD_CODE = drGrpwise.PD_CODE).Select(Function(p) p.Quantity).Sum()

                ' Only the first item of each PD_CODE run writes a row, so that item's ItemSlno,
                ' LB_CODE, Rate, ApprovalRequired, UserCode and other flags stand for the whole
                ' group.
                If sPD_CODE <> drGrpwise.PD_CODE Then

                    sql = " insert into " & sClinicalUser & "OPPATIENTINVGST(OPN_KEY,VSC_SLNO,PT_NO,VSD_DATE,DO_CODE,PD_CODE,VSN_ORDER, "
                    sql = sql & "                OU_CODE,OUCODE1,PROCNAME,RATE,OPN_QTY,REMARKS,INVGST_REQUEST,EDT_DATE,SC_APPROVALREQ,US_CODE,OPC_MHCODE,OPC_APPReqRequest,OPC_INSURED) "
                    sql = sql & "                values("
                    sql = sql & _OpConsultDto.OpnKey & ","
                    sql = sql & "'" & _OpConsultDto.VisitSlNo & "',"
                    sql = sql & "'" & _OpConsultDto.PatientNo & "',"
                    ' The visit date is formatted with the invariant culture and parsed by Oracle
                    ' with the same dd/MM/yyyy mask, so the web server's culture cannot change
                    ' which day is stored.
                    sql = sql & "to_date('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sql = sql & "'" & _OpConsultDto.DoctorCode & "',"
                    sql = sql & "'" & drGrpwise.PD_CODE & "',"
                    sql = sql & "" & drGrpwise.ItemSlno & ","
                    ' OU_CODE takes the head-office outlet found above, while OUCODE1 takes the
                    ' item's own LB_CODE.
                    sql = sql & "'" & sHOOrdCode & "',"
                    sql = sql & "'" & drGrpwise.lb_CODE & "',"
                    sql = sql & "'GRAPHICAL',"
                    sql = sql & "" & drGrpwise.Rate & ","
                    sql = sql & "" & Tet & ","
                    ' REMARKS is written as an empty string literal and EDT_DATE as the database's
                    ' sysdate.
                    sql = sql & "'',"
                    ' INVGST_REQUEST records whether the caller asked to send the request: Y when
                    ' bSendRequest is True, otherwise N.
                    sql = sql & "'" & IIf(bSendRequest = True, "Y", "N") & "',"
                    sql = sql & "sysdate,"
                    sql = sql & "'" & drGrpwise.ApprovalRequired & "',"
                    sql = sql & "'" & drGrpwise.UserCode & "',"
                    ' OPC_MHCODE comes from the session's HoCode, while OPC_APPReqRequest and
                    ' OPC_INSURED copy the item's AppReqrequest and sInsured values unchanged.
                    sql = sql & "'" & HttpContext.Current.Session("HoCode") & "','" & drGrpwise.AppReqrequest & "','" & drGrpwise.sInsured & "'"
                    sql = sql & ")"
                    oleDbCmd.CommandText = (sql)
                    oleDbCmd.ExecuteNonQuery()
                    ' Remembering the code just written is what suppresses further inserts for the
                    ' rest of that run.
                    sPD_CODE = drGrpwise.PD_CODE
                End If
            Next

            ' Tet and sPD_CODE are reset because the next two passes reuse them with the same
            ' meaning. The list is filtered and ordered by PD_CODE again, and the change checks in
            ' those passes depend on that order.
            Tet = 0
            sPD_CODE = ""
            _invDtoList = _invDtoList.Where(Function(p) p.PD_CODE <> "").OrderBy(Function(p) p.PD_CODE).Select(Function(p) p).ToList

            ' First pass: for each item, it removes the request rows an earlier save left for it,
            ' so the second pass can rebuild them from the current list. Because the two
            ' conditions below are complementary for the flag values they test, an item goes to at
            ' most one cleanup branch, and items matching neither are left alone.
            For Each drGraphical As GraphicalRadiologyDto In _invDtoList
                If drGraphical.PD_CODE <> "" Then
                    ' VB's And binds tighter than Or, so this condition reads as three
                    ' alternatives: ApprovalRequired N or empty with ApprChangeFromInsuarnce N;
                    ' Y/Y/Y with no INC_SLNO; or N/C/Y with no INC_SLNO. Items matching any of
                    ' them are cleaned on the PATPROCDREQMST side.
                    If (drGraphical.ApprovalRequired = "N" Or drGraphical.ApprovalRequired = "") And drGraphical.ApprChangeFromInsuarnce = "N" Or _
                           (drGraphical.ApprovalRequired = "Y" And drGraphical.AppReqrequest = "Y" And drGraphical.ApprChangeFromInsuarnce = "Y" And drGraphical.INC_SLNO = "") Or _
                           (drGraphical.ApprovalRequired = "N" And drGraphical.AppReqrequest = "C" And drGraphical.ApprChangeFromInsuarnce = "Y" And drGraphical.INC_SLNO = "") Then

                        ' Finds the item's existing patient request by joining header, detail and
                        ' exam rows on PR_SLNO and PD_CODE, narrowed to this patient, visit,
                        ' LB_CODE, PE_CODE and PO_CODE. BILLED_CANCELLED is PAC_MARK, with null
                        ' read as N.
                        sqlSelect = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PAC_MARK,'N') BILLED_CANCELLED ,PATPROCDREQMST.PR_SLNO,prn_qty,PatProcdReqExamdetl.bmc_slno " & _
                        " FROM PATPROCDREQDET,PATPROCDREQMST,PatProcdReqExamdetl " & _
                        " WHERE PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQDET.PR_SLNO=PatProcdReqExamdetl.PR_SLNO and  PATPROCDREQDET.pd_code = PatProcdReqExamdetl.pd_code and  PATPROCDREQMST.PT_NO='" & drGraphical.PT_NO & "' and  PATPROCDREQDET.PD_CODE='" & drGraphical.PD_CODE & "' " & _
                        " AND PATPROCDREQMST.VISIT_SLNO = '" & drGraphical.VSC_SLNO & "' " & _
                        " AND LB_CODE='" & drGraphical.lb_CODE & "' and PE_CODE='" & drGraphical.PE_CODE & "' and Po_CODE='" & drGraphical.PO_CODE & "'"
                        oleDbCmd.CommandText = (sqlSelect)
                        dt.Clear()
                        dt.Reset()
                        ' Load copies the whole result into the table, and the Using block closes
                        ' the reader straight after, before CommandText is changed for the next
                        ' statement.
                        Using oleDbReader = oleDbCmd.ExecuteReader
                            dt.Load(oleDbReader)
                        End Using
                        ' Only the first matching row is examined. When its mark is N, the item's
                        ' detail and exam rows are removed. When the mark is anything else,
                        ' nothing is deleted for the item in this branch, so marked requests keep
                        ' their rows.
                        If dt.Rows.Count > 0 Then
                            If dt.Rows(0).Item("BILLED_CANCELLED") = "N" Then
                                ' The detail row goes first, then the item's exam rows, so the
                                ' header can be judged afterwards by what still refers to it.
                                sql = "DELETE FROM PATPROCDREQDET WHERE PR_SLNO='" & dt.Rows(0).Item("pr_slno") & "' AND PD_CODE='" + drGraphical.PD_CODE + "'"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                sql = "DELETE FROM PatProcdReqExamdetl WHERE PR_SLNO='" & dt.Rows(0).Item("pr_slno") & "' AND PD_CODE='" + drGraphical.PD_CODE + "' and PT_NO = '" & drGraphical.PT_NO & "' and DO_CODE='" & drGraphical.DO_CODE & "' and  VSC_SLNO='" & drGraphical.VSC_SLNO & "' "
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                sqlSelect = ""
                                ' Counts the detail rows still left on this header. A count of 0
                                ' means the item was its last detail row.
                                sqlSelect = "SELECT COUNT(*) countPR FROM PATPROCDREQDET WHERE PR_SLNO='" & dt.Rows(0).Item("pr_slno") & "'"
                                oleDbCmd.CommandText = (sqlSelect)
                                Dim BmcCount As Integer = oleDbCmd.ExecuteScalar
                                If BmcCount = 0 Then
                                    ' Even with no detail rows left, other exam rows of this
                                    ' patient, visit and doctor may still reference the header.
                                    ' The header is deleted only when none do.
                                    sql = "Select * from PatProcdReqExamdetl where pt_no='" + drGraphical.PT_NO + "' and vsc_slno='" + drGraphical.VSC_SLNO + "' and DO_CODE = '" + drGraphical.DO_CODE + "' and pr_slno='" & dt.Rows(0).Item("pr_slno") & "'"
                                    oleDbCmd.CommandText = (sql)
                                    dt1.Clear()
                                    dt1.Reset()
                                    Using oleDbReader = oleDbCmd.ExecuteReader
                                        dt1.Load(oleDbReader)
                                    End Using

                                    If dt1.Rows.Count = 0 Then
                                        sql = "DELETE FROM PATPROCDREQMST WHERE PR_SLNO='" & dt.Rows(0).Item("pr_slno") & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()
                                        ' With the header gone, the code looks for exam rows of
                                        ' this patient, doctor and visit that carry no PR_SLNO.
                                        ' Only when there are none does it go on to check the
                                        ' insurance side.
                                        Dim BldReqNo As String = " select INC_SLNO InsurSlno from PatProcdReqExamdetl "
                                        BldReqNo = BldReqNo & "where pt_no='" & drGraphical.PT_NO & "'  and do_code='" & drGraphical.DO_CODE & "' "
                                        BldReqNo = BldReqNo & " and vsc_slno='" & drGraphical.VSC_SLNO & "'  and pr_slno is null "
                                        oleDbCmd.CommandText = (BldReqNo)
                                        dt1.Clear()
                                        dt1.Reset()
                                        Using oleDbReader = oleDbCmd.ExecuteReader
                                            dt1.Load(oleDbReader)
                                        End Using
                                        If dt1.Rows.Count = 0 Then
                                            ' Checks whether any INSPROCREQMST header for this
                                            ' visit, patient and doctor still has detail rows. If
                                            ' none does, the visit's uncancelled insurance headers
                                            ' are deleted.
                                            sql = "Select MST.INC_SLNO from INSPROCREQMST MST, INSPROCREQDETL DTL"
                                            sql = sql & " WHERE INC_VSCSLNO      = '" + drGraphical.VSC_SLNO + "'"
                                            sql = sql & " AND MST.INC_SLNO=DTL.INC_SLNO"
                                            sql = sql & " AND pt_no              ='" + drGraphical.PT_NO + "'"
                                            sql = sql & " AND do_code            ='" + drGraphical.DO_CODE + "'"
                                            oleDbCmd.CommandText = (sql)
                                            dt1.Clear()
                                            dt1.Reset()
                                            Using oleDbReader = oleDbCmd.ExecuteReader
                                                dt1.Load(oleDbReader)
                                            End Using
                                            If dt1.Rows.Count = 0 Then
                                                ' Only headers with INS_CANCEL null or N are
                                                ' removed. Cancelled headers stay in place.
                                                sql = "DELETE FROM INSPROCREQMST WHERE INC_VSCSLNO = '" + drGraphical.VSC_SLNO + "' and pt_no='" + drGraphical.PT_NO + "' and do_code='" + drGraphical.DO_CODE + "' and nvl(INS_CANCEL,'N')='N'"
                                                oleDbCmd.CommandText = (sql)
                                                oleDbCmd.ExecuteNonQuery()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' No request joined to this item, so its exam rows, matched on
                            ' PD_CODE, PE_CODE, PO_CODE, patient, doctor and visit, are deleted
                            ' directly whatever their PR_SLNO or INC_SLNO holds.
                            sql = "DELETE FROM PatProcdReqExamdetl where PD_CODE='" + drGraphical.PD_CODE + "' and PT_NO = '" & drGraphical.PT_NO & "' and DO_CODE='" & drGraphical.DO_CODE & "' and  VSC_SLNO='" & drGraphical.VSC_SLNO & "' and PE_CODE='" & drGraphical.PE_CODE & "' and Po_CODE='" & drGraphical.PO_CODE & "'"
                            oleDbCmd.CommandText = (sql)
                            oleDbCmd.ExecuteNonQuery()
                        End If
                    ElseIf drGraphical.ApprovalRequired = "Y" And drGraphical.ApprChangeFromInsuarnce = "N" Or (drGraphical.ApprovalRequired = "N" And drGraphical.AppReqrequest = "C" And drGraphical.ApprChangeFromInsuarnce = "Y" And drGraphical.INC_SLNO <> "") Or _
                       (drGraphical.ApprovalRequired = "Y" And drGraphical.AppReqrequest = "Y" And drGraphical.ApprChangeFromInsuarnce = "Y" And drGraphical.INC_SLNO <> "") Then

                        ' This is the second cleanup branch: ApprovalRequired Y with
                        ' ApprChangeFromInsuarnce N, or the N/C/Y and Y/Y/Y cases that already
                        ' carry an INC_SLNO. It works on INSPROCREQMST, with INS_MARK playing the
                        ' role PAC_MARK plays above. Unlike the patient lookup, this join does not
                        ' filter on PE_CODE or PO_CODE.
                        sqlSelect = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PatProcdReqExamdetl.INS_MARK,'N') BILLED_CANCELLED ,INSPROCREQMST.INC_SLNO " & _
                       " FROM INSPROCREQdetl,INSPROCREQMST,PatProcdReqExamdetl " & _
                       " WHERE INSPROCREQMST.INC_SLNO=INSPROCREQdetl.INC_SLNO and INSPROCREQdetl.INC_SLNO=PatProcdReqExamdetl.INC_SLNO and  INSPROCREQdetl.pd_code = PatProcdReqExamdetl.pd_code and  INSPROCREQMST.PT_NO='" & drGraphical.PT_NO & "' and  INSPROCREQdetl.PD_CODE='" & drGraphical.PD_CODE & "' " & _
                       " AND INSPROCREQMST.INC_VSCSLNO = '" & drGraphical.VSC_SLNO & "' " & _
                       " AND LB_CODE='" & drGraphical.lb_CODE & "'"

                        oleDbCmd.CommandText = (sqlSelect)
                        dt.Clear()
                        dt.Reset()
                        Using oleDbReader = oleDbCmd.ExecuteReader
                            dt.Load(oleDbReader)
                        End Using
                        ' Same pattern as the patient side. For an unmarked request, the detail
                        ' and exam rows are deleted, then the header once no detail or exam row
                        ' refers to it.
                        If dt.Rows.Count > 0 Then
                            If dt.Rows(0).Item("BILLED_CANCELLED") = "N" Then
                                sql = "DELETE FROM INSPROCREQdetl WHERE INC_SLNO='" & dt.Rows(0).Item("Inc_Slno") & "' AND PD_CODE='" + drGraphical.PD_CODE + "'"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                sql = "DELETE FROM PatProcdReqExamdetl WHERE INC_SLNO='" & dt.Rows(0).Item("Inc_Slno") & "' AND PD_CODE='" + drGraphical.PD_CODE + "' and PT_NO = '" & drGraphical.PT_NO & "' and DO_CODE='" & drGraphical.DO_CODE & "' and  VSC_SLNO='" & drGraphical.VSC_SLNO & "'"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                sqlSelect = ""
                                ' A count of 0 means the item was the last detail row on this
                                ' insurance header.
                                sqlSelect = "SELECT COUNT(*) countPR FROM INSPROCREQdetl WHERE INC_SLNO='" & dt.Rows(0).Item("Inc_Slno") & "'"
                                oleDbCmd.CommandText = (sqlSelect)
                                Dim InsCount As Integer = oleDbCmd.ExecuteScalar
                                If InsCount = 0 Then
                                    ' Exam rows of this patient, visit and doctor that still point
                                    ' at the insurance header keep it alive.
                                    sql = "Select * from PatProcdReqExamdetl where pt_no='" + drGraphical.PT_NO + "' and vsc_slno='" + drGraphical.VSC_SLNO + "' and DO_CODE = '" + drGraphical.DO_CODE + "' and INC_SLNO='" & dt.Rows(0).Item("Inc_Slno") & "'"
                                    oleDbCmd.CommandText = (sql)
                                    dt1.Clear()
                                    dt1.Reset()
                                    Using oleDbReader = oleDbCmd.ExecuteReader
                                        dt1.Load(oleDbReader)
                                    End Using
                                    If dt1.Rows.Count = 0 Then
                                        sql = "DELETE FROM INSPROCREQMST WHERE INC_SLNO='" & dt.Rows(0).Item("Inc_Slno") & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()
                                        ' With the insurance header gone, the code looks for exam
                                        ' rows of the visit that carry no INC_SLNO. If there are
                                        ' none and no PATPROCDREQMST header with detail rows
                                        ' remains for the visit, this doctor's patient headers are
                                        ' removed too.
                                        Dim ProcReqNo As String = " select PR_SLNO PatPRSlno from PatProcdReqExamdetl "
                                        ProcReqNo = ProcReqNo & "where pt_no='" & drGraphical.PT_NO & "'  and do_code='" & drGraphical.DO_CODE & "' "
                                        ProcReqNo = ProcReqNo & " and vsc_slno='" & drGraphical.VSC_SLNO & "'  and inc_slno is null "
                                        oleDbCmd.CommandText = (ProcReqNo)
                                        dt1.Clear()
                                        dt1.Reset()
                                        Using oleDbReader = oleDbCmd.ExecuteReader
                                            dt1.Load(oleDbReader)
                                        End Using
                                        If dt1.Rows.Count = 0 Then
                                            sql = "Select MST.PR_SLNO from PATPROCDREQMST MST, PATPROCDREQDET DTL"
                                            sql = sql & " WHERE VISIT_SLNO      = '" + drGraphical.VSC_SLNO + "'"
                                            sql = sql & " AND MST.PR_SLNO=DTL.PR_SLNO"
                                            sql = sql & " AND pt_no              ='" + drGraphical.PT_NO + "'"
                                            sql = sql & " AND do_code            ='" + drGraphical.DO_CODE + "'"
                                            oleDbCmd.CommandText = (sql)
                                            dt1.Clear()
                                            dt1.Reset()
                                            Using oleDbReader = oleDbCmd.ExecuteReader
                                                dt1.Load(oleDbReader)
                                            End Using
                                            If dt1.Rows.Count = 0 Then
                                                ' The bmc_slno null filter keeps any patient header
                                                ' that carries a BMC_SLNO out of this delete.
                                                sql = "DELETE FROM PATPROCDREQMST WHERE  pt_no='" + drGraphical.PT_NO + "' and do_code='" + drGraphical.DO_CODE + "' and VISIT_SLNO = '" + drGraphical.VSC_SLNO + "'  and bmc_slno is null"
                                                oleDbCmd.CommandText = (sql)
                                                oleDbCmd.ExecuteNonQuery()
                                            End If
                                        End If
                                    End If
                                End If
                            End If
                        Else
                            ' Mirrors the patient side: with no joined insurance request, the
                            ' item's exam rows for its codes, patient, doctor and visit are
                            ' removed directly.
                            sql = "DELETE FROM PatProcdReqExamdetl where PD_CODE='" + drGraphical.PD_CODE + "' and PT_NO = '" & drGraphical.PT_NO & "' and DO_CODE='" & drGraphical.DO_CODE & "' and  VSC_SLNO='" & drGraphical.VSC_SLNO & "' and PE_CODE='" & drGraphical.PE_CODE & "' and Po_CODE='" & drGraphical.PO_CODE & "'"
                            oleDbCmd.CommandText = (sql)
                            oleDbCmd.ExecuteNonQuery()
                        End If
                    End If
                End If


            Next
            ' Second pass: rebuilds the request rows for each item. Items are split by the same
            ' flags as before but without the INC_SLNO test, so an N/C/Y item that already had an
            ' INC_SLNO is cleaned on the insurance side above and rebuilt on the patient side
            ' here.
            For Each drGraphical As GraphicalRadiologyDto In _invDtoList
                ' Patient-request path: ApprovalRequired N or empty with ApprChangeFromInsuarnce
                ' N, or the N/C/Y case. Items matching neither this nor the insurance condition
                ' below write nothing in this pass.
                If (drGraphical.ApprovalRequired = "N" Or drGraphical.ApprovalRequired = "") And drGraphical.ApprChangeFromInsuarnce = "N" Or _
                           (drGraphical.ApprovalRequired = "N" And drGraphical.AppReqrequest = "C" And drGraphical.ApprChangeFromInsuarnce = "Y") Then


                    ' Looks for an existing patient request for the item. Here the patient number
                    ' comes from the consultation rather than the item, with the other filters as
                    ' in the first pass.
                    sql = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PAC_MARK,'N') BILLED_CANCELLED ,PATPROCDREQMST.PR_SLNO,prn_qty,PatProcdReqExamdetl.bmc_slno " & _
                   " FROM PATPROCDREQDET,PATPROCDREQMST,PatProcdReqExamdetl " & _
                   " WHERE PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQDET.PR_SLNO=PatProcdReqExamdetl.PR_SLNO and  PATPROCDREQDET.pd_code = PatProcdReqExamdetl.pd_code" & _
                   " and  PATPROCDREQMST.PT_NO='" & _OpConsultDto.PatientNo & "' and  PATPROCDREQDET.PD_CODE='" & drGraphical.PD_CODE & "' " & _
                   " AND PATPROCDREQMST.VISIT_SLNO = '" & drGraphical.VSC_SLNO & "' " & _
                   " AND LB_CODE='" & drGraphical.lb_CODE & "'  and PE_CODE='" & drGraphical.PE_CODE & "' and Po_CODE='" & drGraphical.PO_CODE & "'"


                    oleDbCmd.CommandText = (sql)
                    dtPrReqData.Clear()
                    dtPrReqData.Reset()
                    Using oleDbReader = oleDbCmd.ExecuteReader
                        dtPrReqData.Load(oleDbReader)
                    End Using
                    ' A row found with mark N has the item added to the current request. A row
                    ' with any other mark leaves the item untouched, and nothing is written for
                    ' it. No row at all sends the item to the Else branch, which is where items
                    ' whose rows the first pass deleted end up.
                    If dtPrReqData.Rows.Count > 0 Then
                        If dtPrReqData.Rows(0).Item("BILLED_CANCELLED") = "N" Then
                            If drGraphical.PD_CODE <> "" Then
                                ' A new header is opened whenever LB_CODE differs from the last
                                ' header's, or for every FutureReq item. Because the list is
                                ' sorted by PD_CODE and not LB_CODE, items A (LB X), B (LB X), C
                                ' (LB Y) and D (LB X) produce three headers: X, then Y, then X
                                ' again.
                                If drGraphical.lb_CODE <> sOutCode Or drGraphical.FutureReq = "Y" Then
                                    ' gen_procd_req_slno is called with the visit's year and the
                                    ' head-office code. Its result becomes the new PR_SLNO.
                                    Dim ReqNo As String = " Select  gen_procd_req_slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                    oleDbCmd.CommandText = (ReqNo)

                                    sPrNo = oleDbCmd.ExecuteScalar & ""
                                    ' When the function returns nothing, the number falls back to
                                    ' the current year followed by 000001.
                                    If sPrNo = "" Then
                                        sPrNo = Date.Today.Year & "000001"
                                    End If


                                    ' Future requests also stamp PRD_ORDERED_DATE with sysdate,
                                    ' while ordinary requests leave it unset. Both forms take
                                    ' PRD_DATE from the item with its time of day, use the
                                    ' head-office outlet as ou_code, leave ip_no empty, and record
                                    ' CallFrom as the module.
                                    If drGraphical.FutureReq = "Y" Then
                                        sql = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE,PRD_ORDERED_DATE,PRC_MODULE)values("
                                        sql = sql & "'" & sPrNo & "',"
                                        sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                        sql = sql & "'" & drGraphical.DO_CODE & "',"
                                        sql = sql & "'" & drGraphical.PT_NO & "',"
                                        sql = sql & "'" & drGraphical.lb_CODE & "',"
                                        sql = sql & "'" & sHOOrdCode & "',"
                                        sql = sql & "'" & "" & "',"
                                        sql = sql & "'" & HttpContext.Current.Session("UserCode") & "','" & drGraphical.VSC_SLNO & "','" & HttpContext.Current.Session("HoCode") & "',"
                                        sql = sql & "sysdate,'" & drGraphical.CallFrom & "')"
                                    Else
                                        sql = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE,PRC_MODULE)values("
                                        sql = sql & "'" & sPrNo & "',"
                                        sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                        sql = sql & "'" & drGraphical.DO_CODE & "',"
                                        sql = sql & "'" & drGraphical.PT_NO & "',"
                                        sql = sql & "'" & drGraphical.lb_CODE & "',"
                                        sql = sql & "'" & sHOOrdCode & "',"
                                        sql = sql & "'" & "" & "',"
                                        sql = sql & "'" & HttpContext.Current.Session("UserCode") & "','" & drGraphical.VSC_SLNO & "','" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.CallFrom & "')"
                                    End If
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                End If
                                ' The detail quantity is the Quantity total for the PD_CODE across
                                ' the whole list, written once per code run or once per FutureReq
                                ' item. Two items of code A with quantities 1 and 2 therefore give
                                ' one PATPROCDREQDET row with pRN_QTY 3.
                                Tet = 0
                                Tet = _invDtoList.Where(Function(p) p.PD_CODE = drGraphical.PD_CODE).Select(Function(p) p.Quantity).Sum()
                                If drGraphical.PD_CODE <> sPD_CODE Or drGraphical.FutureReq = "Y" Then
                                    sql = "insert into PATPROCDREQDET(pR_SLNO,pd_CODE,pRN_QTY,PDC_MHCODE,PRN_ITEMSLNO,PRC_MODULE,us_code,PRD_ENTdate)values("
                                    sql = sql & "'" & sPrNo & "','" & drGraphical.PD_CODE & "'," & Tet & ",'" & HttpContext.Current.Session("HoCode") & "',"
                                    sql = sql & "" & drGraphical.ItemSlno & ",'" & drGraphical.CallFrom & "','" & HttpContext.Current.Session("UserCode") & "',sysdate)"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                End If

                                ' Every item gets its own exam row, even when it shares the header
                                ' and detail row with earlier items. Its PE_SLNO comes from
                                ' gen_PatProcdReqExamdetl_Slno, with the same year-based fallback
                                ' as the header number.
                                Dim sq1 As String
                                sq1 = " Select  gen_PatProcdReqExamdetl_Slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                oleDbCmd.CommandText = (sq1)

                                sOPNKEY = oleDbCmd.ExecuteScalar & ""
                                If sOPNKEY = "" Then
                                    sOPNKEY = Date.Today.Year & "000001"
                                End If


                                ' The free-text fields PE_REMARKS and Instructions have single
                                ' quotes doubled so they stay inside their SQL literals. On this
                                ' side vsd_date keeps only the date part of PRD_DATE, while
                                ' PEN_QTY takes the item's own pRN_QTY.
                                sql = "insert into  PatProcdReqExamdetl(PE_SLNO,PT_NO,VSC_SLNO,DO_CODE,PRC_CODE,PE_CODE,PO_CODE,PD_CODE,PR_SLNO,PE_REMARKS,"
                                sql = sql & "vsd_date,prc_DistinctPDCODE,SC_APPROVALREQ,PEN_QTY,PEC_instructions,PEC_Desc,PPC_LEFTRIGHT,PEC_MHCODE,pec_appreqrequest,PEC_INSURED,PEN_RATE,PEN_ORDER)values ("
                                sql = sql & "'" & sOPNKEY & "','" & drGraphical.PT_NO & "','" & drGraphical.VSC_SLNO & "','" & drGraphical.DO_CODE & "',"
                                sql = sql & "'" & drGraphical.PRC_CODE & "','" & drGraphical.PE_CODE & "','" & drGraphical.PO_CODE & "',"
                                sql = sql & "'" & drGraphical.PD_CODE & "','" & sPrNo & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "',"
                                sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                                sql = sql & "'" & drGraphical.PRC_DISTINCTPDCODE & "','" & drGraphical.ApprovalRequired & "'," & drGraphical.pRN_QTY & ",'" & (drGraphical.Instructions & "").Replace("'", "''") & "',"
                                sql = sql & "'" & drGraphical.PecDesc & "','" & drGraphical.direction & "','" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.AppReqrequest & "','" & drGraphical.sInsured & "'," & drGraphical.Rate & "," & drGraphical.Order & ")"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                ' Recording the outlet and code lets the next item reuse this
                                ' header and skip a duplicate detail row.
                                sOutCode = drGraphical.lb_CODE
                                sPD_CODE = drGraphical.PD_CODE
                            End If
                        End If
                    Else
                        ' Rebuild path for items with no existing request. Unlike the branch
                        ' above, FutureReq does not force a new header here; only a change of
                        ' LB_CODE does.
                        If drGraphical.PD_CODE <> "" Then
                            If drGraphical.lb_CODE <> sOutCode Then
                                Dim ReqNo As String = " Select  gen_procd_req_slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                oleDbCmd.CommandText = (ReqNo)

                                sPrNo = oleDbCmd.ExecuteScalar & ""
                                If sPrNo = "" Then
                                    sPrNo = Date.Today.Year & "000001"
                                End If
                                ' The header insert matches the one above, including the sysdate
                                ' PRD_ORDERED_DATE for future requests.
                                If drGraphical.FutureReq = "Y" Then
                                    sql = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE,PRD_ORDERED_DATE,PRC_MODULE)values("
                                    sql = sql & "'" & sPrNo & "',"
                                    sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                    sql = sql & "'" & drGraphical.DO_CODE & "',"
                                    sql = sql & "'" & drGraphical.PT_NO & "',"
                                    sql = sql & "'" & drGraphical.lb_CODE & "',"
                                    sql = sql & "'" & sHOOrdCode & "',"
                                    sql = sql & "'" & "" & "',"
                                    sql = sql & "'" & HttpContext.Current.Session("UserCode") & "',"
                                    sql = sql & "'" & drGraphical.VSC_SLNO & "',"
                                    sql = sql & "'" & HttpContext.Current.Session("HoCode") & "',"
                                    sql = sql & "sysdate,'" & drGraphical.CallFrom & "')"
                                Else
                                    sql = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE,PRC_MODULE)values("
                                    sql = sql & "'" & sPrNo & "',"
                                    sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                    sql = sql & "'" & drGraphical.DO_CODE & "',"
                                    sql = sql & "'" & drGraphical.PT_NO & "',"
                                    sql = sql & "'" & drGraphical.lb_CODE & "',"
                                    sql = sql & "'" & sHOOrdCode & "',"
                                    sql = sql & "'" & "" & "',"
                                    sql = sql & "'" & HttpContext.Current.Session("UserCode") & "',"
                                    sql = sql & "'" & drGraphical.VSC_SLNO & "',"
                                    sql = sql & "'" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.CallFrom & "')"
                                End If
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()

                            End If

                            ' Checks for exam rows of this item that already carry a BMC_SLNO,
                            ' matched on patient, visit, doctor and all four codes. When any
                            ' exist, a quantity-1 detail row is added to the current header. This
                            ' happens for each such item, not once per code.
                            Tet = 0
                            sqlSelect = "select * from PatProcdReqExamdetl where pt_no='" & drGraphical.PT_NO & "' and vsc_slno='" & drGraphical.VSC_SLNO & "' and do_code='" & drGraphical.DO_CODE & "' and PD_CODE='" & drGraphical.PD_CODE & "' and  bmc_slno is not null "
                            sqlSelect = sqlSelect & "and PE_CODE='" & drGraphical.PE_CODE & "'"
                            sqlSelect = sqlSelect & "and PO_CODE='" & drGraphical.PO_CODE & "'"
                            sqlSelect = sqlSelect & "and PRC_CODE='" & drGraphical.PRC_CODE & "'"
                            oleDbCmd.CommandText = (sqlSelect)
                            dt.Clear()
                            dt.Reset()
                            Using oleDbReader = oleDbCmd.ExecuteReader
                                dt.Load(oleDbReader)
                            End Using
                            If dt.Rows.Count > 0 Then
                                sql = "insert into PATPROCDREQDET(pR_SLNO,pd_CODE,pRN_QTY,PDC_MHCODE,PRN_ITEMSLNO,PRC_MODULE,us_code,PRD_ENTdate)values("
                                sql = sql & "'" & sPrNo & "','" & drGraphical.PD_CODE & "',1,'" & HttpContext.Current.Session("HoCode") & "'," & drGraphical.ItemSlno & ","
                                sql = sql & "'" & drGraphical.CallFrom & "','" & HttpContext.Current.Session("UserCode") & "',sysdate)"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                            Else
                                sql = "Select * from PATPROCDREQDET where pr_slno='" & sPrNo & "'"
                                oleDbCmd.CommandText = (sqlSelect)
                                dt.Clear()
                                dt.Reset()
                                Using oleDbReader = oleDbCmd.ExecuteReader
                                    dt.Load(oleDbReader)
                                End Using
                                If dt.Rows.Count > 0 Then
                                    sql = "update PATPROCDREQDET set prn_qty=prn_qty+" & drGraphical.pRN_QTY & " WHERE PR_SLNO='" & sPrNo & "' AND PD_CODE='" & drGraphical.PD_CODE & "'"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                    sql = "update PatProcdReqExamdetl set "
                                    sql = sql & "  PE_REMARKS='" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "', "
                                    sql = sql & "   PEC_instructions = '" & (drGraphical.Instructions & "").Replace("'", "''") & "' "
                                    sql = sql & "   WHERE "
                                    sql = sql & "   PR_SLNO ='" & sPrNo & "' "
                                    sql = sql & "   AND PD_CODE='" & drGraphical.PD_CODE & "' "
                                    sql = sql & "   AND PT_NO = '" & _OpConsultDto.PatientNo & "' "
                                    sql = sql & "   AND DO_CODE='" & _OpConsultDto.DoctorCode & "' "
                                    sql = sql & "   AND  VSC_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                Else
                                    ' Otherwise the list's Quantity total for the code is written,
                                    ' once per code run or for each FutureReq item, exactly as on
                                    ' the found-request path.
                                    Tet = 0
                                    Tet = _invDtoList.Where(Function(p) p.PD_CODE = drGraphical.PD_CODE).Select(Function(p) p.Quantity).Sum()
                                    If drGraphical.PD_CODE <> sPD_CODE Or drGraphical.FutureReq = "Y" Then
                                        sql = "insert into PATPROCDREQDET(pR_SLNO,pd_CODE,pRN_QTY,PDC_MHCODE,PRN_ITEMSLNO,PRC_MODULE,us_code,PRD_ENTdate)values("
                                        sql = sql & "'" & sPrNo & "','" & drGraphical.PD_CODE & "'," & Tet & ",'" & HttpContext.Current.Session("HoCode") & "',"
                                        sql = sql & "" & drGraphical.ItemSlno & ",'" & drGraphical.CallFrom & "','" & HttpContext.Current.Session("UserCode") & "',sysdate" & " )"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()
                                    End If
                                End If
                            End If


                            ' The exam row is inserted on every path of this branch and tied to
                            ' the current sPrNo, so it follows whatever header the item was
                            ' attached to.
                            Dim sq1 As String
                            sq1 = " Select  gen_PatProcdReqExamdetl_Slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                            oleDbCmd.CommandText = (sq1)

                            sOPNKEY = oleDbCmd.ExecuteScalar & ""
                            If sOPNKEY = "" Then
                                sOPNKEY = Date.Today.Year & "000001"
                            End If


                            sql = "insert into  PatProcdReqExamdetl(PE_SLNO,PT_NO,VSC_SLNO,DO_CODE,PRC_CODE,PE_CODE,PO_CODE,PD_CODE,PR_SLNO,PE_REMARKS,vsd_date,"
                            sql = sql & "prc_DistinctPDCODE,SC_APPROVALREQ,PEN_QTY,PEC_instructions,PEC_Desc,PPC_LEFTRIGHT,PEC_MHCODE,pec_appreqrequest,PEC_INSURED,PEN_RATE,PEN_ORDER)values ("
                            sql = sql & "'" & sOPNKEY & "','" & drGraphical.PT_NO & "','" & drGraphical.VSC_SLNO & "','" & drGraphical.DO_CODE & "',"
                            sql = sql & "'" & drGraphical.PRC_CODE & "','" & drGraphical.PE_CODE & "','" & drGraphical.PO_CODE & "',"
                            sql = sql & "'" & drGraphical.PD_CODE & "','" & sPrNo & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "',"
                            sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                            sql = sql & "'" & drGraphical.PRC_DISTINCTPDCODE & "','" & drGraphical.ApprovalRequired & "'," & drGraphical.pRN_QTY & ",'" & (drGraphical.Instructions & "").Replace("'", "''") & "',"
                            sql = sql & "'" & drGraphical.PecDesc & "','" & drGraphical.direction & "','" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.AppReqrequest & "','" & drGraphical.sInsured & "'," & drGraphical.Rate & "," & drGraphical.Order & ")"
                            oleDbCmd.CommandText = (sql)
                            oleDbCmd.ExecuteNonQuery()
                            ' Both trackers are updated after the exam row so the next item can
                            ' share this header and avoid a second detail row for the same code.
                            sOutCode = drGraphical.lb_CODE
                            sPD_CODE = drGraphical.PD_CODE
                        End If
                    End If

                ElseIf drGraphical.ApprovalRequired = "Y" And drGraphical.ApprChangeFromInsuarnce = "N" Or (drGraphical.ApprovalRequired = "Y" And drGraphical.AppReqrequest = "Y" And drGraphical.ApprChangeFromInsuarnce = "Y") Then

                    ' Insurance-request path: ApprovalRequired Y with ApprChangeFromInsuarnce N,
                    ' or Y/Y/Y. The lookup joins INSPROCREQMST, its detail rows and exam rows,
                    ' uses INS_MARK as the mark, and here also filters on PE_CODE and PO_CODE.
                    sql = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PatProcdReqExamdetl.INS_MARK,'N') BILLED_CANCELLED ,INSPROCREQMST.INC_SLNO,prn_qty " & _
                   " FROM INSPROCREQdetl,INSPROCREQMST,PatProcdReqExamdetl  " & _
                   " WHERE INSPROCREQMST.INC_SLNO=INSPROCREQdetl.INC_SLNO and INSPROCREQdetl.INC_SLNO=PatProcdReqExamdetl.INC_SLNO and  INSPROCREQdetl.pd_code = PatProcdReqExamdetl.pd_code and INSPROCREQMST.PT_NO='" & _OpConsultDto.PatientNo & "' and" & _
                   "  INSPROCREQdetl.PD_CODE='" & drGraphical.PD_CODE & "'  AND INSPROCREQMST.INC_VSCSLNO ='" & drGraphical.VSC_SLNO & "'  " & _
                   " AND LB_CODE='" & drGraphical.lb_CODE & "'   and PE_CODE='" & drGraphical.PE_CODE & "' and Po_CODE='" & drGraphical.PO_CODE & "'"
                    oleDbCmd.CommandText = (sql)
                    dtInsReqData.Clear()
                    dtInsReqData.Reset()
                    Using oleDbReader = oleDbCmd.ExecuteReader
                        dtInsReqData.Load(oleDbReader)
                    End Using
                    ' Same three outcomes as the patient path. A row with mark N extends the
                    ' request, a marked row leaves the item alone, and no row sends the item to
                    ' the Else branch.
                    If dtInsReqData.Rows.Count > 0 Then
                        If dtInsReqData.Rows(0).Item("BILLED_CANCELLED") = "N" Then
                            If drGraphical.PD_CODE <> "" Then
                                ' A new insurance number is generated before it is known whether
                                ' an open header can be reused. If one is found, that header's
                                ' number replaces the generated one.
                                If drGraphical.lb_CODE <> sInsOutCode Or drGraphical.FutureReq = "Y" Then
                                    sFutureReqNo = ""
                                    sFutureInvReqNo = ""
                                    Dim ReqNo As String = " Select  gen_ins_proc_req_slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                    oleDbCmd.CommandText = (ReqNo)
                                    sInsNo = oleDbCmd.ExecuteScalar & ""
                                    If sInsNo = "" Then
                                        sInsNo = Date.Today.Year & "000001"
                                    End If

                                    ' Future requests look for the newest open header of this
                                    ' doctor, visit and patient that has an ordered date and an
                                    ' INS_DATE within the same calendar day as the item's
                                    ' PRD_DATE, from 00:00:00 to 23:59:59.
                                    If drGraphical.FutureReq = "Y" Then
                                        sql = "select max(inc_slno) from insprocreqmst "
                                        sql = sql & "  where "
                                        sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                                        sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                                        sql = sql & " and pt_no='" & _VisitDto.PatientNo & "' "
                                        sql = sql & " and ind_ordered_date is not null "
                                        sql = sql & " and INS_CANCEL is null"
                                        ' In Oracle a null INC_CLOSE fails a NOT IN test. Only
                                        ' headers whose INC_CLOSE is set to something other than
                                        ' Y, S or R count as open, and headers inserted here get
                                        ' N, so they qualify.
                                        sql = sql & " and INC_CLOSE not in('Y','S','R')"
                                        sql = sql & " AND INS_DATE between TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                        sql = sql & " AND TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                                        oleDbCmd.CommandText = (sql)
                                        sFutureReqNo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                                        If IsDBNull(sFutureReqNo) Or sFutureReqNo = "" Then
                                            ' With no open header on that day, a new one is
                                            ' inserted: INC_CLOSE and INS_PRIORITY N, VSC_SLNO
                                            ' from the visit's VisitSlNoUnique, INC_VSCSLNO from
                                            ' the item, and IND_ORDERED_DATE set to the visit
                                            ' date, which is the column later future lookups test.
                                            sql = "INSERT INTO INSPROCREQMST (INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, VSC_SLNO,INC_CLOSE,INS_PRIORITY,US_CODE,INC_MHCODE,IND_ORDERED_DATE,INC_VSCSLNO"
                                            sql = sql & ")VALUES ('" & sInsNo & "','" & drGraphical.INS_SLNO & "','" & drGraphical.PT_NO & "', "
                                            sql = sql & " TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                            sql = sql & "'" & drGraphical.lb_CODE & "','" & drGraphical.DO_CODE & "','" & _VisitDto.VisitSlNoUnique & "',"
                                            sql = sql & "'N','N','" & HttpContext.Current.Session("usercode") & "','" & HttpContext.Current.Session("HoCode") & "',TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & drGraphical.VSC_SLNO & "')"
                                            oleDbCmd.CommandText = (sql)
                                            oleDbCmd.ExecuteNonQuery()

                                        Else
                                            ' Reusing the found header keeps one open insurance
                                            ' request per day for future items instead of one per
                                            ' item.
                                            sInsNo = sFutureReqNo
                                        End If

                                    Else
                                        ' Non-future requests reuse the newest open header that
                                        ' has no ordered date, from any day.
                                        sql = "select max(inc_slno) from insprocreqmst "
                                        sql = sql & "  where "
                                        sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                                        sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                                        sql = sql & " and pt_no='" & _VisitDto.PatientNo & "'  "
                                        sql = sql & " and ind_ordered_date is null "
                                        sql = sql & " and INS_CANCEL is null"
                                        sql = sql & " and INC_CLOSE not in('Y','S','R')"
                                        oleDbCmd.CommandText = (sql)
                                        sFutureInvReqNo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                                        If IsDBNull(sFutureInvReqNo) Or sFutureInvReqNo = "" Then
                                            ' New non-future headers leave IND_ORDERED_DATE null,
                                            ' so future and non-future requests never share a
                                            ' header.
                                            sql = "INSERT INTO INSPROCREQMST (INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, VSC_SLNO,INC_CLOSE,INS_PRIORITY,US_CODE,INC_MHCODE,INC_VSCSLNO"
                                            sql = sql & ")VALUES ('" & sInsNo & "','" & drGraphical.INS_SLNO & "','" & drGraphical.PT_NO & "', "
                                            sql = sql & " TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                            sql = sql & "'" & drGraphical.lb_CODE & "','" & drGraphical.DO_CODE & "','" & _VisitDto.VisitSlNoUnique & "',"
                                            sql = sql & "'N','N','" & HttpContext.Current.Session("usercode") & "','" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.VSC_SLNO & "')"
                                            oleDbCmd.CommandText = (sql)
                                            oleDbCmd.ExecuteNonQuery()

                                        Else
                                            sInsNo = sFutureInvReqNo
                                        End If
                                    End If
                                End If
                                Tet = 0
                                For Each drSamePd As GraphicalRadiologyDto In _invDtoList
                                    If drSamePd.PD_CODE = drGraphical.PD_CODE Then
                                        Tet = Tet + 1
                                    End If
                                Next
                                ' Once per code run, or for each FutureReq item, the detail row
                                ' for this header, code and head office is deleted and inserted
                                ' again, so at most one such row exists. Its quantity is the
                                ' current item's pRN_QTY rather than a list total.
                                If drGraphical.PD_CODE <> sPD_CODE Or drGraphical.FutureReq = "Y" Then
                                    sql = " delete from insprocreqdetl where INC_SLNO  = '" & sInsNo & "' AND Pd_code='" & drGraphical.PD_CODE & "' AND IDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteScalar()
                                    sql = "insert into INSPROCREQDETL(INC_SLNO,pd_CODE,pRN_QTY,LB_CODE,remarks,IDC_MHCODE,PRN_ITEMSLNO)values('" & sInsNo & "','" & drGraphical.PD_CODE & "'," & drGraphical.pRN_QTY & ",'" & drGraphical.lb_CODE & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "','" & HttpContext.Current.Session("HoCode") & "' ," & drGraphical.ItemSlno & ")"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()

                                End If


                                ' Each item still gets its own exam row, linked through INC_SLNO
                                ' instead of PR_SLNO. On this side vsd_date keeps the time of day.
                                Dim sq1 As String
                                sq1 = " Select  gen_PatProcdReqExamdetl_Slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                oleDbCmd.CommandText = (sq1)

                                sOPNKEY = oleDbCmd.ExecuteScalar & ""
                                If sOPNKEY = "" Then
                                    sOPNKEY = Date.Today.Year & "000001"
                                End If


                                sql = "insert into  PatProcdReqExamdetl(PE_SLNO,PT_NO,VSC_SLNO,DO_CODE,PRC_CODE,PE_CODE,PO_CODE,PD_CODE,INC_SLNO,PE_REMARKS,vsd_date,"
                                sql = sql & "prc_DistinctPDCODE,SC_APPROVALREQ,PEN_QTY,PEC_instructions,PEC_Desc,PPC_LEFTRIGHT,PEC_MHCODE,pec_appreqrequest,PEC_INSURED,PEN_RATE,PEN_ORDER)values ("
                                sql = sql & "'" & sOPNKEY & "','" & drGraphical.PT_NO & "','" & drGraphical.VSC_SLNO & "','" & drGraphical.DO_CODE & "',"
                                sql = sql & "'" & drGraphical.PRC_CODE & "','" & drGraphical.PE_CODE & "','" & drGraphical.PO_CODE & "',"
                                sql = sql & "'" & drGraphical.PD_CODE & "','" & sInsNo & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "',"
                                sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                sql = sql & "'" & drGraphical.PRC_DISTINCTPDCODE & "','" & drGraphical.ApprovalRequired & "'," & drGraphical.pRN_QTY & ",'" & (drGraphical.Instructions & "").Replace("'", "''") & "',"
                                sql = sql & "'" & drGraphical.PecDesc & "','" & drGraphical.direction & "','" & HttpContext.Current.Session("HoCode") & "',"
                                sql = sql & "'" & drGraphical.AppReqrequest & "','" & drGraphical.sInsured & "'," & drGraphical.Rate & "," & drGraphical.Order & ")"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                                ' The insurance outlet is tracked separately from sOutCode, so
                                ' patient items and insurance items never decide each other's
                                ' header changes.
                                sInsOutCode = drGraphical.lb_CODE
                                sPD_CODE = drGraphical.PD_CODE
                            End If
                        End If
                    Else
                        ' Insurance rebuild for items with no existing request. Here FutureReq
                        ' does force a new header, as on the found-row path.
                        If drGraphical.PD_CODE <> "" Then
                            If drGraphical.lb_CODE <> sInsOutCode Or drGraphical.FutureReq = "Y" Then
                                Dim ReqNo As String = " Select  gen_ins_proc_req_slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                                oleDbCmd.CommandText = (ReqNo)
                                sInsNo = oleDbCmd.ExecuteScalar & ""
                                If sInsNo = "" Then
                                    sInsNo = Date.Today.Year & "000001"
                                End If
                                sFutureReqNo = ""
                                sFutureInvReqNo = ""
                                ' Same open-header search and insert as above: a same-day header
                                ' with an ordered date for future items, or any header without an
                                ' ordered date otherwise.
                                If drGraphical.FutureReq = "Y" Then
                                    sql = "select max(inc_slno) from insprocreqmst "
                                    sql = sql & "  where "
                                    sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                                    sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    sql = sql & " and pt_no='" & _VisitDto.PatientNo & "' "
                                    sql = sql & " and ind_ordered_date is not null "
                                    sql = sql & " and INS_CANCEL is null"
                                    sql = sql & " and INC_CLOSE not in('Y','S','R')"
                                    sql = sql & " AND INS_DATE between TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                    sql = sql & " AND TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                                    oleDbCmd.CommandText = (sql)
                                    sFutureReqNo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                                    If IsDBNull(sFutureReqNo) Or sFutureReqNo = "" Then
                                        sql = "INSERT INTO INSPROCREQMST (INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, VSC_SLNO,INC_CLOSE,INS_PRIORITY,US_CODE,INC_MHCODE,IND_ORDERED_DATE,INC_VSCSLNO"
                                        sql = sql & " )VALUES ('" & sInsNo & "','" & drGraphical.INS_SLNO & "','" & drGraphical.PT_NO & "', "
                                        sql = sql & " TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                        sql = sql & "'" & drGraphical.lb_CODE & "','" & drGraphical.DO_CODE & "','" & _VisitDto.VisitSlNoUnique & "',"
                                        sql = sql & "'N','N','" & HttpContext.Current.Session("usercode") & "','" & HttpContext.Current.Session("HoCode") & "',TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & drGraphical.VSC_SLNO & "')"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                    Else
                                        sInsNo = sFutureReqNo
                                    End If

                                Else
                                    sql = "select max(inc_slno) from insprocreqmst "
                                    sql = sql & "  where "
                                    sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                                    sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    sql = sql & " and pt_no='" & _VisitDto.PatientNo & "'  "
                                    sql = sql & " and ind_ordered_date is null "
                                    sql = sql & " and INS_CANCEL is null"
                                    sql = sql & " and INC_CLOSE not in('Y','S','R')"
                                    oleDbCmd.CommandText = (sql)
                                    sFutureInvReqNo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                                    If IsDBNull(sFutureInvReqNo) Or sFutureInvReqNo = "" Then
                                        sql = "INSERT INTO INSPROCREQMST (INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, VSC_SLNO,INC_CLOSE,INS_PRIORITY,US_CODE,INC_MHCODE,INC_VSCSLNO"
                                        sql = sql & " )VALUES ('" & sInsNo & "','" & drGraphical.INS_SLNO & "','" & drGraphical.PT_NO & "', "
                                        sql = sql & " TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                                        sql = sql & "'" & drGraphical.lb_CODE & "','" & drGraphical.DO_CODE & "','" & _VisitDto.VisitSlNoUnique & "',"
                                        sql = sql & "'N','N','" & HttpContext.Current.Session("usercode") & "','" & HttpContext.Current.Session("HoCode") & "','" & drGraphical.VSC_SLNO & "')"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                    Else
                                        sInsNo = sFutureInvReqNo
                                    End If


                                End If

                            End If
                            ' Exam rows that already carry a BMC_SLNO lead to a quantity-1 detail
                            ' row. It is written by delete-then-insert, so repeated items of the
                            ' code leave a single row.
                            Tet = 0
                            sqlSelect = "select * from PatProcdReqExamdetl where pt_no='" & drGraphical.PT_NO & "' and vsc_slno='" & drGraphical.VSC_SLNO & "' and do_code='" & drGraphical.DO_CODE & "' and PD_CODE='" & drGraphical.PD_CODE & "' and  bmc_slno is not null "
                            sqlSelect = sqlSelect & "and PE_CODE='" & drGraphical.PE_CODE & "'"
                            sqlSelect = sqlSelect & "and PO_CODE='" & drGraphical.PO_CODE & "'"
                            sqlSelect = sqlSelect & "and PRC_CODE='" & drGraphical.PRC_CODE & "'"
                            oleDbCmd.CommandText = (sqlSelect)
                            dt.Clear()
                            dt.Reset()
                            Using oleDbReader = oleDbCmd.ExecuteReader
                                dt.Load(oleDbReader)
                            End Using
                            If dt.Rows.Count > 0 Then
                                sql = " delete from insprocreqdetl where INC_SLNO  = '" & sInsNo & "' AND Pd_code='" & drGraphical.PD_CODE & "' AND IDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteScalar()
                                sql = "insert into INSPROCREQDETL(INC_SLNO,pd_CODE,pRN_QTY,LB_CODE,remarks,IDC_MHCODE,PRN_ITEMSLNO)values('" & sInsNo & "','" & drGraphical.PD_CODE & "',1,'" & drGraphical.lb_CODE & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "','" & HttpContext.Current.Session("HoCode") & "'," & drGraphical.ItemSlno & " )"
                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                            Else
                                sql = "Select * from INSPROCREQDETL where INC_SLNO='" & sInsNo & "'"
                                oleDbCmd.CommandText = (sqlSelect)
                                dt.Clear()
                                dt.Reset()
                                Using oleDbReader = oleDbCmd.ExecuteReader
                                    dt.Load(oleDbReader)
                                End Using
                                If dt.Rows.Count > 0 Then
                                    sql = "update INSPROCREQDETL set prn_qty=prn_qty+" & drGraphical.pRN_QTY & " WHERE INC_SLNO='" & sInsNo & "' AND PD_CODE='" & drGraphical.PD_CODE & "'"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                    sql = "update PatProcdReqExamdetl set "
                                    sql = sql & "  PE_REMARKS='" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "', "
                                    sql = sql & "   PEC_instructions = '" & (drGraphical.Instructions & "").Replace("'", "''") & "' "
                                    sql = sql & "   WHERE "
                                    sql = sql & "   INC_SLNO ='" & sInsNo & "' "
                                    sql = sql & "   AND PD_CODE='" & drGraphical.PD_CODE & "' "
                                    sql = sql & "   AND PT_NO = '" & _OpConsultDto.PatientNo & "' "
                                    sql = sql & "   AND DO_CODE='" & _OpConsultDto.DoctorCode & "' "
                                    sql = sql & "   AND  VSC_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                Else
                                    ' Otherwise the list's Quantity total for the code replaces
                                    ' any existing detail row, once per code run or per FutureReq
                                    ' item.
                                    Tet = 0
                                    Tet = _invDtoList.Where(Function(p) p.PD_CODE = drGraphical.PD_CODE).Select(Function(p) p.Quantity).Sum()
                                    If drGraphical.PD_CODE <> sPD_CODE Or drGraphical.FutureReq = "Y" Then
                                        sql = " delete from insprocreqdetl where INC_SLNO  = '" & sInsNo & "' AND Pd_code='" & drGraphical.PD_CODE & "' AND IDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "' "
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteScalar()
                                        sql = "insert into INSPROCREQDETL(INC_SLNO,pd_CODE,pRN_QTY,LB_CODE,remarks,IDC_MHCODE,PRN_ITEMSLNO)values('" & sInsNo & "','" & drGraphical.PD_CODE & "'," & Tet & ",'" & drGraphical.lb_CODE & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "','" & HttpContext.Current.Session("HoCode") & "'," & drGraphical.ItemSlno & " )"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                    End If
                                End If
                            End If

                            ' Final exam row for the item under the current insurance header, with
                            ' a new PE_SLNO and the same year-based fallback.
                            sql = " Select  gen_PatProcdReqExamdetl_Slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                            oleDbCmd.CommandText = (sql)
                            sOPNKEY = oleDbCmd.ExecuteScalar & ""
                            If sOPNKEY = "" Then
                                sOPNKEY = Date.Today.Year & "000001"
                            End If
                            sql = "insert into  PatProcdReqExamdetl(PE_SLNO,PT_NO,VSC_SLNO,DO_CODE,PRC_CODE,PE_CODE,PO_CODE,PD_CODE,INC_SLNO,PE_REMARKS,vsd_date,"
                            sql = sql & "prc_DistinctPDCODE,SC_APPROVALREQ,PEN_QTY,PEC_instructions,PEC_Desc,PPC_LEFTRIGHT,PEC_MHCODE,pec_appreqrequest,PEC_INSURED,PEN_RATE,PEN_ORDER)values ("
                            sql = sql & "'" & sOPNKEY & "','" & drGraphical.PT_NO & "','" & drGraphical.VSC_SLNO & "','" & drGraphical.DO_CODE & "',"
                            sql = sql & "'" & drGraphical.PRC_CODE & "','" & drGraphical.PE_CODE & "','" & drGraphical.PO_CODE & "',"
                            sql = sql & "'" & drGraphical.PD_CODE & "','" & sInsNo & "','" & (drGraphical.PE_REMARKS & "").Replace("'", "''") & "',"
                            sql = sql & "TO_DATE('" & drGraphical.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                            sql = sql & "'" & drGraphical.PRC_DISTINCTPDCODE & "','" & drGraphical.ApprovalRequired & "'," & drGraphical.pRN_QTY & ",'" & (drGraphical.Instructions & "").Replace("'", "''") & "',"
                            sql = sql & "'" & drGraphical.PecDesc & "','" & drGraphical.direction & "','" & HttpContext.Current.Session("HoCode") & "',"
                            sql = sql & "'" & drGraphical.AppReqrequest & "','" & drGraphical.sInsured & "'," & drGraphical.Rate & "," & drGraphical.Order & ")"
                            oleDbCmd.CommandText = (sql)
                            oleDbCmd.ExecuteNonQuery()
                            ' Updating both trackers lets the next item of the same outlet and
                            ' code reuse this header and detail row.
                            sInsOutCode = drGraphical.lb_CODE
                            sPD_CODE = drGraphical.PD_CODE
                        End If
                    End If
                End If


            Next
            ' The third stage runs only when the caller sends the request and the visit has an
            ' insurance number. It compares the visit's insurance-scheme total with the card's OP
            ' limit. Over the limit, unbilled items move to insurance requests; otherwise
            ' approval-required items move back to patient requests.
            If bSendRequest AndAlso _VisitDto.InsuranceNo <> "" Then
                Dim sMandProcGetSavedV2 As String = ""
                Dim sMandProcGetDeletedV2 As String = ""
                Dim sMandProcPackCancel As String = ""
                Dim sCardMaxLimit As String = ""
                Dim sTempInvDTo As String = ""
                Dim dtReqMst As New DataTable
                Dim dtData As New DataTable
                Dim dtSavedData As New DataTable
                Dim dtDentalNew As New DataTable
                Dim dtCardDto As New InsuranceDto
                Dim _insuranceDAL As New InsuranceDAL
                Dim _investigationDAL As New InvestigationDAL
                Dim dtTempData As New DataTable
                Dim dtSavedDataInsAppReq As New DataTable
                Dim dtDentalApprOffliine As New DataTable
                Dim _DentalOrderingDAL As New DentalOrderingDAL
                Dim sSchemeCode As String = ""

                ' bAuthorized is passed to GetDentalOrder as True.
                Dim bAuthorized As Boolean = True
                dtData = _investigationDAL.LoadInvestigations(_OpConsultDto.OpnKey, 0, _OpConsultDto.DoctorCode, _sqlCon, _oleDbTrans, "")
                If dtData.Rows.Count > 0 Then 'Getting Ins Value
                    ' Compute returns DBNull when no row matches. Appending an empty string and
                    ' then calling Val turns that into 0, so a missing source adds nothing to the
                    ' total.
                    sMandProcGetSavedV2 = Val(dtData.Compute("sum(Value)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                End If

                dtSavedData = GetSavedData(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitDate, _sqlCon, _oleDbTrans)
                If dtSavedData.Rows.Count > 0 Then 'Getting Ins and Offline Value
                    sMandProcGetDeletedV2 = Val(dtSavedData.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                End If

                sSchemeCode = _VisitDto.SchemeCode
                dtDentalNew = _DentalOrderingDAL.GetDentalOrder(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, sSchemeCode, bAuthorized, _sqlCon, _oleDbTrans)
                If dtDentalNew.Rows.Count > 0 Then 'Dental
                    sMandProcPackCancel = Val(dtDentalNew.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                End If

                ' The three partial sums are added as numbers and stored back as a string. For
                ' example, 400, 250 and 0 give 650.
                sMandProcGetSavedV2 = Val(sMandProcGetSavedV2) + Val(sMandProcGetDeletedV2) + Val(sMandProcPackCancel)

                'Get Ins App Required
                dtCardDto = _insuranceDAL.GetInsurancesByInsSlNo(_VisitDto.InsuranceNo)
                ' sCardMaxLimit stays empty when no card is returned or when its MaxLimit_OP is
                ' DBNull.
                If Not IsNothing(dtCardDto) Then
                    sCardMaxLimit = IIf(IsDBNull(dtCardDto.MaxLimit_OP) = False, dtCardDto.MaxLimit_OP, "")
                End If


                ' The over-limit case needs a non-empty, positive limit below the total. Limit
                ' 1000 with total 1200 enters it; limit 1500 with total 1200, limit 0, or no limit
                ' takes the Else branch. CDbl runs only after the emptiness check because AndAlso
                ' short-circuits.
                If sCardMaxLimit <> "" AndAlso CDbl(sCardMaxLimit) < CDbl(sMandProcGetSavedV2) AndAlso CDbl(sCardMaxLimit) > 0 Then
                    ' Collects this visit's patient request headers that have no BMC_SLNO and are
                    ' not cancelled. Their dates are formatted as text for reuse in the TO_DATE
                    ' masks below.
                    sql = " SELECT PR_SLNO,to_char(PRD_DATE,'dd/MM/yyyy') PRD_DATE,to_char(PRD_ORDERED_DATE,'dd/MM/yyyy hh24:mi:ss') PRD_ORDERED_DATE "
                    sql = sql & "             FROM patprocdreqmst"
                    sql = sql & "             WHERE PT_NO   = '" & _OpConsultDto.PatientNo & "'"
                    sql = sql & "             AND VISIT_SLNO     = '" & _OpConsultDto.VisitSlNo & "'"
                    sql = sql & "             AND BMC_SLNO      IS NULL"
                    sql = sql & "             AND prc_cancel    IS NULL"

                    oleDbCmd.CommandText = (sql)

                    Using oleDbReader = oleDbCmd.ExecuteReader
                        dtReqMst.Load(oleDbReader)
                    End Using
                    If dtReqMst.Rows.Count > 0 Then
                        For Each drDtDentalNew As DataRow In dtReqMst.Rows

                            ' For each such header, looks for an open insurance header of this
                            ' doctor, visit and patient dated the same day. sTempInvDTo holds its
                            ' number, or stays empty when none exists.
                            sql = "select MAX(inc_slno) from insprocreqmst "
                            sql = sql & "  where "
                            sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                            sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                            sql = sql & " and pt_no='" & _VisitDto.PatientNo & "' "
                            sql = sql & " and INS_CANCEL is null"
                            sql = sql & " and INC_CLOSE not in('Y','S','R')"
                            sql = sql & " AND INS_DATE between TO_DATE('" & drDtDentalNew("PRD_DATE") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            sql = sql & " AND TO_DATE('" & drDtDentalNew("PRD_DATE") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "

                            oleDbCmd.CommandText = (sql)
                            sTempInvDTo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                            If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then

                                ' The new insurance number uses the current year from SYSDATE
                                ' rather than the visit year used in the second pass.
                                sql = " Select  NVL(gen_ins_proc_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & HttpContext.Current.Session("hoCode") & "'),0) from dual"
                                oleDbCmd.CommandText = (sql)

                                sInsNo = oleDbCmd.ExecuteScalar & ""

                                If sInsNo = "" Then
                                    sInsNo = Date.Today.Year & "000001"
                                End If

                                ' The new header takes the patient header's day as INS_DATE, its
                                ' ordered date when present (NULL otherwise), the visit's
                                ' insurance number as INS_SLNO, and the consultation's
                                ' eAuthFileName with quotes doubled.
                                sql = " insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, INS_PRIORITY, VSC_SLNO,US_CODE,INC_CLOSE,INC_MHCODE,IND_ORDERED_DATE,INC_VSCSLNO,INC_eAuthFileName) "
                                sql = sql & "values( "
                                sql = sql & " '" & sInsNo & "',"

                                sql = sql & " '" & _VisitDto.InsuranceNo & "',"
                                sql = sql & " '" & _OpConsultDto.PatientNo & "',"
                                sql = sql & "  to_date('" & drDtDentalNew("PRD_DATE") & "','dd/MM/yyyy'),"
                                sql = sql & " '" & sHOOrdCode & "',"
                                sql = sql & " '" & _OpConsultDto.DoctorCode & "',"
                                sql = sql & " 'N',"
                                sql = sql & " '" & _VisitDto.VisitSlNoUnique & "',"
                                sql = sql & " '" & HttpContext.Current.Session("usercode") & "','N','" & HttpContext.Current.Session("hoCode") & "',"
                                If Not IsDBNull(drDtDentalNew("PRD_ORDERED_DATE")) Then
                                    sql = sql & "  to_date('" & drDtDentalNew("PRD_ORDERED_DATE") & "','dd/MM/yyyy hh24:mi:ss'),"
                                Else
                                    sql = sql & "  NULL,"
                                End If
                                sql = sql & " '" & _OpConsultDto.VisitSlNo & "','" & (_OpConsultDto.eAuthFileName & "").Replace("'", "''") & "'"
                                sql = sql & " )"

                                oleDbCmd.CommandText = (sql)
                                oleDbCmd.ExecuteNonQuery()
                            End If

                            ' Builds the list of items to move: unbilled insurance-scheme
                            ' investigations whose approval is NotApproved or NotRequired and that
                            ' were not approval requests, the matching saved rows, and the dental
                            ' rows. Renaming columns to Pd_Code and SC_CODE lets DataTable.Merge,
                            ' which matches columns by name, line the sources up.
                            If dtData.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").Length > 0 Then
                                dtTempData = dtData.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").CopyToDataTable
                                dtTempData.Columns(0).ColumnName = "Pd_Code"
                            End If
                            If dtSavedData.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").Length > 0 Then
                                dtSavedDataInsAppReq = dtSavedData.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").CopyToDataTable
                            End If

                            'Dental
                            If dtDentalNew.Select("Scheme='I' and Billed='N' and poc_appreqrequest='N'").Length > 0 Then
                                dtDentalApprOffliine = dtDentalNew.Select("Scheme='I' and Billed='N' and poc_appreqrequest='N'").CopyToDataTable
                                dtDentalApprOffliine.Columns("PdCode").ColumnName = "Pd_Code"
                                dtDentalApprOffliine.Columns("SchemeCode").ColumnName = "SC_CODE"
                            End If

                            dtTempData.Merge(dtSavedDataInsAppReq)
                            dtTempData.Merge(dtDentalApprOffliine)

                            ' For each candidate code, an unbilled, unmarked, unrejected detail
                            ' row on the current patient header decides whether it moves. Codes
                            ' not found on this header are skipped.
                            For Each drTempData As DataRow In dtTempData.Rows
                                Dim sPR_SLNO As String = ""
                                sql = "   SELECT "
                                sql = sql & "     PR_SLNO "
                                sql = sql & "     FROM patprocdreqdet "
                                sql = sql & "     WHERE pr_slno='" & drDtDentalNew("PR_SLNO") & "'"
                                sql = sql & "     AND BMC_SLNO          IS NULL"
                                sql = sql & "     AND (NVL(pac_mark,'N') ='N'"
                                sql = sql & "     AND NVL(PAC_REJECT,'N')='N')"
                                sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                oleDbCmd.CommandText = (sql)
                                ' No row and a null value both leave sPR_SLNO empty when compared
                                ' with an empty string, so the item is skipped.
                                sPR_SLNO = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")
                                If sPR_SLNO <> "" Then
                                    ' The target is the reused open header when one was found,
                                    ' otherwise the one just created. Any existing detail row for
                                    ' the code on the target is removed first, so the copy below
                                    ' does not duplicate it.
                                    sql = "DELETE FROM INSPROCREQdetl WHERE INC_SLNO="
                                    If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                        sql = sql & "    '" & sInsNo & "'"
                                    Else
                                        sql = sql & "    '" & sTempInvDTo & "'"
                                    End If
                                    sql = sql & " AND PD_CODE ='" & drTempData("Pd_Code") & "' AND IDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()

                                    ' Copies the patient detail row into the insurance header in
                                    ' one INSERT ... SELECT, taking LB_CODE from the patient
                                    ' header and PDC_MHCODE as IDC_MHCODE. This must run before
                                    ' the patient row is deleted.
                                    sql = "  INSERT "
                                    sql = sql & " INTO insprocreqdetl"
                                    sql = sql & "("
                                    sql = sql & " INC_SLNO,"
                                    sql = sql & " PD_CODE,"
                                    sql = sql & " PRN_ITEMSLNO,"
                                    sql = sql & " PRN_QTY,"
                                    sql = sql & " LB_CODE,"
                                    sql = sql & " inc_toothno,"
                                    sql = sql & " REMARKS,"
                                    sql = sql & " IDC_MHCODE,"
                                    sql = sql & " INC_PRIORITY"
                                    sql = sql & ")"
                                    sql = sql & "   SELECT"
                                    If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                        sql = sql & "    '" & sInsNo & "',"
                                    Else
                                        sql = sql & "    '" & sTempInvDTo & "',"
                                    End If
                                    sql = sql & "     PD_CODE,"
                                    sql = sql & "     PRN_ITEMSLNO,"
                                    sql = sql & "     PRN_QTY,"
                                    sql = sql & "     (SELECT LB_CODE"
                                    sql = sql & "     FROM patprocdreqmst"
                                    sql = sql & "     WHERE patprocdreqmst.pr_slno = patprocdreqdet.pr_slno"
                                    sql = sql & "      ) LB_CODE,"
                                    sql = sql & "     prc_toothno,"
                                    sql = sql & "     REMARKS,"
                                    sql = sql & "     PDC_MHCODE,"
                                    sql = sql & "     PROCEDURE_PRIORITY"
                                    sql = sql & "     FROM patprocdreqdet"
                                    sql = sql & "     WHERE pr_slno ='" & sPR_SLNO & "'"
                                    sql = sql & "     AND BMC_SLNO          IS NULL"
                                    sql = sql & "     AND (NVL(pac_mark,'N') ='N'"
                                    sql = sql & "     AND NVL(PAC_REJECT,'N')='N')"
                                    sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()

                                    ' The delete uses the same filter as the copy, so the rows
                                    ' removed are the ones just copied.
                                    sql = " Delete"
                                    sql = sql & " FROM patprocdreqdet"
                                    sql = sql & "     WHERE pr_slno ='" & sPR_SLNO & "'"
                                    sql = sql & " AND BMC_SLNO IS NULL"
                                    sql = sql & " AND (NVL(pac_mark,'N') ='N'"
                                    sql = sql & " AND NVL(PAC_REJECT,'N')='N')"
                                    sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()

                                    ' A patient header left with no detail rows is deleted.
                                    sql = "   SELECT count(*)"
                                    sql = sql & "     FROM patprocdreqdet "
                                    sql = sql & "     WHERE pr_slno ='" & sPR_SLNO & "'"
                                    oleDbCmd.CommandText = (sql)
                                    Dim nCntQty_PrDtl As Integer = oleDbCmd.ExecuteScalar
                                    If nCntQty_PrDtl = 0 Then
                                        sql = " Delete "
                                        sql = sql & " FROM patprocdreqmst"
                                        sql = sql & " WHERE pr_slno ='" & sPR_SLNO & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                    End If

                                    ' The item's exam rows are moved from the patient header to
                                    ' the insurance header and marked as needing approval. The
                                    ' matching OPPATIENTINVGST and FUTUREINVGSTREQ rows for this
                                    ' consultation and code then get SC_APPROVALREQ Y.
                                    sql = "update PatProcdReqExamdetl set "
                                    sql = sql & "  SC_APPROVALREQ='Y', "
                                    sql = sql & "   PR_SLNO = NULL ,"
                                    sql = sql & "   INC_SLNO = "
                                    If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                        sql = sql & "    '" & sInsNo & "'"
                                    Else
                                        sql = sql & "    '" & sTempInvDTo & "'"
                                    End If
                                    sql = sql & "   WHERE "
                                    sql = sql & "   PR_SLNO ='" & sPR_SLNO & "' "
                                    sql = sql & "   AND PD_CODE='" & drTempData("Pd_Code") & "' "
                                    sql = sql & "   AND PT_NO = '" & _OpConsultDto.PatientNo & "' "
                                    sql = sql & "   AND DO_CODE='" & _OpConsultDto.DoctorCode & "' "
                                    sql = sql & "   AND  VSC_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()

                                    sql = " update " & sClinicalUser & "oppatientinvgst set SC_APPROVALREQ='Y' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                    sql = sql & " PD_CODE='" & drTempData("Pd_Code") & "'"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()


                                    sql = " update " & sClinicalUser & "FUTUREINVGSTREQ set SC_APPROVALREQ='Y' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                    sql = sql & " PD_CODE='" & drTempData("Pd_Code") & "'"
                                    oleDbCmd.CommandText = (sql)
                                    oleDbCmd.ExecuteNonQuery()
                                    ' Only dental rows have a PO_SLNO column, so
                                    ' PATDENTALORDERDETL is updated just for them, moving the
                                    ' order to the insurance header and clearing its PR_SLNO.
                                    If drTempData.Table.Columns.Contains("PO_SLNO") Then
                                        sql = "UPDATE PATDENTALORDERDETL "
                                        sql = sql & " SET INC_SLNO='" & IIf(IsDBNull(sTempInvDTo) Or sTempInvDTo = "", sInsNo, sTempInvDTo) & "',"
                                        sql = sql & " PDC_APPROVALREQUIRED='Y',"
                                        sql = sql & "  PR_SLNO    ='' "
                                        sql = sql & "WHERE PO_SLNO='" & drTempData("PO_SLNO") & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()
                                    End If

                                End If

                            Next

                        Next

                    End If
                Else
                    'Below Ins Limit Code

                    Dim dtInsBillReq As New DataTable
                    ' Within-limit branch: loads every open insurance header of this doctor, visit
                    ' and patient, with INS_DATE and IND_ORDERED_DATE as text for the masks below.
                    sql = "select inc_slno,to_char(INS_DATE,'dd/MM/yyyy')INS_DATE,to_char(IND_ORDERED_DATE,'dd/MM/yyyy hh24:mi:ss')IND_ORDERED_DATE from insprocreqmst "
                    sql = sql & "  where "
                    sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                    sql = sql & " and INC_VSCSLNO='" & _OpConsultDto.VisitSlNo & "' "
                    sql = sql & " and pt_no='" & _VisitDto.PatientNo & "' "
                    sql = sql & " and INS_CANCEL is null"
                    sql = sql & " and INC_CLOSE not in('Y','S','R')"
                    oleDbCmd.CommandText = (sql)
                    Using oleDbReader = oleDbCmd.ExecuteReader
                        dtReqMst.Load(oleDbReader)
                    End Using
                    If dtReqMst.Rows.Count > 0 Then

                        For Each drInsBillReq As DataRow In dtReqMst.Rows
                            ' Candidates here are the approval-required items among unbilled
                            ' insurance-scheme rows. In the saved data, OuCode is renamed to
                            ' OutletCode so the merged table has a single outlet column.
                            If dtData.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").Length > 0 Then
                                dtTempData = dtData.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").CopyToDataTable
                                dtTempData.Columns(0).ColumnName = "Pd_Code"
                            End If
                            If dtSavedData.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").Length > 0 Then
                                dtSavedDataInsAppReq = dtSavedData.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").CopyToDataTable
                                dtSavedDataInsAppReq.Columns("OuCode").ColumnName = "OutletCode"
                            End If

                            'Dental
                            If dtDentalNew.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").Length > 0 Then
                                dtDentalApprOffliine = dtDentalNew.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").CopyToDataTable
                                dtDentalApprOffliine.Columns("PdCode").ColumnName = "Pd_Code"
                                dtDentalApprOffliine.Columns("SchemeCode").ColumnName = "SC_CODE"
                            End If

                            dtTempData.Merge(dtSavedDataInsAppReq)
                            dtTempData.Merge(dtDentalApprOffliine)

                            Dim _apprInvestigationDAL As New InvestigationDAL
                            For Each drTempData As DataRow In dtTempData.Rows
                                Dim sDoCode As String = ""
                                ' GetProcedureApprReqd is asked once per code and scheme code.
                                ' Only an N answer moves the item back to a patient request.
                                sDoCode = _apprInvestigationDAL.GetProcedureApprReqd(drTempData("Pd_Code"), drTempData("SC_CODE"))
                                If sDoCode = "N" Then 'Except Ins NotRequired and Approved
                                    ' Finds the newest uncancelled patient header for the visit's
                                    ' doctor, this visit, the item's outlet and the insurance
                                    ' header's day. If none exists, a new header is created.
                                    sql = "Select MAX(PR_SLNO) from patprocdreqmst where "
                                    sql = sql & " DO_CODE='" & _VisitDto.DoctorCode & "' "
                                    sql = sql & " and VISIT_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                                    sql = sql & " and LB_CODE='" & drTempData("OutletCode") & "' "
                                    sql = sql & " and PT_NO='" & _VisitDto.PatientNo & "' "
                                    sql = sql & " AND PRC_CANCEL is null "
                                    sql = sql & " AND PRD_DATE between TO_DATE('" & drInsBillReq("INS_DATE") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                    sql = sql & " AND TO_DATE('" & drInsBillReq("INS_DATE") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                                    oleDbCmd.CommandText = (sql)
                                    sTempInvDTo = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")

                                    If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then

                                        ' The new patient header takes its PRD_DATE and ordered
                                        ' date from the insurance header, its LB_CODE from
                                        ' OutletCode, an empty PRC_MODULE, and the consultation's
                                        ' eAuthFileName.
                                        sql = "   Select  NVL(gen_procd_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & HttpContext.Current.Session("HoCode") & "'),0) from dual"
                                        oleDbCmd.CommandText = (sql)

                                        sPrNo = oleDbCmd.ExecuteScalar & ""

                                        If sPrNo = "" Then
                                            sPrNo = Date.Today.Year & "000001"
                                        End If

                                        sql = " Insert into patprocdreqmst(PR_SLNO,VISIT_SLNO,PRD_DATE,OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE, "
                                        sql = sql & "     PRD_ORDERED_DATE,"
                                        sql = sql & " PRC_MHCODE,PRC_MODULE,PRC_eAuthFileName) "
                                        sql = sql & " values("
                                        sql = sql & "'" & sPrNo & "',"
                                        sql = sql & "'" & _OpConsultDto.VisitSlNo & "',"
                                        sql = sql & " to_date('" & drInsBillReq("INS_DATE") & "','dd/MM/yyyy'),"
                                        sql = sql & "'" & sHOOrdCode & "',"
                                        sql = sql & "'" & _OpConsultDto.DoctorCode & "',"
                                        sql = sql & "'" & _OpConsultDto.PatientNo & "',"
                                        sql = sql & "'" & drTempData("OutletCode") & "',"
                                        sql = sql & "'" & HttpContext.Current.Session("UserCode") & "',"
                                        If Not IsDBNull(drInsBillReq("IND_ORDERED_DATE")) Then
                                            sql = sql & " to_date('" & drInsBillReq("IND_ORDERED_DATE") & "','dd/MM/yyyy hh24:mi:ss'),"
                                        Else
                                            sql = sql & " NULL,"
                                        End If
                                        sql = sql & "'" & HttpContext.Current.Session("hoCode") & "','',"

                                        sql = sql & " '" & (_OpConsultDto.eAuthFileName & "").Replace("'", "''") & "')"

                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                    End If

                                    ' sPD_SLNO receives the INC_SLNO of an unmarked insurance
                                    ' detail row for this code on the current insurance header.
                                    ' Empty means there is nothing to move, though a header
                                    ' created above stays without detail rows.
                                    Dim sPD_SLNO As String
                                    sPD_SLNO = ""
                                    sql = "   SELECT "
                                    sql = sql & "     INC_SLNO "
                                    sql = sql & "     FROM INSPROCREQdetl "
                                    sql = sql & "     WHERE INC_SLNO='" & drInsBillReq("inc_slno") & "' "
                                    sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                    sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                    oleDbCmd.CommandText = (sql)
                                    sPD_SLNO = IIf(Not IsDBNull(oleDbCmd.ExecuteScalar), oleDbCmd.ExecuteScalar, "")
                                    If sPD_SLNO <> "" Then
                                        ' Mirror of the over-limit move: any existing patient
                                        ' detail row for the code is cleared, the insurance detail
                                        ' row is copied across, and it is then deleted from the
                                        ' insurance header.
                                        sql = "DELETE FROM patprocdreqdet WHERE PR_SLNO="
                                        If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                            sql = sql & "    '" & sPrNo & "'"
                                        Else
                                            sql = sql & "    '" & sTempInvDTo & "'"
                                        End If
                                        sql = sql & " AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                        sql = " Insert into patprocdreqdet("
                                        sql = sql & " PR_SLNO, PD_CODE,REMARKS, PRN_QTY,PRN_ITEMSLNO,PDC_MHCODE,"
                                        sql = sql & " prc_toothno,PRC_MODULE,us_code,PRD_ENTdate,PROCEDURE_PRIORITY) "
                                        sql = sql & "   SELECT"
                                        If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                            sql = sql & "    '" & sPrNo & "',"
                                        Else
                                            sql = sql & "    '" & sTempInvDTo & "',"
                                        End If
                                        sql = sql & " PD_CODE,"
                                        sql = sql & " REMARKS,"
                                        sql = sql & " PRN_QTY,PRN_ITEMSLNO,IDC_MHCODE,"
                                        sql = sql & " inc_toothno,"
                                        sql = sql & "'',"
                                        sql = sql & "'" & HttpContext.Current.Session("usercode") & "',"
                                        sql = sql & " sysdate,INC_PRIORITY"
                                        sql = sql & "     FROM INSPROCREQdetl"
                                        sql = sql & "     WHERE INC_slno ='" & sPD_SLNO & "'"
                                        sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                        sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()


                                        sql = " Delete"
                                        sql = sql & " FROM INSPROCREQdetl"
                                        sql = sql & "     WHERE INC_slno ='" & sPD_SLNO & "'"
                                        sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                        sql = sql & "     AND PD_CODE ='" & drTempData("Pd_Code") & "' "
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                        ' An insurance header left with no detail rows is deleted.
                                        sql = "   SELECT count(*)"
                                        sql = sql & "     FROM INSPROCREQdetl "
                                        sql = sql & "     WHERE INC_slno ='" & sPD_SLNO & "'"
                                        oleDbCmd.CommandText = (sql)
                                        Dim nCntQty_PrDtl As Integer = oleDbCmd.ExecuteScalar
                                        If nCntQty_PrDtl = 0 Then
                                            sql = " Delete "
                                            sql = sql & " FROM insprocreqmst"
                                            sql = sql & " WHERE INC_slno ='" & sPD_SLNO & "'"
                                            oleDbCmd.CommandText = (sql)
                                            oleDbCmd.ExecuteNonQuery()

                                        End If

                                        ' Exam rows are moved from the insurance header back to
                                        ' the patient header with SC_APPROVALREQ N. The
                                        ' OPPATIENTINVGST and FUTUREINVGSTREQ flags are set to N
                                        ' to match.
                                        sql = "update PatProcdReqExamdetl set "
                                        sql = sql & "  SC_APPROVALREQ='N', "
                                        sql = sql & "   INC_SLNO = NULL ,"
                                        sql = sql & "   PR_SLNO = "
                                        If IsDBNull(sTempInvDTo) Or sTempInvDTo = "" Then
                                            sql = sql & "    '" & sPrNo & "'"
                                        Else
                                            sql = sql & "    '" & sTempInvDTo & "'"
                                        End If
                                        sql = sql & "   WHERE "
                                        sql = sql & "   INC_SLNO ='" & sPD_SLNO & "' "
                                        sql = sql & "   AND PD_CODE='" & drTempData("Pd_Code") & "' "
                                        sql = sql & "   AND PT_NO = '" & _OpConsultDto.PatientNo & "' "
                                        sql = sql & "   AND DO_CODE='" & _OpConsultDto.DoctorCode & "' "
                                        sql = sql & "   AND  VSC_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                        sql = " update " & sClinicalUser & "oppatientinvgst set SC_APPROVALREQ='N' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                        sql = sql & " PD_CODE='" & drTempData("Pd_Code") & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()

                                        sql = " update " & sClinicalUser & "FUTUREINVGSTREQ set SC_APPROVALREQ='N' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                        sql = sql & " PD_CODE='" & drTempData("Pd_Code") & "'"
                                        oleDbCmd.CommandText = (sql)
                                        oleDbCmd.ExecuteNonQuery()
                                        ' Dental rows are moved back the same way, with INC_SLNO
                                        ' cleared and PR_SLNO set to the patient header.
                                        If drTempData.Table.Columns.Contains("PO_SLNO") Then
                                            sql = "UPDATE PATDENTALORDERDETL "
                                            sql = sql & " SET INC_SLNO='',"
                                            sql = sql & " PDC_APPROVALREQUIRED='N',"
                                            sql = sql & "  PR_SLNO    ='" & IIf(IsDBNull(sTempInvDTo) Or sTempInvDTo = "", sPrNo, sTempInvDTo) & "' "
                                            sql = sql & "WHERE PO_SLNO='" & drTempData("PO_SLNO") & "'"
                                            oleDbCmd.CommandText = (sql)
                                            oleDbCmd.ExecuteNonQuery()
                                        End If

                                    End If

                                End If


                            Next
                        Next
                    End If
                End If
                ' Final tidy-up after either branch. Any uncancelled patient header of this visit
                ' without a BMC_SLNO that has no detail rows left is deleted, such as one created
                ' above for an item that turned out to have nothing to move.
                Dim dtNew As New DataTable
                sql = "select PR_SLNO from patprocdreqmst"
                sql = sql & "  where "
                sql = sql & " do_code='" & _OpConsultDto.DoctorCode & "' "
                sql = sql & " and VISIT_SLNO='" & _OpConsultDto.VisitSlNo & "' "
                sql = sql & " and pt_no='" & _OpConsultDto.PatientNo & "' "
                sql = sql & " and BMC_SLNO is null"
                sql = sql & " AND PRC_CANCEL is null"
                oleDbCmd.CommandText = (sql)
                Using oleDbReader = oleDbCmd.ExecuteReader
                    dtNew.Load(oleDbReader)
                End Using
                If dtNew.Rows.Count > 0 Then
                    For Each row In dtNew.Rows
                        sql = " select  count(*) from PATPROCDREQDET   " & _
                          " WHERE PR_SLNO= '" & row("PR_SLNO") & "'  "
                        oleDbCmd.CommandText = (sql)
                        Dim cnt As Integer = oleDbCmd.ExecuteScalar()
                        If cnt = 0 Then
                            sql = "DELETE FROM PATPROCDREQMST " & _
                          " WHERE PR_SLNO= '" & row("PR_SLNO") & "' "
                            oleDbCmd.CommandText = (sql)
                            oleDbCmd.ExecuteNonQuery()
                        End If
                    Next row
                End If
            End If
            ' Commits only when the transaction was started here; a transaction owned by the
            ' caller is left open. The connection is closed only when it was opened here.
            If IsTransactionStartedHere Then
                _oleDbTrans.Commit()
                If IsConnectionOpenedHere Then _sqlCon.Close()
            ElseIf IsConnectionOpenedHere Then
                _sqlCon.Close()
            End If

            ' Reached only after every statement above succeeded.
            Save = True
        Catch ex As Exception
            ' Rolls back only a transaction owned here. With a caller-owned transaction, the
            ' partial work stays pending and the False result is the caller's only signal.
            If IsTransactionStartedHere = True Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If
            ' The log entry names the class and method through reflection and includes the
            ' request's raw URL, so it needs HttpContext.Current as well.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Save = False

        Finally
            ' Runs on both success and failure. A connection opened here is disposed when the
            ' transaction was also started here, and only closed otherwise.
            If IsTransactionStartedHere = True Then
                oleDbCmd.Dispose()
                If IsConnectionOpenedHere Then _sqlCon.Dispose()
            ElseIf IsConnectionOpenedHere = True Then
                _sqlCon.Close()
            End If
        End Try
    End Function

End Class
