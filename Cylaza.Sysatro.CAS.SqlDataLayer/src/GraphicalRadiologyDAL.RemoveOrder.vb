' Removes one ordered graphical procedure line from a patient visit and then, for insured visits,
' moves pending procedures between the ordinary procedure request tables
' (PATPROCDREQMST/PATPROCDREQDET) and the insurance request tables (INSPROCREQMST/INSPROCREQdetl)
' to match the insurance outpatient limit. Remove first loads the consultation and visit, then
' opens or joins one Oracle connection and transaction. It runs every statement through a single
' OracleCommand. It then removes or decrements the matching request rows and deletes the exam
' detail and OPPATIENTINVGST rows. The rebalancing step runs in the same transaction, and the work
' is committed only when Remove began that transaction itself. SetRemoveParameters is called after
' each CommandText change and before each execution, because it clears the parameters of the
' previous statement.
Imports System.Web.HttpContext
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OracleClient
Imports System.Web
Partial Public Class GraphicalRadiologyDAL
    ''' <summary>
    ''' Returns "BL" when the first matching request row carries a mark other than 'N'; in that case
    ''' the request rows, exam detail and OPPATIENTINVGST row are left in place. On every other
    ''' successful path Lab is never assigned, so Nothing is returned. If the caller supplies a
    ''' connection and transaction, they stay open and uncommitted for the caller. If only a
    ''' connection is supplied, Remove begins, commits and disposes its own transaction on it. The
    ''' rebalancing part runs only when _OpConsultDto is passed.
    ''' </summary>
    Public Function Remove(ByVal _invDto As GraphicalRadiologyDto, Optional ByVal _OpConsultDto As OpConsultDto = Nothing, Optional ByVal _sqlCon As OracleConnection = Nothing, Optional ByVal _oleDbTrans As OracleTransaction = Nothing) As String
        Dim objAppSettings As New AppSettings
        ' VB gives each name in a "Dim a, b As New" list its own instance, so dtItems and DTprd
        ' are two separate tables.
        Dim dtItems, DTprd As New DataTable
        Dim cmd As New OracleCommand
        Dim sql As String
        ''Added to delete the OPPATIENTINVGST table details 09/04/2013
        Dim Lab As String
        Dim newPRSlno As String = ""
        Dim sPDcode As String = ""
        Dim ouCode As String
        ' OPDAL and visitDAL are called without _sqlCon, before the connection below exists, so
        ' these two reads are not part of this method's transaction.
        Dim OPDAL As New OpConsultDAL
        Dim opconsult As New OpConsultDto
        Dim visit As New VisitDto
        Dim visitDAL As New VisitDAL
        ' trnflg and cnflg record whether this call created the transaction and the connection.
        ' Commit, rollback, close and dispose below act only when the matching flag is set.
        Dim trnflg As Boolean = False
        Dim cnflg As Boolean = False
        Dim cnt As Integer
        ' The request serial numbers below are kept as strings and bound as VarChar, whether they
        ' came from a query, a generator function or the fallback.
        Dim sPDcode1 As String
        'Modifed to solve the oledb transaction exeption handled
        Try
            ' sClinicalUser is placed directly in front of the OPPATIENTINVGST and FUTUREINVGSTREQ
            ' table names, so it has to carry any schema separator it needs.
            sClinicalUser = objAppSettings.GetClinicalUser
            opconsult = OPDAL.GetOpConsultation(_invDto.VSC_SLNO, _invDto.PT_NO, _invDto.DO_CODE, "N")
            visit = visitDAL.GetVisit(_invDto.VSC_SLNO, _invDto.PT_NO, _invDto.DO_CODE, "")

            ' A missing visit aborts before any connection or transaction is created here; the
            ' catch block then only logs and returns.
            If visit.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If
            ' The consultation key is copied onto the DTO before any statement runs.
            _invDto.OpnKey = opconsult.OpnKey
            ' Opens a private connection only when the caller gave none; cnflg makes the end of
            ' the method close and dispose it.
            If IsNothing(_sqlCon) Then
                _sqlCon = New OracleConnection()
                _sqlCon.ConnectionString = objAppSettings.GetConnectionStringForFunc
                _sqlCon.Open()
                cnflg = True
            End If
            cmd.Connection = _sqlCon
            ' A transaction is begun on whichever connection is in use, so that every delete,
            ' update and insert below commits or rolls back together.
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _sqlCon.BeginTransaction
                trnflg = True
            End If
            cmd.Transaction = _oleDbTrans

            ' With an empty PD_CODE no order line is removed, and control goes straight to the
            ' insurance rebalancing step.
            If _invDto.PD_CODE <> "" Then
                ' "N" or empty selects the ordinary request tables, and "Y" selects the insurance
                ' request tables. Any other value skips both branches, so only the rebalancing
                ' step can run.
                If _invDto.ApprovalRequired = "N" Or _invDto.ApprovalRequired = "" Then
                    ' Finds the ordinary request that holds this procedure for the patient, visit,
                    ' lab, PE and PO codes. PAC_MARK defaults to 'N' when null, so an unmarked row
                    ' reads as not billed or cancelled. Only the first returned row is used below.
                    sql = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PAC_MARK,'N') BILLED_CANCELLED ,PATPROCDREQMST.PR_SLNO,prn_qty,PatProcdReqExamdetl.bmc_slno  " _
                        & "FROM PATPROCDREQDET,PATPROCDREQMST,PatProcdReqExamdetl  " _
                        & "WHERE PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQDET.PR_SLNO=PatProcdReqExamdetl.PR_SLNO and  " _
                        & "PATPROCDREQDET.pd_code = PatProcdReqExamdetl.pd_code and  " _
                        & "PATPROCDREQMST.PT_NO=:ptNo " _
                        & "and  PATPROCDREQDET.PD_CODE=:pdCode " _
                        & " AND PATPROCDREQMST.VISIT_SLNO = :vscSlno " _
                        & " AND LB_CODE=:lbCode" & " and PE_CODE=:peCode and Po_CODE=:poCode"

                    cmd.CommandText = sql
                    SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "pdCode", _invDto.PD_CODE, "vscSlno", _invDto.VSC_SLNO, "lbCode", _invDto.lb_CODE, "peCode", _invDto.PE_CODE, "poCode", _invDto.PO_CODE)
                    ' Clear empties the rows and Reset drops the columns, so Load rebuilds the
                    ' schema from this query's result.
                    dtItems.Clear()
                    dtItems.Reset()
                    Using oleReader As OracleDataReader = cmd.ExecuteReader()
                        dtItems.Load(oleReader)
                    End Using
                    ' When no ordinary request row matches, the else branch further down deletes
                    ' only the exam detail row and the OPPATIENTINVGST row.
                    If dtItems.Rows.Count > 0 Then

                        ' Any mark other than 'N' stops the removal; the method goes on to the
                        ' rebalancing step and later returns "BL".
                        If Not (dtItems.Rows(0).Item("BILLED_CANCELLED") = "N") Then
                            Lab = "BL"
                        Else
                            ' A quantity above one is decremented rather than deleted; for
                            ' example, prn_qty 3 becomes 2 and the detail row stays. At quantity 1
                            ' the detail row itself is deleted.
                            If dtItems.Rows(0).Item("prn_qty") > 1 Then
                                newPRSlno = "update PATPROCDREQDET set prn_qty=prn_qty-1  WHERE PR_SLNO=:prSlno AND PD_CODE=:pdCode"
                                cmd.CommandText = newPRSlno
                                SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"), "pdCode", _invDto.PD_CODE)
                                cmd.ExecuteNonQuery()
                            Else
                                newPRSlno = "DELETE FROM PATPROCDREQDET WHERE PR_SLNO=:prSlno AND PD_CODE=:pdCode"
                                cmd.CommandText = newPRSlno
                                SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"), "pdCode", _invDto.PD_CODE)
                                cmd.ExecuteNonQuery()
                            End If
                            ' PEN_ORDER = ItemSlno limits the exam delete to the single line item
                            ' being removed, not every line with the same procedure code.
                            newPRSlno = "DELETE FROM PatProcdReqExamdetl WHERE PR_SLNO=:prSlno AND PD_CODE=:pdCode "
                            newPRSlno = newPRSlno & " and PT_NO = :ptNo and DO_CODE=:doCode and  VSC_SLNO=:vscSlno"
                            newPRSlno = newPRSlno & " and PE_CODE=:peCode and Po_CODE=:poCode and PEN_ORDER=:itemSlno"
                            cmd.CommandText = newPRSlno
                            SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"), "pdCode", _invDto.PD_CODE, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "peCode", _invDto.PE_CODE, "poCode", _invDto.PO_CODE, "itemSlno", _invDto.ItemSlno)
                            cmd.ExecuteNonQuery()
                            ''Added to check any other procedures are there for this PRSlno
                            ''if not exists delete the PRSlno
                            newPRSlno = ""
                            newPRSlno = "SELECT COUNT(*) countPR FROM PATPROCDREQDET WHERE PR_SLNO=:prSlno"
                            cmd.CommandText = newPRSlno
                            SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"))
                            ' The COUNT result is converted to Integer on assignment to cnt. Zero
                            ' means the request master no longer has any detail rows.
                            cnt = cmd.ExecuteScalar
                            If cnt = 0 Then
                                ' Looks for exam detail rows that still point to the now-empty
                                ' request master for this patient, visit and doctor.
                                ' PATPROCDREQMST is deleted in both outcomes.
                                sPDcode = "Select * from PatProcdReqExamdetl where pt_no=:ptNo and vsc_slno=:vscSlno "
                                sPDcode = sPDcode & " and DO_CODE = :doCode and pr_slno=:prSlno"
                                cmd.CommandText = sPDcode
                                SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "vscSlno", _invDto.VSC_SLNO, "doCode", _invDto.DO_CODE, "prSlno", dtItems.Rows(0).Item("pr_slno"))
                                DTprd.Clear()
                                DTprd.Reset()
                                Using oleReader As OracleDataReader = cmd.ExecuteReader()
                                    DTprd.Load(oleReader)
                                End Using
                                ' When such exam rows remain, the master is deleted and the
                                ' insurance master created on the same date is also checked for
                                ' removal.
                                If DTprd.Rows.Count > 0 Then
                                    sPDcode = "DELETE FROM PATPROCDREQMST WHERE PR_SLNO=:prSlno"
                                    cmd.CommandText = sPDcode
                                    SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"))
                                    cmd.ExecuteNonQuery()

                                    'added to remove the Inspr req slno is exists in Mst table
                                    Dim sPr_slno As String

                                    ' Exam rows with no PR_SLNO for the visit are taken to still
                                    ' depend on an insurance request, so the insurance master is
                                    ' kept while any exist.
                                    sPr_slno = " select INC_SLNO InsurSlno from PatProcdReqExamdetl "
                                    sPr_slno = sPr_slno & "where pt_no=:ptNo " & " and do_code=:doCode "
                                    sPr_slno = sPr_slno & " and vsc_slno=:vscSlno "
                                    sPr_slno = sPr_slno & " and pr_slno is null "
                                    cmd.CommandText = sPr_slno
                                    SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO)
                                    DTprd.Clear()
                                    DTprd.Reset()
                                    Using oleReader As OracleDataReader = cmd.ExecuteReader()
                                        DTprd.Load(oleReader)
                                    End Using
                                    If DTprd.Rows.Count = 0 Then
                                        ' Deletes only uncancelled insurance masters whose
                                        ' INS_DATE equals the order date to the second, for the
                                        ' same patient and doctor.
                                        sPr_slno = "DELETE FROM INSPROCREQMST WHERE INS_DATE = TO_DATE(:insDate,'dd/MM/yyyy hh24:mi:ss') and pt_no=:ptNo and do_code=:doCode and nvl(INS_CANCEL,'N')='N'"
                                        cmd.CommandText = sPr_slno
                                        ' HH and the invariant culture give a 24-hour text that
                                        ' matches the hh24 mask, so a time of 2:07:09 pm is sent
                                        ' as 14:07:09.
                                        SetRemoveParameters(cmd, "insDate", _invDto.PRD_DATE.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture), "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE)
                                        cmd.ExecuteNonQuery()
                                    End If
                                Else
                                    ' With no exam rows left for it, the empty master is simply
                                    ' removed.
                                    sPDcode = "DELETE FROM PATPROCDREQMST WHERE PR_SLNO=:prSlno"
                                    cmd.CommandText = sPDcode
                                    SetRemoveParameters(cmd, "prSlno", dtItems.Rows(0).Item("pr_slno"))
                                    cmd.ExecuteNonQuery()
                                End If
                            End If
                            ''Added 09/04/2013 for graphical requisition remove
                            sql = "delete from " & sClinicalUser & "OPPATIENTINVGST where PD_CODE=:pdCode  and DO_CODE = :doCode "
                            sql = sql & " AND VSC_SLNO= :vscSlno and procname='GRAPHICAL' and VSN_ORDER=:itemSlno"
                            cmd.CommandText = sql
                            SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "itemSlno", _invDto.ItemSlno)
                            cmd.ExecuteNonQuery()
                        End If
                    Else
                        ''Added 09/04/2013 for graphical requisition remove
                        sPDcode1 = "DELETE FROM PatProcdReqExamdetl where PD_CODE=:pdCode and PT_NO = :ptNo and DO_CODE=:doCode "
                        sPDcode1 = sPDcode1 & " and  VSC_SLNO=:vscSlno and PE_CODE=:peCode and Po_CODE=:poCode and PEN_ORDER=:itemSlno"
                        cmd.CommandText = sPDcode1
                        SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "peCode", _invDto.PE_CODE, "poCode", _invDto.PO_CODE, "itemSlno", _invDto.ItemSlno)
                        cmd.ExecuteNonQuery()
                        sql = "delete from " & sClinicalUser & "OPPATIENTINVGST where PD_CODE=:pdCode  and DO_CODE = :doCode "
                        sql = sql & " AND VSC_SLNO= :vscSlno and procname='GRAPHICAL' and VSN_ORDER=:itemSlno"
                        cmd.CommandText = sql
                        SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "itemSlno", _invDto.ItemSlno)
                        cmd.ExecuteNonQuery()
                    End If
                ElseIf _invDto.ApprovalRequired = "Y" Then
                    ' Insurance counterpart of the query above. It joins the insurance master,
                    ' insurance detail and exam detail and matches only on patient, procedure,
                    ' visit (INC_VSCSLNO) and lab. INS_MARK defaults to 'N' when null.
                    sql = "SELECT PatProcdReqExamdetl.PD_CODE,NVL(PatProcdReqExamdetl.INS_MARK,'N') BILLED_CANCELLED ,INSPROCREQMST.INC_SLNO,INSPROCREQdetl.PRN_QTY  " _
                        & "FROM INSPROCREQdetl,INSPROCREQMST,PatProcdReqExamdetl  " _
                        & "WHERE INSPROCREQMST.INC_SLNO=INSPROCREQdetl.INC_SLNO and INSPROCREQdetl.INC_SLNO=PatProcdReqExamdetl.INC_SLNO and  " _
                        & "INSPROCREQdetl.pd_code = PatProcdReqExamdetl.pd_code and  " _
                        & "INSPROCREQMST.PT_NO=:ptNo " _
                        & "and  INSPROCREQdetl.PD_CODE=:pdCode " _
                        & " AND INSPROCREQMST.INC_VSCSLNO =:vscSlno " _
                        & "  AND LB_CODE=:lbCode"

                    cmd.CommandText = sql
                    SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "pdCode", _invDto.PD_CODE, "vscSlno", _invDto.VSC_SLNO, "lbCode", _invDto.lb_CODE)
                    dtItems.Clear()
                    dtItems.Reset()
                    Using oleReader As OracleDataReader = cmd.ExecuteReader()
                        dtItems.Load(oleReader)
                    End Using
                    If dtItems.Rows.Count > 0 Then

                        ' Same billed or cancelled rule as the ordinary branch: a mark other than
                        ' 'N' sets "BL" and nothing is removed here.
                        If Not (dtItems.Rows(0).Item("BILLED_CANCELLED") = "N") Then
                            Lab = "BL"
                        Else
                            ' Same quantity rule on INSPROCREQdetl: a quantity above 1 drops by
                            ' one, and a quantity of 1 deletes the detail row.
                            If dtItems.Rows(0).Item("prn_qty") > 1 Then
                                newPRSlno = "update INSPROCREQdetl set prn_qty=prn_qty-1  WHERE INC_SLNO=:incSlno AND PD_CODE=:pdCode"
                                cmd.CommandText = newPRSlno
                                ' The reader column is INC_SLNO. DataRow lookup by name falls back
                                ' to a case-insensitive match, so "Inc_Slno" finds it.
                                SetRemoveParameters(cmd, "incSlno", dtItems.Rows(0).Item("Inc_Slno"), "pdCode", _invDto.PD_CODE)
                                cmd.ExecuteNonQuery()
                            Else
                                newPRSlno = "DELETE FROM INSPROCREQdetl WHERE INC_SLNO=:incSlno AND PD_CODE=:pdCode"
                                cmd.CommandText = newPRSlno
                                SetRemoveParameters(cmd, "incSlno", dtItems.Rows(0).Item("Inc_Slno"), "pdCode", _invDto.PD_CODE)
                                cmd.ExecuteNonQuery()
                            End If
                            ' Deletes this line's exam row through its insurance request number
                            ' instead of PR_SLNO.
                            newPRSlno = "DELETE FROM PatProcdReqExamdetl WHERE INC_SLNO=:incSlno AND PD_CODE=:pdCode "
                            newPRSlno = newPRSlno & " and PT_NO = :ptNo and DO_CODE=:doCode and  VSC_SLNO=:vscSlno "
                            newPRSlno = newPRSlno & " and PE_CODE=:peCode and Po_CODE=:poCode and PEN_ORDER=:itemSlno"
                            cmd.CommandText = newPRSlno
                            SetRemoveParameters(cmd, "incSlno", dtItems.Rows(0).Item("Inc_Slno"), "pdCode", _invDto.PD_CODE, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "peCode", _invDto.PE_CODE, "poCode", _invDto.PO_CODE, "itemSlno", _invDto.ItemSlno)
                            cmd.ExecuteNonQuery()
                            ''Added to check any other procedures are there for this PRSlno
                            ''if not exists delete the PRSlno
                            newPRSlno = ""
                            newPRSlno = "SELECT COUNT(*) countPR FROM INSPROCREQdetl WHERE INC_SLNO=:incSlno"
                            cmd.CommandText = newPRSlno
                            SetRemoveParameters(cmd, "incSlno", dtItems.Rows(0).Item("Inc_Slno"))
                            cnt = cmd.ExecuteScalar
                            ' The insurance master has no detail rows left, so it is removed only
                            ' when no exam row still refers to it.
                            If cnt = 0 Then
                                sPDcode = "Select * from PatProcdReqExamdetl where pt_no=:ptNo and vsc_slno=:vscSlno "
                                sPDcode = sPDcode & " and DO_CODE = :doCode and INC_SLNO=:incSlno "
                                cmd.CommandText = sPDcode
                                SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "vscSlno", _invDto.VSC_SLNO, "doCode", _invDto.DO_CODE, "incSlno", dtItems.Rows(0).Item("Inc_Slno"))
                                DTprd.Clear()
                                DTprd.Reset()
                                Using oleReader As OracleDataReader = cmd.ExecuteReader()
                                    DTprd.Load(oleReader)
                                End Using
                                ' This test is the reverse of the ordinary branch, which deletes
                                ' its master when rows remain. Here the master is deleted only
                                ' when no exam row references it.
                                If DTprd.Rows.Count = 0 Then
                                    sPDcode = "DELETE FROM INSPROCREQMST WHERE INC_SLNO=:incSlno"
                                    cmd.CommandText = sPDcode
                                    SetRemoveParameters(cmd, "incSlno", dtItems.Rows(0).Item("Inc_Slno"))
                                    cmd.ExecuteNonQuery()

                                    'added to remove the Inspr req slno is exists in Mst table
                                    Dim sPr_slno As String

                                    ' Exam rows for this procedure with no insurance number would
                                    ' still need an ordinary request, so the ordinary masters are
                                    ' kept while any exist.
                                    sPr_slno = " select PR_SLNO PatPRSlno from PatProcdReqExamdetl "
                                    sPr_slno = sPr_slno & "where pt_no=:ptNo " & " and do_code=:doCode"
                                    sPr_slno = sPr_slno & " AND PD_CODE=:pdCode"
                                    sPr_slno = sPr_slno & " and vsc_slno=:vscSlno "
                                    sPr_slno = sPr_slno & " and inc_slno is null "
                                    cmd.CommandText = sPr_slno
                                    SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "pdCode", _invDto.PD_CODE, "vscSlno", _invDto.VSC_SLNO)
                                    DTprd.Clear()
                                    DTprd.Reset()
                                    Using oleReader As OracleDataReader = cmd.ExecuteReader()
                                        DTprd.Load(oleReader)
                                    End Using
                                    If DTprd.Rows.Count = 0 Then
                                        ' Removes every unbilled (bmc_slno null) ordinary request
                                        ' master of this patient, doctor and visit, not only one
                                        ' request number.
                                        sPr_slno = "DELETE FROM PATPROCDREQMST WHERE  pt_no=:ptNo and do_code=:doCode "
                                        sPr_slno = sPr_slno & " and VISIT_SLNO = :vscSlno " & " and bmc_slno is null"
                                        cmd.CommandText = sPr_slno
                                        SetRemoveParameters(cmd, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO)
                                        cmd.ExecuteNonQuery()
                                    End If
                                End If
                            End If
                            ''Added 09/04/2013 for graphical requisition remove
                            sql = "delete from " & sClinicalUser & "OPPATIENTINVGST where PD_CODE=:pdCode  and DO_CODE = :doCode "
                            sql = sql & " AND VSC_SLNO= :vscSlno and procname='GRAPHICAL' and VSN_ORDER=:itemSlno"
                            cmd.CommandText = sql
                            SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "itemSlno", _invDto.ItemSlno)
                            cmd.ExecuteNonQuery()
                        End If
                    Else
                        ''Added 09/04/2013 for graphical requisition remove
                        sql = "delete from " & sClinicalUser & "OPPATIENTINVGST where PD_CODE=:pdCode  and DO_CODE = :doCode "
                        sql = sql & " AND VSC_SLNO= :vscSlno and procname='GRAPHICAL' and VSN_ORDER=:itemSlno"
                        cmd.CommandText = sql
                        SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "itemSlno", _invDto.ItemSlno)
                        cmd.ExecuteNonQuery()
                        sql = "DELETE FROM PatProcdReqExamdetl where PD_CODE=:pdCode and PT_NO = :ptNo and DO_CODE=:doCode "
                        sql = sql & " and  VSC_SLNO=:vscSlno and PE_CODE=:peCode and Po_CODE=:poCode and PEN_ORDER=:itemSlno"
                        cmd.CommandText = sql
                        SetRemoveParameters(cmd, "pdCode", _invDto.PD_CODE, "ptNo", _invDto.PT_NO, "doCode", _invDto.DO_CODE, "vscSlno", _invDto.VSC_SLNO, "peCode", _invDto.PE_CODE, "poCode", _invDto.PO_CODE, "itemSlno", _invDto.ItemSlno)
                        cmd.ExecuteNonQuery()


                    End If
                End If
            End If
            ' Rebalancing needs the consultation DTO and an insured visit; otherwise the method
            ' goes straight to commit.
            If Not IsNothing(_OpConsultDto) Then

                If visit.InsuranceNo <> "" Then
                    Dim Value As String = ""
                    Dim Unit As String = ""
                    Dim OPActualQty As String = ""
                    Dim strOpnkey As String = ""
                    Dim newInspr As String = ""
                    Dim PRDdate As New DataTable
                    Dim INVdt As New DataTable
                    Dim SavedData As New DataTable
                    Dim InsDto As New InsuranceDto
                    Dim InsDAL As New InsuranceDAL
                    Dim InvDAL As New InvestigationDAL
                    Dim FinalINV As New DataTable
                    Dim FinalProd As New DataTable
                    Dim FinalPRODdt As New DataTable
                    newPRSlno = ""
                    Dim DentalDtls As New DataTable
                    Dim DentDAL As New DentalOrderingDAL
                    Dim ProsedureApprReqd As String
                    Dim AppReq As Boolean = True
                    Dim SchCode As String = ""
                    ' This call and the later GetSavedData and GetDentalOrder calls receive this
                    ' method's connection and transaction.
                    INVdt = InvDAL.LoadInvestigations(_OpConsultDto.OpnKey, InvestigationDto.InvestigationType.All, _OpConsultDto.DoctorCode, _sqlCon, _oleDbTrans, "")
                    If INVdt.Rows.Count > 0 Then
                        ' Sums the insured amounts that count toward the limit. Concatenating with
                        ' "" turns a DBNull sum (no matching rows) into "", which Val reads as 0.
                        OPActualQty = Val("" & INVdt.Compute("sum(Value)", "Scheme='I' and ExcludeCreditLimit='N'"))
                    End If
                    ' Procedure amounts come from the Amt column instead of Value; the same Scheme
                    ' and ExcludeCreditLimit filter applies.
                    SavedData = GetSavedData(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitDate, _sqlCon, _oleDbTrans)
                    If SavedData.Rows.Count > 0 Then
                        Unit = Val("" & SavedData.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'"))
                    End If
                    SchCode = visit.SchemeCode
                    ' AppReq is passed as True and SchCode comes from the visit; the dental rows
                    ' are summed on Amt with the same filter.
                    DentalDtls = DentDAL.GetDentalOrder(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, SchCode, AppReq, _sqlCon, _oleDbTrans)
                    If DentalDtls.Rows.Count > 0 Then
                        Value = Val("" & DentalDtls.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'"))
                    End If
                    ' The three totals are added and stored back as text; for example,
                    ' investigations 400, saved procedures 250 and dental 150 give "800".
                    OPActualQty = Val(OPActualQty) + Val(Unit) + Val(Value)
                    InsDto = InsDAL.GetInsurancesByInsSlNo(visit.InsuranceNo)
                    If Not IsNothing(InsDto) Then
                        ' A null MaxLimit_OP from the insurance record gives an empty string here.
                        strOpnkey = IIf(Not IsDBNull(InsDto.MaxLimit_OP), InsDto.MaxLimit_OP, "")
                    End If

                    ' The first branch runs when the insured total is above a positive limit; for
                    ' example, a limit of 500 against 800. The else branch runs otherwise; for
                    ' example, a limit of 1000 against 800.
                    If CDbl(strOpnkey) < CDbl(OPActualQty) And strOpnkey > 0 Then
                        ' Loads the visit's ordinary request masters that are neither billed nor
                        ' cancelled. The dates come back as dd/MM/yyyy text so they can be bound
                        ' again as strings.
                        sql = " SELECT PR_SLNO,to_char(PRD_DATE,'dd/MM/yyyy') PRD_DATE,to_char(PRD_ORDERED_DATE,'dd/MM/yyyy') PRD_ORDERED_DATE "
                        sql = sql & "             FROM patprocdreqmst"
                        sql = sql & "             WHERE PT_NO   = :ptNo"
                        sql = sql & "             AND VISIT_SLNO     = :visitSlno"
                        sql = sql + "             AND BMC_SLNO      IS NULL"
                        sql = sql + "             AND prc_cancel    IS NULL"
                        cmd.CommandText = sql
                        SetRemoveParameters(cmd, "ptNo", _OpConsultDto.PatientNo, "visitSlno", _OpConsultDto.VisitSlNo)
                        Using oleReader As OracleDataReader = cmd.ExecuteReader()
                            PRDdate.Load(oleReader)
                        End Using
                        If PRDdate.Rows.Count > 0 Then

                            ' Each open ordinary request is handled separately, with its own
                            ' target insurance request found or created on the same day.
                            For Each dr As DataRow In PRDdate.Rows
                                'slno generation    

                                sql = "select MAX(inc_slno) from insprocreqmst "
                                sql = sql & "  where "
                                sql = sql & " do_code=:doCode "
                                sql = sql & " and INC_VSCSLNO=:visitSlno "
                                sql = sql & " and pt_no=:ptNo "
                                sql = sql & " and INS_CANCEL is null"
                                sql = sql & " and INC_CLOSE not in('Y','S','R')"
                                sql = sql + " AND INS_DATE between TO_DATE(:fromDate || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                sql = sql + " AND TO_DATE(:toDate || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                                cmd.CommandText = sql
                                SetRemoveParameters(cmd, "doCode", _OpConsultDto.DoctorCode, "visitSlno", _OpConsultDto.VisitSlNo, "ptNo", visit.PatientNo, "fromDate", dr("PRD_DATE"), "toDate", dr("PRD_DATE"))
                                ' A DBNull result becomes "", which means no insurance request
                                ' exists yet for that day.
                                newInspr = IIf(Not IsDBNull(cmd.ExecuteScalar), cmd.ExecuteScalar, "")
                                If IsDBNull(newInspr) Or newInspr = "" Then
                                    ' A new insurance request number comes from the database
                                    ' generator for the current year and the session's hoCode. An
                                    ' empty result falls back to the four-digit year followed by
                                    ' 000001.
                                    sql = " Select  NVL(gen_ins_proc_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),:hoCode),0) from dual"
                                    cmd.CommandText = sql
                                    SetRemoveParameters(cmd, "hoCode", HttpContext.Current.Session("hoCode"))
                                    newPRSlno = cmd.ExecuteScalar & ""
                                    If newPRSlno = "" Then
                                        newPRSlno = CStr(DateTime.Today.Year) & "000001"
                                    End If


                                    ' Creates the insurance request master on the ordinary
                                    ' request's date, with INS_PRIORITY 'N' and INC_CLOSE 'N', so
                                    ' the lookup above can find it as open.
                                    sql = " insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, INS_PRIORITY, VSC_SLNO,US_CODE,INC_CLOSE,INC_MHCODE,IND_ORDERED_DATE,INC_VSCSLNO,INC_eAuthFileName) "
                                    sql = sql & "values( "
                                    sql = sql & " :incSlno,"
                                    sql = sql & " :insSlno,"
                                    sql = sql & " :ptNo,"
                                    sql = sql & "  to_date(:insDate,'dd/MM/yyyy'),"
                                    sql = sql & " :ouCode,"
                                    sql = sql & " :doCode,"
                                    sql = sql & " 'N',"
                                    sql = sql & " :vscSlno,"
                                    sql = sql & " :usCode,'N',:hoCode,"

                                    ' The :orderedDate placeholder is written only when the
                                    ' ordered date is present, so the SQL text and the bound
                                    ' parameters stay in step.
                                    If Not IsDBNull(dr("PRD_ORDERED_DATE")) Then
                                        sql = sql & "  to_date(:orderedDate,'dd/MM/yyyy'),"
                                    Else
                                        sql = sql & "  NULL,"
                                    End If

                                    sql = sql & " :visitSlno,:eAuthFileName"
                                    sql = sql & " )"
                                    cmd.CommandText = sql
                                    SetRemoveParameters(cmd, "incSlno", newPRSlno, "insSlno", visit.InsuranceNo, "ptNo", _OpConsultDto.PatientNo, "insDate", dr("PRD_DATE"), "ouCode", ouCode, "doCode", _OpConsultDto.DoctorCode, "vscSlno", visit.VisitSlNoUnique, "usCode", HttpContext.Current.Session("usercode"), "hoCode", HttpContext.Current.Session("hoCode"), "visitSlno", _OpConsultDto.VisitSlNo, "eAuthFileName", _OpConsultDto.eAuthFileName)
                                    ' Added after SetRemoveParameters, because that call clears
                                    ' the collection and would remove this parameter.
                                    If Not IsDBNull(dr("PRD_ORDERED_DATE")) Then
                                        cmd.Parameters.Add("orderedDate", OracleType.VarChar).Value = CStr(dr("PRD_ORDERED_DATE"))
                                    End If
                                    cmd.ExecuteNonQuery()
                                End If

                                ' Candidates from investigations are insured, unbilled,
                                ' NotApproved or NotRequired, and not already sent for approval.
                                ' The first column is renamed Pd_Code so that every source uses
                                ' the same key column.
                                If INVdt.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").Length > 0 Then
                                    FinalINV = INVdt.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").CopyToDataTable()
                                    FinalINV.Columns(0).ColumnName = "Pd_Code"
                                End If

                                ' Saved procedure candidates are insured, unbilled, and not
                                ' already requested for approval.
                                If SavedData.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").Length > 0 Then
                                    FinalProd = SavedData.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").CopyToDataTable()
                                End If
                                If DentalDtls.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").Length > 0 Then
                                    FinalPRODdt = DentalDtls.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").CopyToDataTable()
                                    ' The dental columns are renamed to Pd_Code and SC_CODE so
                                    ' that they line up with the other tables when merged.
                                    FinalPRODdt.Columns("PdCode").ColumnName = "Pd_Code"
                                    FinalPRODdt.Columns("SchemeCode").ColumnName = "SC_CODE"
                                End If
                                ' Merging puts all candidate procedure codes into FinalINV, so one
                                ' loop handles investigations, procedures and dental items alike.
                                FinalINV.Merge(FinalProd)
                                FinalINV.Merge(FinalPRODdt)
                                For Each FinalDR As DataRow In FinalINV.Rows
                                    Dim pr_slno As String = ""
                                    sql = "   SELECT "
                                    sql = sql & "     PR_SLNO "
                                    sql = sql & "     FROM patprocdreqdet "
                                    ' Confirms the candidate code sits on this ordinary request as
                                    ' unbilled, unmarked and not rejected. An empty pr_slno means
                                    ' there is nothing to move.
                                    sql = sql & "     WHERE pr_slno=:prSlno"
                                    sql = sql & "     AND BMC_SLNO          IS NULL"
                                    sql = sql & "     AND (NVL(pac_mark,'N') ='N'"
                                    sql = sql & "     AND NVL(PAC_REJECT,'N')='N')"
                                    sql = sql & "     AND PD_CODE =:pdCode "
                                    cmd.CommandText = sql
                                    SetRemoveParameters(cmd, "prSlno", dr("PR_SLNO"), "pdCode", FinalDR("Pd_Code"))
                                    pr_slno = IIf(Not IsDBNull(cmd.ExecuteScalar), cmd.ExecuteScalar, "")

                                    If pr_slno <> "" Then
                                        Dim targetSlno As String
                                        ' The target is the newly generated number when no
                                        ' same-day insurance request existed, and otherwise the
                                        ' one that was found.
                                        If IsDBNull(newInspr) Or newInspr = "" Then
                                            targetSlno = newPRSlno
                                        Else
                                            targetSlno = newInspr
                                        End If

                                        ' Any existing insurance detail for the code in the target
                                        ' request is deleted first, so the insert below leaves
                                        ' only one row per code.
                                        sql = "DELETE FROM INSPROCREQdetl WHERE INC_SLNO="
                                        sql = sql & "    :incSlno"
                                        sql = sql & " AND PD_CODE =:pdCode AND IDC_MHCODE=:hoCode"
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "incSlno", targetSlno, "pdCode", FinalDR("Pd_Code"), "hoCode", HttpContext.Current.Session("HoCode"))
                                        cmd.ExecuteNonQuery()


                                        ' Copies the ordinary detail into the insurance request.
                                        ' LB_CODE is read from the ordinary master because the
                                        ' detail row has no lab column.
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
                                        sql = sql & "    :incSlno,"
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
                                        sql = sql & "     WHERE pr_slno =:prSlno"
                                        sql = sql & "     AND BMC_SLNO          IS NULL"
                                        sql = sql & "     AND (NVL(pac_mark,'N') ='N'"
                                        sql = sql & "     AND NVL(PAC_REJECT,'N')='N')"
                                        sql = sql & "     AND PD_CODE =:pdCode "
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "incSlno", targetSlno, "prSlno", pr_slno, "pdCode", FinalDR("Pd_Code"))
                                        cmd.ExecuteNonQuery()
                                        ' Removes the copied ordinary detail with the same filter
                                        ' used for the copy, so only rows that were moved are
                                        ' deleted.
                                        sql = " Delete"
                                        sql = sql & " FROM patprocdreqdet"
                                        sql = sql & "     WHERE pr_slno =:prSlno"
                                        sql = sql & " AND BMC_SLNO IS NULL"
                                        sql = sql & " AND (NVL(pac_mark,'N') ='N'"
                                        sql = sql & " AND NVL(PAC_REJECT,'N')='N')"
                                        sql = sql & "     AND PD_CODE =:pdCode "
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "prSlno", pr_slno, "pdCode", FinalDR("Pd_Code"))
                                        cmd.ExecuteNonQuery()
                                        sql = "   SELECT count(*)"
                                        sql = sql & "     FROM patprocdreqdet "
                                        sql = sql & "     WHERE pr_slno =:prSlno"
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "prSlno", pr_slno)
                                        cnt = CInt(cmd.ExecuteScalar)
                                        ' An ordinary master left with no detail rows is deleted.
                                        If cnt = 0 Then
                                            sql = " Delete "
                                            sql = sql & " FROM patprocdreqmst"
                                            sql = sql & " WHERE pr_slno =:prSlno"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "prSlno", pr_slno)
                                            cmd.ExecuteNonQuery()

                                        End If
                                        ' Moves the exam row from the ordinary request to the
                                        ' insurance request and marks it as needing approval.
                                        sql = "update PatProcdReqExamdetl set "
                                        sql = sql & "  SC_APPROVALREQ='Y', "
                                        sql = sql & "   PR_SLNO = NULL ,"
                                        sql = sql & "   INC_SLNO = "
                                        sql = sql & "    :incSlno"
                                        sql = sql & "   WHERE "
                                        sql = sql & "   PR_SLNO =:prSlno "
                                        sql = sql & "   AND PD_CODE=:pdCode "
                                        sql = sql & "   AND PT_NO = :ptNo "
                                        sql = sql & "   AND DO_CODE=:doCode "
                                        sql = sql & "   AND  VSC_SLNO=:vscSlno "
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "incSlno", targetSlno, "prSlno", pr_slno, "pdCode", FinalDR("Pd_Code"), "ptNo", _OpConsultDto.PatientNo, "doCode", _OpConsultDto.DoctorCode, "vscSlno", _OpConsultDto.VisitSlNo)
                                        cmd.ExecuteNonQuery()

                                        ' The approval flag is also set on the consultation's
                                        ' OPPATIENTINVGST rows for this code, matched by OPN_KEY
                                        ' rather than the line number.
                                        sql = " update " & sClinicalUser & "oppatientinvgst set SC_APPROVALREQ='Y' where OPN_KEY=:opnKey and "

                                        sql = sql & " PD_CODE=:pdCode"
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "opnKey", _OpConsultDto.OpnKey, "pdCode", FinalDR("Pd_Code"))
                                        cmd.ExecuteNonQuery()

                                        ' FUTUREINVGSTREQ is kept in step with OPPATIENTINVGST for
                                        ' the same OPN_KEY and code.
                                        sql = " update " & sClinicalUser & "FUTUREINVGSTREQ set SC_APPROVALREQ='Y' where OPN_KEY=:opnKey and "
                                        sql = sql & " PD_CODE=:pdCode"
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "opnKey", _OpConsultDto.OpnKey, "pdCode", FinalDR("Pd_Code"))
                                        cmd.ExecuteNonQuery()

                                    End If
                                Next
                            Next
                        End If
                    Else

                        ' Within the limit, every open insurance request of the visit is reviewed
                        ' regardless of date, so that procedures which no longer need approval can
                        ' be moved back.
                        Dim INSdate As New DataTable
                        sql = "select inc_slno,to_char(INS_DATE,'dd/MM/yyyy')INS_DATE,to_char(IND_ORDERED_DATE,'dd/MM/yyyy') IND_ORDERED_DATE  from insprocreqmst "
                        sql = sql & "  where "
                        sql = sql & " do_code=:doCode "
                        sql = sql & " and INC_VSCSLNO=:visitSlno "
                        sql = sql & " and pt_no=:ptNo "
                        sql = sql & " and INS_CANCEL is null"
                        sql = sql & " and INC_CLOSE not in('Y','S','R')"
                        cmd.CommandText = sql
                        SetRemoveParameters(cmd, "doCode", _OpConsultDto.DoctorCode, "visitSlno", _OpConsultDto.VisitSlNo, "ptNo", visit.PatientNo)
                        Using oleReader As OracleDataReader = cmd.ExecuteReader()
                            PRDdate.Load(oleReader)
                        End Using
                        If PRDdate.Rows.Count > 0 Then

                            For Each dr As DataRow In PRDdate.Rows


                                ' Here the candidates are unbilled insured items flagged as
                                ' needing approval and not yet requested.
                                If INVdt.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and OPC_APPReqRequest='N'").Length > 0 Then
                                    FinalINV = INVdt.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and OPC_APPReqRequest='N'").CopyToDataTable()
                                    FinalINV.Columns(0).ColumnName = "Pd_Code"
                                End If

                                If SavedData.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").Length > 0 Then
                                    FinalProd = SavedData.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").CopyToDataTable()
                                    ' Renames OuCode to OutletCode, the column read as the lab
                                    ' code below.
                                    FinalProd.Columns("OuCode").ColumnName = "OutletCode"
                                End If

                                If DentalDtls.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").Length > 0 Then
                                    FinalPRODdt = DentalDtls.Select("Scheme='I' and Billed='N' AND ApprovalRequired='Y' AND poc_appreqrequest='N'").CopyToDataTable()
                                    FinalPRODdt.Columns("PdCode").ColumnName = "Pd_Code"
                                    FinalPRODdt.Columns("SchemeCode").ColumnName = "SC_CODE"
                                End If
                                FinalINV.Merge(FinalProd)
                                FinalINV.Merge(FinalPRODdt)
                                Dim INSDAL_1 As New InvestigationDAL
                                For Each FinalDR As DataRow In FinalINV.Rows
                                    ProsedureApprReqd = ""
                                    ' Each code is checked against its scheme, and only codes
                                    ' reported as "N" (no approval needed) are moved back.
                                    ProsedureApprReqd = INSDAL_1.GetProcedureApprReqd(FinalDR("Pd_Code"), FinalDR("SC_CODE"))

                                    If ProsedureApprReqd = "N" Then
                                        ' Looks for the latest uncancelled ordinary request for
                                        ' this doctor, visit, lab and patient on the insurance
                                        ' request's date. A DBNull or empty result leads to
                                        ' creating one.
                                        sql = "Select MAX(PR_SLNO) from patprocdreqmst where "
                                        sql = sql & " DO_CODE=:doCode "
                                        sql = sql & " and VISIT_SLNO=:visitSlno "
                                        sql = sql & " and LB_CODE=:lbCode "
                                        sql = sql & " and PT_NO=:ptNo "
                                        sql = sql & " AND PRC_CANCEL is null "
                                        sql = sql + " AND PRD_DATE between TO_DATE(:fromDate || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                        sql = sql + " AND TO_DATE(:toDate || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "


                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "doCode", visit.DoctorCode, "visitSlno", _OpConsultDto.VisitSlNo, "lbCode", FinalDR("OutletCode"), "ptNo", visit.PatientNo, "fromDate", dr("INS_DATE"), "toDate", dr("INS_DATE"))
                                        newPRSlno = IIf(Not IsDBNull(cmd.ExecuteScalar), cmd.ExecuteScalar, "")
                                        If IsDBNull(newPRSlno) Or newPRSlno = "" Then
                                            ' Same number rule as for insurance requests, but from
                                            ' gen_procd_req_slno. An empty result falls back to
                                            ' the year followed by 000001.
                                            sql = "   Select  NVL(gen_procd_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),:hoCode),0) from dual"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "hoCode", HttpContext.Current.Session("HoCode"))
                                            newPRSlno = cmd.ExecuteScalar & ""
                                            If newPRSlno = "" Then
                                                newPRSlno = CStr(DateTime.Today.Year) & "000001"
                                            End If


                                            sql = " Insert into patprocdreqmst(PR_SLNO,VISIT_SLNO,PRD_DATE,OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE, "
                                            sql = sql & "     PRD_ORDERED_DATE,"
                                            sql = sql & " PRC_MHCODE,PRC_MODULE,PRC_eAuthFileName) "
                                            sql = sql & " values("
                                            sql = sql & ":prSlno,"
                                            sql = sql & ":visitSlno,"
                                            sql = sql & " to_date(:prdDate,'dd/MM/yyyy'),"
                                            sql = sql & ":ouCode,"
                                            sql = sql & ":doCode,"
                                            sql = sql & ":ptNo,"
                                            sql = sql & ":lbCode,"
                                            sql = sql & ":usCode,"

                                            ' As with the insurance master, the ordered-date
                                            ' placeholder and its parameter at the later step are
                                            ' both added only when the date is present.
                                            If Not IsDBNull(dr("IND_ORDERED_DATE")) Then
                                                sql = sql & " to_date(:orderedDate,'dd/MM/yyyy'),"
                                            Else
                                                sql = sql & " NULL,"
                                            End If

                                            sql = sql & ":hoCode,'',"
                                            sql = sql & " :eAuthFileName)"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "prSlno", newPRSlno, "visitSlno", _OpConsultDto.VisitSlNo, "prdDate", dr("INS_DATE"), "ouCode", ouCode, "doCode", _OpConsultDto.DoctorCode, "ptNo", _OpConsultDto.PatientNo, "lbCode", FinalDR("OutletCode"), "usCode", HttpContext.Current.Session("UserCode"), "hoCode", HttpContext.Current.Session("hoCode"), "eAuthFileName", _OpConsultDto.eAuthFileName)
                                            If Not IsDBNull(dr("IND_ORDERED_DATE")) Then
                                                cmd.Parameters.Add("orderedDate", OracleType.VarChar).Value = CStr(dr("IND_ORDERED_DATE"))
                                            End If
                                            cmd.ExecuteNonQuery()
                                        End If

                                        Dim Inc_slno As String = ""
                                        sql = "   SELECT "
                                        sql = sql & "     INC_SLNO "
                                        sql = sql & "     FROM INSPROCREQdetl "
                                        sql = sql & "     WHERE INC_SLNO=:incSlno "
                                        sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                        sql = sql & "     AND PD_CODE =:pdCode "
                                        cmd.CommandText = sql
                                        SetRemoveParameters(cmd, "incSlno", dr("inc_slno"), "pdCode", FinalDR("Pd_Code"))
                                        ' An empty Inc_slno means the code is not on this
                                        ' insurance request as unmarked, so nothing is moved.
                                        Inc_slno = IIf(Not IsDBNull(cmd.ExecuteScalar), cmd.ExecuteScalar, "")

                                        If Inc_slno <> "" Then
                                            Dim targetSlno As String
                                            ' newInspr is set only in the over-limit branch, so in
                                            ' this branch it stays empty and the target is always
                                            ' newPRSlno.
                                            If IsDBNull(newInspr) Or newInspr = "" Then
                                                targetSlno = newPRSlno
                                            Else
                                                targetSlno = newInspr
                                            End If

                                            ' Clears any existing ordinary detail for the code in
                                            ' the target request before the copy, so only one row
                                            ' remains.
                                            sql = "DELETE FROM patprocdreqdet WHERE PR_SLNO="
                                            sql = sql & "    :prSlno"
                                            sql = sql & " AND PD_CODE =:pdCode "
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "prSlno", targetSlno, "pdCode", FinalDR("Pd_Code"))
                                            cmd.ExecuteNonQuery()


                                            ' Copies the insurance detail back as ordinary detail,
                                            ' with the session user and SYSDATE as the entry
                                            ' stamp.
                                            sql = " Insert into patprocdreqdet("
                                            sql = sql & " PR_SLNO, PD_CODE,REMARKS, PRN_QTY,PRN_ITEMSLNO,PDC_MHCODE,"
                                            sql = sql & " prc_toothno,PRC_MODULE,us_code,PRD_ENTdate,PROCEDURE_PRIORITY) "
                                            sql = sql & "   SELECT"
                                            sql = sql & "    :prSlno,"
                                            sql = sql & " PD_CODE,"
                                            sql = sql & " REMARKS,"
                                            sql = sql & " PRN_QTY,PRN_ITEMSLNO,IDC_MHCODE,"
                                            sql = sql & " inc_toothno,"
                                            sql = sql & "'',"
                                            sql = sql & ":usCode,"
                                            sql = sql & " sysdate,INC_PRIORITY"
                                            sql = sql & "     FROM INSPROCREQdetl"
                                            sql = sql & "     WHERE INC_slno =:incSlno"
                                            sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                            sql = sql & "     AND PD_CODE =:pdCode "
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "prSlno", targetSlno, "usCode", HttpContext.Current.Session("usercode"), "incSlno", Inc_slno, "pdCode", FinalDR("Pd_Code"))
                                            cmd.ExecuteNonQuery()
                                            ' Deletes only the unmarked insurance rows that were
                                            ' just copied.
                                            sql = " Delete"
                                            sql = sql & " FROM INSPROCREQdetl"
                                            sql = sql & "     WHERE INC_slno =:incSlno"
                                            sql = sql & "     AND NVL(INS_mark,'N') ='N'"
                                            sql = sql & "     AND PD_CODE =:pdCode "
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "incSlno", Inc_slno, "pdCode", FinalDR("Pd_Code"))
                                            cmd.ExecuteNonQuery()
                                            sql = "   SELECT count(*)"
                                            sql = sql & "     FROM INSPROCREQdetl "
                                            sql = sql & "     WHERE INC_slno =:incSlno"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "incSlno", Inc_slno)
                                            cnt = CInt(cmd.ExecuteScalar)
                                            ' An insurance master left with no detail rows is
                                            ' deleted.
                                            If cnt = 0 Then
                                                sql = " Delete "
                                                sql = sql & " FROM insprocreqmst"
                                                sql = sql & " WHERE INC_slno =:incSlno"
                                                cmd.CommandText = sql
                                                SetRemoveParameters(cmd, "incSlno", Inc_slno)
                                                cmd.ExecuteNonQuery()

                                            End If
                                            ' Points the exam row back at the ordinary request and
                                            ' clears its insurance number and approval flag.
                                            sql = "update PatProcdReqExamdetl set "
                                            sql = sql & "  SC_APPROVALREQ='N', "
                                            sql = sql & "   INC_SLNO = NULL ,"
                                            sql = sql & "   PR_SLNO = "
                                            sql = sql & "    :prSlno"
                                            sql = sql & "   WHERE "
                                            sql = sql & "   INC_SLNO =:incSlno "
                                            sql = sql & "   AND PD_CODE=:pdCode "
                                            sql = sql & "   AND PT_NO = :ptNo "
                                            sql = sql & "   AND DO_CODE=:doCode "
                                            sql = sql & "   AND  VSC_SLNO=:vscSlno "
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "prSlno", targetSlno, "incSlno", Inc_slno, "pdCode", FinalDR("Pd_Code"), "ptNo", _OpConsultDto.PatientNo, "doCode", _OpConsultDto.DoctorCode, "vscSlno", _OpConsultDto.VisitSlNo)
                                            cmd.ExecuteNonQuery()

                                            ' Clears the approval flag on the consultation's
                                            ' OPPATIENTINVGST and FUTUREINVGSTREQ rows for this
                                            ' code.
                                            sql = " update " & sClinicalUser & "oppatientinvgst set SC_APPROVALREQ='N' where OPN_KEY=:opnKey and "

                                            sql = sql & " PD_CODE=:pdCode"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "opnKey", _OpConsultDto.OpnKey, "pdCode", FinalDR("Pd_Code"))
                                            cmd.ExecuteNonQuery()

                                            sql = " update " & sClinicalUser & "FUTUREINVGSTREQ set SC_APPROVALREQ='N' where OPN_KEY=:opnKey and "
                                            sql = sql & " PD_CODE=:pdCode"
                                            cmd.CommandText = sql
                                            SetRemoveParameters(cmd, "opnKey", _OpConsultDto.OpnKey, "pdCode", FinalDR("Pd_Code"))
                                            cmd.ExecuteNonQuery()

                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If

                End If
            End If

            ' Commits only a transaction this call began; a caller-supplied transaction is left
            ' for the caller to commit.
            If trnflg Then
                _oleDbTrans.Commit()
            End If
            If cnflg Then
                _sqlCon.Close()
            End If
            Return Lab

        Catch ex As Exception
            ' Rolls back only a transaction this call began, so a caller's transaction stays
            ' intact for the caller to handle.
            If trnflg Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If
            ' Logging reads HttpContext.Current.Request, so this handler depends on running inside
            ' a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " _
                                          & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The Boolean False is converted to the String return type, so callers get its string
            ' form and not "BL" or Nothing.
            Return False
        Finally
            ' The command is disposed only when this call began the transaction; the connection is
            ' disposed only when this call opened it.
            If trnflg Then
                cmd.Dispose()
            End If
            If cnflg Then
                _sqlCon.Dispose()
            End If
        End Try

    End Function

    ''' <summary>
    ''' Rebinds the shared command's parameters from alternating name and value arguments. Every
    ''' value is bound as VarChar, with Nothing or DBNull sent as DBNull and anything else converted
    ''' by CStr. Dates therefore travel as text, which is why the SQL wraps them in TO_DATE. The
    ''' loop stops at Length - 2, so five items bind two parameters and an unpaired last name is
    ''' ignored. An empty list just clears the collection.
    ''' </summary>
    Private Shared Sub SetRemoveParameters(ByVal command As OracleCommand, ByVal ParamArray namesAndValues() As Object)
        command.Parameters.Clear()
        For i As Integer = 0 To namesAndValues.Length - 2 Step 2
            Dim parameter As OracleParameter = command.Parameters.Add(CStr(namesAndValues(i)), OracleType.VarChar)
            Dim value As Object = namesAndValues(i + 1)
            If value Is Nothing OrElse IsDBNull(value) Then
                parameter.Value = DBNull.Value
            Else
                parameter.Value = CStr(value)
            End If
        Next
    End Sub
End Class
