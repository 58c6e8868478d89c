' Saves a visit's dental order lines inside one Oracle transaction. When asked, it also moves
' pending items between insurance requests and procedure requests, depending on the insurance
' outpatient limit. SaveDentalOrder first finds or creates the consultation. It then clears and
' rewrites insurance request rows (insprocreqmst/insprocreqdetl) and procedure request rows
' (PATPROCDREQMST/PATPROCDREQDET) from the input list, writing or updating a PATDENTALORDERDETL
' row per item plus a single periodonticsconsult header. Every SQL statement written here runs on
' one OracleCommand, and the three helpers at the end bind values to :p0, :p1 and onwards by
' position, then clear them. The optional connection and transaction decide ownership: only a
' transaction begun here is committed, rolled back or has its connection disposed here. Session
' values and the error log read HttpContext.Current, so each call needs a live web request.
Imports System.Data.SqlClient
Imports System.IO
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class DentalOrderingDAL

#Region " Methods "

    ''' <summary>
    ''' Save Patient Dental Order and Patient Equipments.
    ''' </summary>
    ''' <returns></returns>
    ''' <remarks></remarks>
    Public Function SaveDentalOrder(ByVal _invDtoList As List(Of DentalGraphicalDto), ByVal _OpConsultDto As OpConsultDto, ByVal bSendRequest As Boolean, Optional ByVal GISlno As Long = 0, Optional ByVal strDelFlag As String = "0", Optional ByVal _OleConn As OracleClient.OracleConnection = Nothing, Optional ByVal _oleDbTrans As OracleClient.OracleTransaction = Nothing) As Boolean
        ' GISlno 0 means no periodonticsconsult header exists yet, so the first new order line
        ' inserts one. strDelFlag "1" skips all order-line writing and leaves only the approval
        ' pass. bSendRequest turns that pass on for insured visits. Because GISlno is passed
        ' ByVal, a number assigned inside this method never reaches the caller.
        Dim _oleDbCmd As New OracleClient.OracleCommand
        Dim clsAppSettings As New AppSettings
        Dim strFuncCode As String
        Dim strSQLQueryString As String
        Dim objSettingsDAL As New SettingsDAL
        Dim _OpConsultDAL As New OpConsultDAL
        Dim _OpConsult As New OpConsultDto
        Dim _OpConsultdto1 As New OpConsultDto
        ' _OpConsultDto is reassigned at the consultation step below, so this variable keeps hold
        ' of the caller's argument; the insurance master insert takes its Priority from here, not
        ' from a looked-up consultation.
        _OpConsultdto1 = _OpConsultDto

        Dim objVisitDAL As New VisitDAL
        Dim _VisitDto As New VisitDto


        ' Receives count(*) results through VB's implicit conversion; a value of 0 is what
        ' triggers deletion of a master that has no detail rows left.
        Dim intMasSlNo As Integer
        Dim Visitdt As DateTime
        Dim serverDate As Double
        Dim insSlno As String = ""
        Dim dodSlNo As String = ""
        Dim OutletCode As String = ""
        Dim clsDBFunctions As New ClassDbFunctions
        Dim poSLNo As String
        Dim quantity As Double
        Dim CloseSlNo As String
        Dim OrderedDate As Date
        Dim prdSlno As String
        ' pd_code, together with DepartmentCode and enddate below, holds the previous item's
        ' values in the procedure-request loop. The two strings start as Nothing, which VB
        ' compares as equal to empty text, and enddate starts at DateTime.MinValue.
        Dim pd_code As String
        Dim serverDatetime As Date
        Dim serverDatetime2 As Date
        Dim serverdatetime1 As Date
        Dim outlet As String
        Dim DepartmentCode As String
        Dim enddate As Date
        Dim j As Integer
        Dim blnRtn As Boolean = False
        Dim GIinvcode As String
        ' result becomes True only when this call begins the transaction, and it then gates the
        ' commit, the rollback and disposal of the connection.
        Dim result As Boolean = False
        Try
            'Start of GI Periodontics
            strFuncCode = clsAppSettings.GetClinicalUser

            ' Neither lookup is given _OleConn or the transaction, so both run outside the
            ' transaction begun below.
            _OpConsult = _OpConsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")

            _VisitDto = objVisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")

            ' An empty VisitSlNo means no visit came back. The throw happens before any
            ' transaction is begun, so result is still False and the catch block only logs.
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If

            ' Ownership follows the transaction, not the connection: a caller that passes a
            ' connection but no transaction gets a transaction begun here, and that connection is
            ' then closed after commit and disposed in Finally.
            If IsNothing(_OleConn) Then
                _OleConn = New OracleClient.OracleConnection
                _OleConn.ConnectionString = clsAppSettings.GetConnectionStringForFunc()
                _OleConn.Open()
            End If
            _oleDbCmd.Connection = _OleConn

            ' A caller-supplied transaction makes the caller responsible for commit and rollback;
            ' this method only writes inside it and, on error, returns False without undoing
            ' anything.
            If IsNothing(_oleDbTrans) Then
                _oleDbTrans = _OleConn.BeginTransaction
                result = True
            End If
            ' OracleClient refuses to run a command on a connection with a pending transaction
            ' unless the command carries it, so this one assignment covers every statement below.
            _oleDbCmd.Transaction = _oleDbTrans

            'Save OpConsultataion
            If _OpConsult.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDAL.SaveByOracleConnection(_OpConsultDto, _OleConn, _oleDbTrans, "")
            Else
                _OpConsultDto = _OpConsult
            End If

            'Checking Op Consultation successful
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' Appending empty text turns a missing row or a NULL into empty text, which sends the
            ' lookup to the fallback outlet whose ouc_desc is CLINICAL. The result is spliced into
            ' later inserts as OU_CODE or ou_code.
            strSQLQueryString = "select CPC_OUCODE from " & strFuncCode & "clinicalparam where MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
            _oleDbCmd.CommandText = strSQLQueryString
            OutletCode = _oleDbCmd.ExecuteScalar & ""
            If OutletCode = "" Then
                strSQLQueryString = " select ou_code from outlet where ouc_desc='CLINICAL' "
                _oleDbCmd.CommandText = strSQLQueryString
                OutletCode = _oleDbCmd.ExecuteScalar
            End If
            ' Any flag other than "1" (the default is "0") rebuilds the order rows; "1" goes
            ' straight to the optional approval pass and the commit.
            If strDelFlag <> "1" Then
                ' The insurance branch runs only when the visit has an insurance number; the
                ' procedure-request block after it runs for every visit, insured or not.
                If _VisitDto.InsuranceNo <> "" Then
                    Dim Inssiumlno As String = ""
                    Dim inv_grup_add As New List(Of DentalGraphicalDto)

                    inv_grup_add = New List(Of DentalGraphicalDto)
                    ' Items without a pr_slno are the ones written in this branch. The loop below
                    ' compares each item's pd_code with the previous item's, so this sort order
                    ' decides which items share one insurance detail row.
                    inv_grup_add = (From T1 In _invDtoList
                                    Where T1.pr_slno = ""
                                    Order By T1.pod_date, T1.lb_CODE, T1.poc_Remarks, T1.Approvalrequired).ToList


                    Dim serverDtTm As String

                    serverDtTm = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & ""
                    clsDBFunctions.ConvertToDate(serverDtTm, serverDatetime, "dd/MM/yyyy HH:mm:ss")
                    Dim secondTime As String
                    secondTime = 0
                    Dim inv_grups As New List(Of DentalGraphicalDto)
                    inv_grups = New List(Of DentalGraphicalDto)
                    ' Items that already have a pr_slno are used here only to clear their old
                    ' insurance detail rows.
                    inv_grups = (From T1 In _invDtoList
                                 Where T1.pr_slno <> ""
                                 Order By T1.lb_CODE, T1.pod_date, T1.pd_code).ToList
                    ' The detail row goes first and the master only when count(*) reaches 0, so a
                    ' master that still holds other codes survives. Example: a master with
                    ' pd_codes A and B loses A and stays, because one row remains.
                    ' ExecuteBoundScalar also runs the DELETEs; their result is ignored.
                    For Each dtoCst As DentalGraphicalDto In inv_grups
                        If dtoCst.inc_slno <> "" Then
                            strSQLQueryString = " delete from insprocreqdetl where INC_SLNO  = :p0 AND pd_code=:p1 "
                            ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, dtoCst.inc_slno, dtoCst.pd_code)

                            strSQLQueryString = "select count(*) from insprocreqdetl where INC_SLNO =:p0"
                            intMasSlNo = ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, dtoCst.inc_slno)
                            If intMasSlNo = 0 Then
                                strSQLQueryString = " delete from insprocreqmst where INC_SLNO = :p0"
                                ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, dtoCst.inc_slno)
                            End If
                        End If
                    Next

                    ' Items about to be rewritten drop their existing insurance detail first, so
                    ' the inserts below do not add a second row for the same inc_slno and pd_code.
                    For Each NewdtoCst As DentalGraphicalDto In inv_grup_add
                        If NewdtoCst.inc_slno <> "" Then
                            strSQLQueryString = " delete from insprocreqdetl where INC_SLNO  = :p0 AND pd_code=:p1 "
                            ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, NewdtoCst.inc_slno, NewdtoCst.pd_code)

                            strSQLQueryString = "select count(*) from insprocreqdetl where INC_SLNO =:p0"
                            intMasSlNo = ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, NewdtoCst.inc_slno)
                            If intMasSlNo = 0 Then
                                strSQLQueryString = " delete from insprocreqmst where INC_SLNO = :p0"
                                ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, NewdtoCst.inc_slno)

                            End If
                        End If
                    Next


                    ' VB locals declared without an initializer inside a loop body keep their
                    ' value from the previous pass. That is how pdCode carries the previous item's
                    ' pd_code into the check after label b.
                    For Each dtoCst As DentalGraphicalDto In inv_grup_add
                        Dim i As Integer
                        Dim NewInv As String
                        Dim newOrdFlg As String

                        Dim pdCode As String
                        Dim reqOrdFlg As String
                        Dim InvOrd As String

                        NewInv = ""


                        ' Looks for the newest open, not yet ordered insurance master of this
                        ' doctor, visit and patient. NOT IN also excludes rows whose INC_CLOSE is
                        ' NULL, so only masters holding a value such as the 'N' written below
                        ' qualify.
                        strSQLQueryString = "select max(inc_slno) from insprocreqmst "
                        strSQLQueryString = strSQLQueryString & "  where "
                        strSQLQueryString = strSQLQueryString & " do_code=:p0 "
                        strSQLQueryString = strSQLQueryString & " and INC_VSCSLNO=:p1 "
                        strSQLQueryString = strSQLQueryString & " and pt_no=:p2  "
                        strSQLQueryString = strSQLQueryString & " and ind_ordered_date is null "
                        strSQLQueryString = strSQLQueryString & " and INS_CANCEL is null"
                        strSQLQueryString = strSQLQueryString & " and INC_CLOSE not in('Y','S','R')"
                        BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.PatientNo})
                        ' MAX over no rows still returns one NULL, so the DBNull test maps "no
                        ' master" to empty text. IIf evaluates both branches, so the query runs
                        ' twice.
                        NewInv = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                        _oleDbCmd.Parameters.Clear()
                        ' A master that was found is reused for items on or before the visit date;
                        ' without one, newOrdFlg "0" forces a new master below.
                        If NewInv <> "" Then
                            newOrdFlg = "1"
                            InvOrd = NewInv
                        Else
                            newOrdFlg = "0"
                        End If

                        ' A new master is made for every item dated after the visit date, and for
                        ' any item when no open master was found. Example: with the visit on day
                        ' 10, an item dated day 12 always enters, and one dated day 10 enters only
                        ' if the lookup came back empty.
                        If dtoCst.pod_date > _OpConsultDto.VisitDate Or newOrdFlg = "0" Then

                            If inv_grup_add.Count > 0 Then


                                ' The next INC_SLNO comes from gen_ins_proc_req_slno, called with
                                ' the current year and the session HoCode. It is kept as text and
                                ' spliced into SQL inside quotes.
                                strSQLQueryString = "   Select  NVL(gen_ins_proc_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & HttpContext.Current.Session.Item("hoCode") & "'),0) from dual"
                                _oleDbCmd.CommandText = strSQLQueryString
                                InvOrd = _oleDbCmd.ExecuteScalar & ""
                                ' Fallback when the call yields nothing: the four-digit current
                                ' year followed by 000001, ten characters in all.
                                If InvOrd = "" Then
                                    Dim Toyear As String = DateTime.Today.Year
                                    InvOrd = Toyear & "000001"
                                End If

                                ' A future-dated item first tries to join a master that was
                                ' already ordered for the same calendar day, so items scheduled
                                ' together share one request.
                                If (dtoCst.pod_date > _OpConsultDto.VisitDate) Then


                                    Dim NewInv1 As String
                                    NewInv1 = ""

                                    strSQLQueryString = "select max(inc_slno) from insprocreqmst "
                                    strSQLQueryString = strSQLQueryString & "  where "
                                    strSQLQueryString = strSQLQueryString & " do_code=:p0 "
                                    strSQLQueryString = strSQLQueryString & " and INC_VSCSLNO=:p1 "
                                    strSQLQueryString = strSQLQueryString & " and pt_no=:p2 "
                                    strSQLQueryString = strSQLQueryString & " and ind_ordered_date is not null "
                                    strSQLQueryString = strSQLQueryString & " and INS_CANCEL is null"
                                    strSQLQueryString = strSQLQueryString & " and INC_CLOSE not in('Y','S','R')"
                                    ' The window from 00:00:00 to 23:59:59 on pod_date matches any
                                    ' INS_DATE that day whatever its time. Both ends use the
                                    ' invariant culture so they fit the dd/MM/yyyy mask.
                                    strSQLQueryString = strSQLQueryString & " and INS_DATE between to_date('" & dtoCst.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                                    strSQLQueryString = strSQLQueryString & " and to_date('" & dtoCst.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

                                    BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.PatientNo})
                                    NewInv1 = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                                    _oleDbCmd.Parameters.Clear()
                                    ' A match reuses that master and jumps to label b, which skips
                                    ' the insert and leaves pdCode as it was. Example: of two
                                    ' items dated day 12, the first inserts a master with
                                    ' IND_ORDERED_DATE set, and the second finds it here and joins
                                    ' it.
                                    If NewInv1 <> "" Then
                                        InvOrd = NewInv1
                                        GoTo b

                                    End If

                                End If

                            End If
                            ' IND_ORDERED_DATE and its SYSDATE value are added under the same
                            ' condition tested twice, so the column list and the VALUES list must
                            ' be changed together.
                            strSQLQueryString = " insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, INS_PRIORITY, VSC_SLNO,US_CODE,INC_CLOSE,INC_MHCODE,INC_VSCSLNO"
                            If dtoCst.pod_date > _OpConsultDto.VisitDate Then
                                strSQLQueryString = strSQLQueryString & ",IND_ORDERED_DATE) "
                            Else
                                strSQLQueryString = strSQLQueryString & ") "
                            End If
                            strSQLQueryString = strSQLQueryString & "values( "
                            ' InvOrd and OutletCode are spliced in as quoted text; every other
                            ' value goes through :p0 to :p5 and must be passed in that order.
                            strSQLQueryString = strSQLQueryString & "'" + InvOrd + "',"
                            strSQLQueryString = strSQLQueryString & ":p0,"
                            strSQLQueryString = strSQLQueryString & ":p1,"
                            strSQLQueryString = strSQLQueryString & "TO_DATE('" & dtoCst.pod_date.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                            strSQLQueryString = strSQLQueryString & "'" & OutletCode & "',"
                            strSQLQueryString = strSQLQueryString & ":p2,"
                            strSQLQueryString = strSQLQueryString & ":p3,"
                            strSQLQueryString = strSQLQueryString & ":p4,"
                            strSQLQueryString = strSQLQueryString & "'" & HttpContext.Current.Session("UserCode") & "','N','" & HttpContext.Current.Session("hoCode") & "',:p5"

                            If dtoCst.pod_date > _OpConsultDto.VisitDate Then
                                strSQLQueryString = strSQLQueryString & ",sysdate)"
                            Else
                                strSQLQueryString = strSQLQueryString & ")"
                            End If
                            ' The bound values are :p0 InsuranceNo into INS_SLNO, :p1 PatientNo,
                            ' :p2 DoctorCode, :p3 the caller's Priority, :p4 VisitSlNoUnique into
                            ' VSC_SLNO and :p5 VisitSlNo into INC_VSCSLNO.
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _VisitDto.InsuranceNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, _OpConsultdto1.Priority, _VisitDto.VisitSlNoUnique, _OpConsultDto.VisitSlNo)
                            ' Clearing pdCode after a new master makes the next comparison true.
                            ' The first item of every new master therefore always passes the check
                            ' at label b, even when its pd_code equals the previous item's.
                            pdCode = ""
                            newOrdFlg = "1"
                        End If
b:
                        ' A detail row is considered when the pd_code differs from the previous
                        ' item's or the item is future-dated. A repeated pd_code on or before the
                        ' visit date adds nothing, because its quantity was already summed into
                        ' the earlier row.
                        If dtoCst.pd_code <> pdCode Or dtoCst.pod_date > _OpConsultDto.VisitDate Then
                            Dim quantity1 As Double
                            quantity1 = 0

                            ' Future items sum quantities of the same date and pd_code; the others
                            ' sum by pd_code and ResultSlno. Example: two adjacent non-future
                            ' items with pd_code X, quantities 1 and 2 and the same ResultSlno
                            ' give one row with 3, and the second item is skipped by the check
                            ' above.
                            quantity1 = (From T1 In inv_grup_add
                                         Where (dtoCst.pod_date > _OpConsultDto.VisitDate And T1.pod_date = dtoCst.pod_date And T1.pd_code = dtoCst.pd_code) Or (dtoCst.pod_date <= _OpConsultDto.VisitDate And T1.pd_code = dtoCst.pd_code And T1.ResultSlno = dtoCst.ResultSlno)
                                         Select T1.pon_qty).Sum()


                            ' Surfaces come from the whole input list, including items with a
                            ' pr_slno, and are joined after Distinct, so M, D, M gives "M,D". That
                            ' string is stored in INC_TOOTHNO.
                            Dim Surafcesarray() As String = (From T2 In _invDtoList
                                                             Where (dtoCst.pod_date > _OpConsultDto.VisitDate And T2.pod_date = dtoCst.pod_date And T2.pd_code = dtoCst.pd_code) Or (dtoCst.pod_date <= _OpConsultDto.VisitDate And T2.pd_code = dtoCst.pd_code)
                                                             Select T2.Surfaces).Distinct().ToArray()

                            Dim Supersurface As String = String.Join(",", Surafcesarray)
                            ' In this loop, only items with Approvalrequired "Y" get an insurance
                            ' detail row; the order line below is written for every item.
                            If dtoCst.Approvalrequired = "Y" Then

                                strSQLQueryString = " insert into insprocreqdetl(INC_SLNO, PD_CODE, PRN_QTY, LB_CODE, REMARKS,IDC_MHCODE,INC_TOOTHNO) "
                                strSQLQueryString = strSQLQueryString & "values( "
                                strSQLQueryString = strSQLQueryString & ":p0,"
                                strSQLQueryString = strSQLQueryString & ":p1,"
                                strSQLQueryString = strSQLQueryString & ":p2,"
                                strSQLQueryString = strSQLQueryString & ":p3,"
                                strSQLQueryString = strSQLQueryString & ":p4,:p5,:p6)"
                                ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, InvOrd, dtoCst.pd_code, quantity1, dtoCst.lb_CODE, dtoCst.poc_Remarks, HttpContext.Current.Session("hoCode") & "", Supersurface)

                            End If

                        End If
                        ' An empty po_slno marks a new order line; otherwise the existing
                        ' PATDENTALORDERDETL row is updated in the Else branch.
                        If dtoCst.po_slno = "" Then
                            ' FN_patdentalorderdetl_SLNO gets pod_date's year and the session
                            ' HoCode, while the fallback below uses today's year.
                            strSQLQueryString = " Select  FN_patdentalorderdetl_SLNO (" & dtoCst.pod_date.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                            _oleDbCmd.CommandText = strSQLQueryString
                            poSLNo = _oleDbCmd.ExecuteScalar & ""
                            If poSLNo = "" Then
                                Dim Toyear As String = DateTime.Today.Year
                                poSLNo = Toyear & "000001"
                            End If

                            ' Of the twenty-one columns, POD_DATE is spliced as dd/MM/yyyy text
                            ' and POD_EDTDATE takes SYSDATE. The other nineteen match :p0 to :p18
                            ' in order, with :p11 carrying InvOrd into INC_SLNO. Appending empty
                            ' text turns Nothing into empty text, which the binder stores as NULL.
                            strSQLQueryString = " INSERT INTO PATDENTALORDERDETL(PO_SLNO,POD_DATE,PT_NO,VSC_SLNO,DO_CODE,US_CODE,POD_EDTDATE,OPN_KEY,POC_PDCODE,PD_SLNO,PD_CODE,PON_QTY,POC_REMARKS,INC_SLNO,PDC_APPROVALREQUIRED,PDC_MHCODE,poc_surface,poc_toothno,poc_COORDS,poc_appreqrequest,PON_RATE) "
                            strSQLQueryString = strSQLQueryString + " VALUES(:p0,to_date('" & dtoCst.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),:p1,:p2,:p3,:p4,SYSDATE,:p5, "
                            strSQLQueryString = strSQLQueryString & " :p6,:p7,:p8,:p9,:p10,:p11,:p12,:p13,:p14,:p15,:p16,:p17,:p18)"
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, poSLNo, dtoCst.pt_no & "", dtoCst.vsc_slno & "", dtoCst.do_code & "", HttpContext.Current.Session("UserCode") & "", _OpConsultDto.OpnKey & "", _
                                                 dtoCst.poc_pdcode & "", dtoCst.pd_slno & "", dtoCst.pd_code, dtoCst.pon_qty & "", dtoCst.poc_Remarks, InvOrd, dtoCst.Approvalrequired, HttpContext.Current.Session("HoCode") & "", _
                                                 dtoCst.Surfaces & "", dtoCst.ToothNo & "", dtoCst.Coords & "", dtoCst.AppReqrequest & "", dtoCst.Rate & "")
                            ' The header is inserted at most once per call. After the insert
                            ' GISlno holds the new number, so later items in this loop and in the
                            ' procedure-request loop skip this block.
                            If GISlno = 0 Then
                                ' The exclusive lock lasts until the transaction ends, which means
                                ' the caller's commit when the caller owns it. A second save
                                ' therefore waits here instead of reading the same maximum.
                                _oleDbCmd.CommandText = "LOCK TABLE " & strFuncCode & "periodonticsconsult IN EXCLUSIVE MODE"
                                _oleDbCmd.ExecuteNonQuery()
                                ' Highest GI_SLNO plus one: 41 gives 42, and an empty table gives
                                ' 1 through nvl.
                                strSQLQueryString = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
                                strSQLQueryString = strSQLQueryString + " FROM  " + strFuncCode + " periodonticsconsult   "
                                _oleDbCmd.CommandText = strSQLQueryString
                                GISlno = _oleDbCmd.ExecuteScalar()
                                strSQLQueryString = "INSERT "
                                strSQLQueryString = strSQLQueryString + "INTO " + strFuncCode + "periodonticsconsult "
                                strSQLQueryString = strSQLQueryString + "  ( "
                                strSQLQueryString = strSQLQueryString + "    GI_SLNO , "
                                strSQLQueryString = strSQLQueryString + "    OPN_KEY, "
                                strSQLQueryString = strSQLQueryString + "    PT_NO, "
                                strSQLQueryString = strSQLQueryString + "    VSC_SLNO, "
                                strSQLQueryString = strSQLQueryString + "    DO_CODE, "
                                strSQLQueryString = strSQLQueryString + "    VSD_DATE, "
                                strSQLQueryString = strSQLQueryString + "    US_CODE, "
                                strSQLQueryString = strSQLQueryString + "    ENT_DATE, "
                                strSQLQueryString = strSQLQueryString + "    EDIT_DATE, POC_MHCODE "
                                strSQLQueryString = strSQLQueryString + "  ) "
                                strSQLQueryString = strSQLQueryString + "  VALUES "
                                strSQLQueryString = strSQLQueryString + "  ( "
                                ' GISlno and OpnKey are spliced in as literals, OpnKey inside
                                ' quotes. PatientNo, VisitSlNo, DoctorCode and UserCode bind to
                                ' :p0 to :p3.
                                strSQLQueryString = strSQLQueryString + " " & GISlno & ",'" & _OpConsultDto.OpnKey & "',:p0,:p1,:p2, TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),:p3,SYSDATE,SYSDATE,"
                                strSQLQueryString = strSQLQueryString + "   '" & HttpContext.Current.Session("HoCode") & "'"
                                strSQLQueryString = strSQLQueryString + "  )"

                                ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.UserCode)
                            End If
                        Else

                            ' The update moves the line onto the insurance request: INC_SLNO takes
                            ' InvOrd and PR_SLNO is set to '', which Oracle stores as NULL.
                            strSQLQueryString = "UPDATE PATDENTALORDERDETL "
                            strSQLQueryString = strSQLQueryString + " SET POD_DATE =to_date('" & dtoCst.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                            strSQLQueryString = strSQLQueryString + "  US_CODE    =:p0, "
                            strSQLQueryString = strSQLQueryString + "  POD_EDTDATE=SYSDATE, "
                            strSQLQueryString = strSQLQueryString + "  OPN_KEY    =:p1, "
                            strSQLQueryString = strSQLQueryString + "  POC_PDCODE =:p2, "
                            strSQLQueryString = strSQLQueryString + "  PD_SLNO    =:p3, "
                            strSQLQueryString = strSQLQueryString + "INC_SLNO=:p4,"
                            strSQLQueryString = strSQLQueryString + "  PR_SLNO    ='', "
                            strSQLQueryString = strSQLQueryString + "  PD_CODE    =:p5, "
                            strSQLQueryString = strSQLQueryString + "  PON_QTY    =:p6, "
                            strSQLQueryString = strSQLQueryString + "  POC_REMARKS=:p7, "
                            strSQLQueryString = strSQLQueryString + "  PDC_APPROVALREQUIRED=:p8, "
                            strSQLQueryString = strSQLQueryString + "  poc_surface=:p9, "
                            strSQLQueryString = strSQLQueryString + "  poc_toothno=:p10, "
                            strSQLQueryString = strSQLQueryString + "  poc_COORDS=:p11, "
                            strSQLQueryString = strSQLQueryString + "  poc_appreqrequest=:p12, "
                            strSQLQueryString = strSQLQueryString + "  PON_RATE=:p13,"
                            strSQLQueryString = strSQLQueryString + "  PDC_MHCODE=:p14 "

                            strSQLQueryString = strSQLQueryString + "WHERE PO_SLNO=:p15"
                            ' The sixteen values fill :p0 to :p15, with po_slno last because it is
                            ' the WHERE key.
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, HttpContext.Current.Session("UserCode") & "", _OpConsultDto.OpnKey & "", dtoCst.poc_pdcode & "", dtoCst.pd_slno & "", InvOrd, _
                                                 dtoCst.pd_code, dtoCst.pon_qty & "", dtoCst.poc_Remarks, dtoCst.Approvalrequired, dtoCst.Surfaces & "", dtoCst.ToothNo & "", dtoCst.Coords & "", _
                                                 dtoCst.AppReqrequest & "", dtoCst.Rate & "", HttpContext.Current.Session("HoCode") & "", dtoCst.po_slno)

                        End If
                        ' This item's pd_code becomes the comparison value for the next pass.
                        pdCode = dtoCst.pd_code
                        serverdatetime1 = dtoCst.pod_date
                    Next dtoCst

                    For Each dtoCst5 As DentalGraphicalDto In inv_grup_add

                        If dtoCst5.pr_slno <> "" Then
                            strSQLQueryString = "DELETE FROM PATPROCDREQDET "
                            strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0 AND PD_CODE = :p1 "
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno, dtoCst5.pd_code)
                            strSQLQueryString = " select  count(*) from PATPROCDREQDET   "
                            strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0  "
                            intMasSlNo = ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno)
                            If intMasSlNo = 0 Then
                                strSQLQueryString = "DELETE FROM PATPROCDREQMST "
                                strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0 "
                                ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno)
                            End If
                        End If

                    Next dtoCst5
                End If

                ' Reassigning the ByVal parameter leaves the caller's list untouched. From here
                ' on, quantity and surface queries see only items without a pr_slno, sorted so
                ' that equal pd_codes sit next to each other.
                _invDtoList = (From T1 In _invDtoList
                               Where T1.pr_slno = ""
                               Order By T1.pd_code, T1.pod_date, T1.lb_CODE).ToList

                For Each dtoCst5 As DentalGraphicalDto In _invDtoList

                    If dtoCst5.pr_slno <> "" Then
                        strSQLQueryString = "DELETE FROM PATPROCDREQDET "
                        strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0 AND PD_CODE = :p1 "
                        ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno, dtoCst5.pd_code)
                        strSQLQueryString = " select  count(*) from PATPROCDREQDET   "
                        strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0  "
                        intMasSlNo = ExecuteBoundScalar(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno)
                        If intMasSlNo = 0 Then
                            strSQLQueryString = "DELETE FROM PATPROCDREQMST "
                            strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= :p0 "
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, dtoCst5.pr_slno)
                        End If
                    End If
                Next dtoCst5

                Dim serverDtTm2 As String
                serverDtTm2 = DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss") & ""
                clsDBFunctions.ConvertToDate(serverDtTm2, serverDatetime2, "dd/MM/yyyy HH:mm:ss")
                Dim secondTime1 As String
                secondTime1 = 0

                ' Each item either opens a new PATPROCDREQMST master or joins the current prdSlno.
                ' Example, all on the visit date: (A, L1), (A, L2), (B, L2) open a master for L1
                ' and one for L2, and B joins the second because its lab matches the previous
                ' item's.
                For Each dtoCstdep As DentalGraphicalDto In _invDtoList
                    Dim i As Integer

                    Dim newDepOrd As String

                    ' And binds tighter than Or, so this reads: lab changed, or (future-dated and
                    ' date differs from the previous item's). On the first pass DepartmentCode is
                    ' Nothing, so an item with a non-empty lb_CODE always opens a master.
                    If dtoCstdep.lb_CODE <> DepartmentCode Or dtoCstdep.pod_date > _OpConsultDto.VisitDate And dtoCstdep.pod_date <> enddate Then
                        ' This number uses the visit date's year, whereas the order-line number
                        ' uses pod_date's year.
                        strSQLQueryString = " Select  gen_procd_req_slno(" & _OpConsultDto.VisitDate.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                        _oleDbCmd.CommandText = strSQLQueryString
                        prdSlno = _oleDbCmd.ExecuteScalar & ""
                        If prdSlno = "" Then
                            Dim Toyear As String = DateTime.Today.Year
                            prdSlno = Toyear & "000001"
                        End If

                        ' Future-dated items keep pod_date, time included, as PRD_DATE and get
                        ' PRD_ORDERED_DATE = SYSDATE. The others take SYSDATE as PRD_DATE and have
                        ' no ordered date. ip_no is written as ''.
                        If dtoCstdep.pod_date > _OpConsultDto.VisitDate Then
                            strSQLQueryString = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE,PRD_ORDERED_DATE)values(:p0,TO_DATE('" & dtoCstdep.pod_date.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),:p1,:p2,:p3,:p4,'',:p5,:p6,:p7,sysdate)"
                        Else
                            strSQLQueryString = "insert into PATPROCDREQMST(pR_SLNO,pRD_DATE,DO_CODE,PT_NO,lb_CODE,ou_code,ip_no,us_code,visit_slno,PRC_MHCODE)values(:p0,sysdate,:p1,:p2,:p3,:p4,'',:p5,:p6,:p7)"
                        End If
                        ' The bound values are :p0 prdSlno, :p1 do_code, :p2 pt_no, :p3 lb_CODE,
                        ' :p4 OutletCode into ou_code, :p5 UserCode, :p6 vsc_slno and :p7 HoCode
                        ' into PRC_MHCODE.
                        ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, prdSlno, dtoCstdep.do_code & "", dtoCstdep.pt_no & "", dtoCstdep.lb_CODE, OutletCode, HttpContext.Current.Session("UserCode") & "", dtoCstdep.vsc_slno & "", HttpContext.Current.Session("HoCode") & "")


                        ' Surfaces here are limited to the same lab and pd_code, plus the same
                        ' date for future items, and joined with commas into PRC_TOOTHNO.
                        Dim Sarray() As String = (From T2 In _invDtoList
                                                  Where (dtoCstdep.pod_date > _OpConsultDto.VisitDate And T2.pod_date = dtoCstdep.pod_date And T2.lb_CODE = dtoCstdep.lb_CODE And T2.pd_code = dtoCstdep.pd_code) Or (dtoCstdep.pod_date <= _OpConsultDto.VisitDate And T2.lb_CODE = dtoCstdep.lb_CODE And T2.pd_code = dtoCstdep.pd_code)
                                                  Select T2.Surfaces).Distinct().ToArray()


                        Dim Supersurface As String = String.Join(",", Sarray)

                        Dim quantity1 As Double
                        quantity1 = 0
                        ' This sum matches on pd_code, and on date for future items; lb_CODE is
                        ' not part of its filter.
                        quantity1 = (From T1 In _invDtoList
                                     Where (dtoCstdep.pod_date > _OpConsultDto.VisitDate And T1.pod_date = dtoCstdep.pod_date And T1.pd_code = dtoCstdep.pd_code) Or (dtoCstdep.pod_date <= _OpConsultDto.VisitDate And T1.pd_code = dtoCstdep.pd_code)
                                     Select T1.pon_qty).Sum()
                        ' As in the insurance loop, a repeated pd_code on or before the visit date
                        ' writes no second detail row, because the earlier row already holds the
                        ' summed quantity. PdnOrder goes into PRN_ITEMSLNO.
                        If dtoCstdep.pd_code <> pd_code Or dtoCstdep.pod_date > _OpConsultDto.VisitDate Then


                            strSQLQueryString = "insert into PATPROCDREQDET(pR_SLNO,pd_CODE,pRN_QTY,PDC_MHCODE,PRC_TOOTHNO,REMARKS,PRN_ITEMSLNO)" & "values(:p0,:p1,:p2,:p3,:p4,:p5,:p6)"
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, prdSlno, dtoCstdep.pd_code, quantity1, HttpContext.Current.Session("HoCode") & "", Supersurface, dtoCstdep.poc_Remarks, dtoCstdep.PdnOrder)
                        End If
                    Else

                        Dim quantity1 As Double
                        quantity1 = 0
                        ' In this branch both the quantity and the surfaces match on lab and
                        ' pd_code, plus date for future items.
                        quantity1 = (From T1 In _invDtoList
                                     Where (dtoCstdep.pod_date > _OpConsultDto.VisitDate And T1.pod_date = dtoCstdep.pod_date And T1.lb_CODE = dtoCstdep.lb_CODE And T1.pd_code = dtoCstdep.pd_code) Or (dtoCstdep.pod_date <= _OpConsultDto.VisitDate And T1.lb_CODE = dtoCstdep.lb_CODE And T1.pd_code = dtoCstdep.pd_code)
                                     Select T1.pon_qty).Sum()
                        Dim Superarray() As String = (From T2 In _invDtoList
                                                      Where (dtoCstdep.pod_date > _OpConsultDto.VisitDate And T2.pod_date = dtoCstdep.pod_date And T2.lb_CODE = dtoCstdep.lb_CODE And T2.pd_code = dtoCstdep.pd_code) Or (dtoCstdep.pod_date <= _OpConsultDto.VisitDate And T2.lb_CODE = dtoCstdep.lb_CODE And T2.pd_code = dtoCstdep.pd_code)
                                                      Select T2.Surfaces).Distinct().ToArray()
                        Dim Supersurface As String = String.Join(",", Superarray)

                        If dtoCstdep.pd_code <> pd_code Or dtoCstdep.pod_date > _OpConsultDto.VisitDate Then
                            strSQLQueryString = "insert into PATPROCDREQDET(pR_SLNO,pd_CODE,pRN_QTY,PDC_MHCODE,PRC_TOOTHNO,REMARKS,PRN_ITEMSLNO)" & "values(:p0,:p1,:p2,:p3,:p4,:p5,:p6)"
                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, prdSlno, dtoCstdep.pd_code, quantity1, HttpContext.Current.Session("HoCode") & "", Supersurface, dtoCstdep.poc_Remarks, dtoCstdep.PdnOrder)
                        End If
                    End If


                    ' Same order-line write as in the insurance loop, except that :p11 stores
                    ' prdSlno into PR_SLNO instead of INC_SLNO.
                    If dtoCstdep.po_slno = "" Then

                        strSQLQueryString = " Select  FN_patdentalorderdetl_SLNO (" & dtoCstdep.pod_date.ToString("yyyy", System.Globalization.CultureInfo.InvariantCulture) & ",'" & HttpContext.Current.Session("HoCode") & "') from dual "
                        _oleDbCmd.CommandText = strSQLQueryString
                        poSLNo = _oleDbCmd.ExecuteScalar & ""
                        If poSLNo = "" Then
                            Dim Toyear As String = DateTime.Today.Year
                            poSLNo = Toyear & "000001"
                        End If

                        strSQLQueryString = " INSERT INTO PATDENTALORDERDETL(PO_SLNO,POD_DATE,PT_NO,VSC_SLNO,DO_CODE,US_CODE,POD_EDTDATE,OPN_KEY,POC_PDCODE,PD_SLNO,PD_CODE,PON_QTY,POC_REMARKS,PR_SLNO,PDC_APPROVALREQUIRED,PDC_MHCODE,poc_surface,poc_toothno,poc_COORDS,poc_appreqrequest,PON_RATE) "
                        strSQLQueryString = strSQLQueryString + " VALUES(:p0,to_date('" & dtoCstdep.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),:p1,:p2,:p3,:p4,SYSDATE,:p5, "
                        strSQLQueryString = strSQLQueryString & " :p6,:p7,:p8,:p9,:p10,:p11,:p12,:p13,:p14,:p15,:p16,:p17,:p18)"
                        ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, poSLNo, dtoCstdep.pt_no & "", dtoCstdep.vsc_slno & "", dtoCstdep.do_code & "", HttpContext.Current.Session("UserCode") & "", _OpConsultDto.OpnKey & "", _
                                             dtoCstdep.poc_pdcode & "", dtoCstdep.pd_slno & "", dtoCstdep.pd_code, dtoCstdep.pon_qty & "", dtoCstdep.poc_Remarks, prdSlno, dtoCstdep.Approvalrequired, HttpContext.Current.Session("HoCode") & "", _
                                             dtoCstdep.Surfaces & "", dtoCstdep.ToothNo & "", dtoCstdep.Coords & "", dtoCstdep.AppReqrequest & "", dtoCstdep.Rate & "")
                        ' GISlno is shared with the insurance loop, so if that loop already
                        ' inserted the header, this block is skipped.
                        If GISlno = 0 Then
                            _oleDbCmd.CommandText = "LOCK TABLE " & strFuncCode & "periodonticsconsult IN EXCLUSIVE MODE"
                            _oleDbCmd.ExecuteNonQuery()
                            strSQLQueryString = " SELECT nvl(max(GI_SLNO),0)+1 SLNO"
                            strSQLQueryString = strSQLQueryString + " FROM  " + strFuncCode + " periodonticsconsult   "
                            _oleDbCmd.CommandText = strSQLQueryString
                            GISlno = _oleDbCmd.ExecuteScalar()
                            strSQLQueryString = "INSERT "
                            strSQLQueryString = strSQLQueryString + "INTO " + strFuncCode + "periodonticsconsult "
                            strSQLQueryString = strSQLQueryString + "  ( "
                            strSQLQueryString = strSQLQueryString + "    GI_SLNO , "
                            strSQLQueryString = strSQLQueryString + "    OPN_KEY, "
                            strSQLQueryString = strSQLQueryString + "    PT_NO, "
                            strSQLQueryString = strSQLQueryString + "    VSC_SLNO, "
                            strSQLQueryString = strSQLQueryString + "    DO_CODE, "
                            strSQLQueryString = strSQLQueryString + "    VSD_DATE, "
                            strSQLQueryString = strSQLQueryString + "    US_CODE, "
                            strSQLQueryString = strSQLQueryString + "    ENT_DATE, "
                            strSQLQueryString = strSQLQueryString + "    EDIT_DATE, POC_MHCODE "
                            strSQLQueryString = strSQLQueryString + "  ) "
                            strSQLQueryString = strSQLQueryString + "  VALUES "
                            strSQLQueryString = strSQLQueryString + "  ( "
                            strSQLQueryString = strSQLQueryString + " " & GISlno & ",'" & _OpConsultDto.OpnKey & "',:p0,:p1,:p2, TO_DATE('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),:p3,SYSDATE,SYSDATE,"
                            strSQLQueryString = strSQLQueryString + "   '" & HttpContext.Current.Session("HoCode") & "'"
                            strSQLQueryString = strSQLQueryString + "  )"

                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.UserCode)
                        End If
                    Else

                        ' Mirror of the insurance-side update: PR_SLNO takes prdSlno and INC_SLNO
                        ' is cleared to NULL.
                        strSQLQueryString = "UPDATE PATDENTALORDERDETL "
                        strSQLQueryString = strSQLQueryString + " SET POD_DATE =to_date('" & dtoCstdep.pod_date.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'), "
                        strSQLQueryString = strSQLQueryString + "  US_CODE    =:p0, "
                        strSQLQueryString = strSQLQueryString + "  POD_EDTDATE=SYSDATE, "
                        strSQLQueryString = strSQLQueryString + "  OPN_KEY    =:p1, "
                        strSQLQueryString = strSQLQueryString + "  POC_PDCODE =:p2, "
                        strSQLQueryString = strSQLQueryString + "  PD_SLNO    =:p3, "
                        strSQLQueryString = strSQLQueryString + "  PR_SLNO    =:p4, "
                        strSQLQueryString = strSQLQueryString + "  INC_SLNO   ='',"
                        strSQLQueryString = strSQLQueryString + "  PD_CODE    =:p5, "
                        strSQLQueryString = strSQLQueryString + "  PON_QTY    =:p6, "
                        strSQLQueryString = strSQLQueryString + "  POC_REMARKS=:p7, "
                        strSQLQueryString = strSQLQueryString + "  PDC_APPROVALREQUIRED=:p8, "
                        strSQLQueryString = strSQLQueryString + "  poc_surface=:p9, "
                        strSQLQueryString = strSQLQueryString + "  poc_toothno=:p10, "
                        strSQLQueryString = strSQLQueryString + "  poc_COORDS=:p11, "
                        strSQLQueryString = strSQLQueryString + "  poc_appreqrequest=:p12, "
                        strSQLQueryString = strSQLQueryString + "  PON_RATE=:p13, "
                        strSQLQueryString = strSQLQueryString + "  PDC_MHCODE=:p14 "

                        strSQLQueryString = strSQLQueryString + "WHERE PO_SLNO=:p15"
                        ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, HttpContext.Current.Session("UserCode") & "", _OpConsultDto.OpnKey & "", dtoCstdep.poc_pdcode & "", dtoCstdep.pd_slno & "", prdSlno, _
                                             dtoCstdep.pd_code, dtoCstdep.pon_qty & "", dtoCstdep.poc_Remarks, dtoCstdep.Approvalrequired, dtoCstdep.Surfaces & "", dtoCstdep.ToothNo & "", dtoCstdep.Coords & "", _
                                             dtoCstdep.AppReqrequest & "", dtoCstdep.Rate & "", HttpContext.Current.Session("HoCode") & "", dtoCstdep.po_slno)

                    End If
                    ' Lab, pd_code and date carry into the next pass for the master and detail
                    ' checks above.
                    DepartmentCode = dtoCstdep.lb_CODE
                    pd_code = dtoCstdep.pd_code
                    enddate = dtoCstdep.pod_date

                Next dtoCstdep

            End If
            ' The approval pass runs only when requested and only for insured visits, including
            ' calls where strDelFlag skipped the order writes.
            If bSendRequest = True Then
                If _VisitDto.InsuranceNo <> "" Then
                    Dim ExcCredit_Limt As String = ""
                    Dim Sche_Visit_ExcCredit_Limt As String = ""
                    Dim lstrGetDentalOrderexex As String = ""
                    Dim strProcPrId As String = ""
                    Dim strProProrderdated As String = ""
                    Dim strInsSlno As String = ""
                    Dim dtGetDentalOrder As New DataTable
                    Dim dtLoadInvestigations As New DataTable
                    Dim dtGetEntries As New DataTable
                    Dim dtGetPatDentalOrder As New DataTable
                    Dim dtGetmatchInv As New DataTable
                    Dim dtGetAllInverwrite As New DataTable
                    Dim dtGetmatchEquip As New DataTable
                    Dim dtGetInsProcReqMst As New DataTable
                    Dim dtGetInsProcReqDet As New DataTable
                    Dim objPatientInvGstDto As New InsuranceDto
                    Dim objPatientInvGstBLL As New InsuranceDAL
                    Dim objGraphicDAL As New GraphicalRadiologyDAL
                    Dim objInvDAL As New InvestigationDAL
                    Dim schemecode As String = ""
                    Dim ExcCred_Limt As Boolean = True

                    ' The three totals below come from DAL calls that are handed the open
                    ' connection and transaction instead of opening their own.
                    dtLoadInvestigations = objInvDAL.LoadInvestigations(_OpConsultDto.OpnKey, 0, _OpConsultDto.DoctorCode, _OleConn, _oleDbTrans, "")
                    If dtLoadInvestigations.Rows.Count > 0 Then
                        ' Compute returns DBNull when no row has Scheme 'I' and ExcludeCreditLimit
                        ' 'N'; appending empty text and then Val turns that into 0.
                        ExcCredit_Limt = Val(dtLoadInvestigations.Compute("sum(Value)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                    End If
                    dtGetEntries = objGraphicDAL.GetSavedData(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitDate, _OleConn, _oleDbTrans)
                    If dtGetEntries.Rows.Count > 0 Then
                        Sche_Visit_ExcCredit_Limt = Val(dtGetEntries.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                    End If


                    schemecode = _VisitDto.SchemeCode

                    dtGetPatDentalOrder = GetDentalOrder(_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, schemecode, ExcCred_Limt, _OleConn, _oleDbTrans)

                    If dtGetPatDentalOrder.Rows.Count > 0 Then
                        lstrGetDentalOrderexex = Val(dtGetPatDentalOrder.Compute("sum(Amt)", "Scheme='I' and ExcludeCreditLimit='N'") & "")
                    End If


                    ' The total is the three amounts added: 100 from investigations, 50 from saved
                    ' entries and 25 from dental orders give 175. Each part goes through Val, so
                    ' empty text counts as 0.
                    ExcCredit_Limt = Val(ExcCredit_Limt) + Val(Sche_Visit_ExcCredit_Limt) + Val(lstrGetDentalOrderexex)

                    objPatientInvGstDto = objPatientInvGstBLL.GetInsurancesByInsSlNo(_VisitDto.InsuranceNo)
                    If IsNothing(objPatientInvGstDto) = False Then
                        ' A DBNull limit becomes empty text, which Val later reads as 0.
                        strProcPrId = IIf(IsDBNull(objPatientInvGstDto.MaxLimit_OP) = False, objPatientInvGstDto.MaxLimit_OP, "")
                    End If

                    ' A positive limit that the total exceeds sends open procedure requests to
                    ' insurance. Example: limit 150 with total 175 takes this branch, while a
                    ' limit of 200, 0 or none takes the Else branch. That branch moves items for
                    ' which GetProcedureApprReqd returns "N" from insurance requests to procedure
                    ' requests.
                    If Val(strProcPrId) < CDbl(ExcCredit_Limt) And Val(strProcPrId) > 0 Then

                        ' Dates come back as dd/MM/yyyy text so they can be spliced into to_date
                        ' calls with the same mask. Only masters with no BMC_SLNO and no
                        ' prc_cancel are taken.
                        strSQLQueryString = " SELECT PR_SLNO,to_char(PRD_DATE,'dd/MM/yyyy') PRD_DATE,to_char(PRD_ORDERED_DATE,'dd/MM/yyyy hh24:mi:ss') PRD_ORDERED_DATE "
                        strSQLQueryString = strSQLQueryString & "             FROM patprocdreqmst"
                        strSQLQueryString = strSQLQueryString & "             WHERE PT_NO   = :p0"
                        strSQLQueryString = strSQLQueryString & "             AND VISIT_SLNO     = :p1"
                        strSQLQueryString = strSQLQueryString & "             AND BMC_SLNO      IS NULL"
                        strSQLQueryString = strSQLQueryString & "             AND prc_cancel    IS NULL"
                        BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.PatientNo, _OpConsultDto.VisitSlNo})
                        Dim drLabRequests As OracleClient.OracleDataReader = _oleDbCmd.ExecuteReader
                        ' The reader is disposed even if Load throws. Parameters are cleared by
                        ' hand afterwards because this query did not go through the bound helpers.
                        Try
                            dtGetmatchInv.Load(drLabRequests)
                        Finally
                            If (drLabRequests IsNot Nothing) Then
                                DirectCast(drLabRequests, IDisposable).Dispose()
                            End If
                        End Try
                        _oleDbCmd.Parameters.Clear()
                        If dtGetmatchInv.Rows.Count > 0 Then
                            For Each dr As DataRow In dtGetmatchInv.Rows
                                ' For each procedure master, looks for an open insurance master,
                                ' ordered or not, dated on the same calendar day as PRD_DATE.
                                strSQLQueryString = "select MAX(inc_slno) from insprocreqmst "
                                strSQLQueryString = strSQLQueryString & "  where "
                                strSQLQueryString = strSQLQueryString & " do_code=:p0 "
                                strSQLQueryString = strSQLQueryString & " and INC_VSCSLNO=:p1 "
                                strSQLQueryString = strSQLQueryString & " and pt_no=:p2 "
                                strSQLQueryString = strSQLQueryString & " and INS_CANCEL is null"
                                strSQLQueryString = strSQLQueryString & " and INC_CLOSE not in('Y','S','R')"
                                strSQLQueryString = strSQLQueryString & " and INS_DATE between to_date('" & dr.Item("PRD_DATE") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                                strSQLQueryString = strSQLQueryString & " and to_date('" & dr.Item("PRD_DATE") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.PatientNo})
                                strProProrderdated = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                                _oleDbCmd.Parameters.Clear()

                                ' When none exists, a new insurance master is created with
                                ' INS_DATE from PRD_DATE, the ordered date copied when present,
                                ' INS_PRIORITY 'N' and the consultation's eAuthFileName.
                                If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then


                                    strSQLQueryString = " Select  NVL(gen_ins_proc_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & HttpContext.Current.Session.Item("hoCode") & "'),0) from dual"
                                    _oleDbCmd.CommandText = strSQLQueryString
                                    strInsSlno = _oleDbCmd.ExecuteScalar & ""
                                    If strInsSlno = "" Then
                                        Dim Toyear As String = DateTime.Today.Year
                                        strInsSlno = Toyear & "000001"
                                    End If

                                    strSQLQueryString = " insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, OU_CODE, DO_CODE, INS_PRIORITY, VSC_SLNO,US_CODE,INC_CLOSE,INC_MHCODE,IND_ORDERED_DATE,INC_VSCSLNO,INC_eAuthFileName) "
                                    strSQLQueryString = strSQLQueryString & "values( "
                                    strSQLQueryString = strSQLQueryString & " '" & strInsSlno & "',"
                                    strSQLQueryString = strSQLQueryString & " :p0,"
                                    strSQLQueryString = strSQLQueryString & " :p1,"
                                    strSQLQueryString = strSQLQueryString & "  to_date('" & dr.Item("PRD_DATE") & "','dd/MM/yyyy'),"
                                    strSQLQueryString = strSQLQueryString & " '" & OutletCode & "',"
                                    strSQLQueryString = strSQLQueryString & " :p2,"
                                    strSQLQueryString = strSQLQueryString & " 'N',"
                                    strSQLQueryString = strSQLQueryString & " :p3,"
                                    strSQLQueryString = strSQLQueryString & " '" & HttpContext.Current.Session("usercode") & "','N','" & HttpContext.Current.Session("hoCode") & "',"
                                    If Not IsDBNull(dr.Item("PRD_ORDERED_DATE")) Then
                                        strSQLQueryString = strSQLQueryString & "  to_date('" & dr.Item("PRD_ORDERED_DATE") & "','dd/MM/yyyy hh24:mi:ss'),"

                                    Else
                                        strSQLQueryString = strSQLQueryString & "  NULL,"

                                    End If
                                    ' Single quotes are doubled because these two values are
                                    ' spliced into the SQL text instead of being bound.
                                    strSQLQueryString = strSQLQueryString & " '" + (_OpConsultDto.VisitSlNo & "").Replace("'", "''") + "','" + (_OpConsultDto.eAuthFileName & "").Replace("'", "''") + "'"

                                    strSQLQueryString = strSQLQueryString & " )"
                                    ' Binds :p0 InsuranceNo, :p1 PatientNo, :p2 DoctorCode and :p3
                                    ' VisitSlNoUnique into VSC_SLNO.
                                    ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _VisitDto.InsuranceNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, _VisitDto.VisitSlNoUnique)
                                End If

                                ' Candidates are unbilled scheme 'I' rows with ApprovalStatus
                                ' NotApproved or NotRequired and OPC_APPReqRequest 'N'. The first
                                ' column is renamed Pd_Code so rows from both sources can be read
                                ' under that name.
                                If (dtLoadInvestigations.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").Length > 0) Then
                                    'if the It is New Record Then COPY dtLoadInvestigations to dtGetAllInverwrite
                                    dtGetAllInverwrite = dtLoadInvestigations.Select("Scheme='I' and Billed='N' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").CopyToDataTable
                                    dtGetAllInverwrite.Columns(0).ColumnName = "Pd_Code"
                                End If
                                If (dtGetEntries.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").Length > 0) Then
                                    'if the It is New Record Then COPY dtGetEntries to dtGetmatchEquip
                                    dtGetmatchEquip = dtGetEntries.Select("Scheme='I' and Billed='N' and pec_appreqrequest='N'").CopyToDataTable
                                End If
                                ' DataTable.Merge adds rows, and any missing columns, by name, so
                                ' investigation and equipment candidates end up in one table.
                                dtGetAllInverwrite.Merge(dtGetmatchEquip)
                                ' Each code still open on this procedure master (no BMC_SLNO,
                                ' pac_mark and PAC_REJECT 'N' or NULL) moves to the insurance
                                ' master. The steps are: delete the old insurance row, copy the
                                ' procedure row, delete the procedure row, then update the flags.
                                For Each drInv As DataRow In dtGetAllInverwrite.Rows
                                    Dim StrProOrder As String = ""
                                    strSQLQueryString = "   SELECT "
                                    strSQLQueryString = strSQLQueryString & "     PR_SLNO "
                                    strSQLQueryString = strSQLQueryString & "     FROM patprocdreqdet "
                                    strSQLQueryString = strSQLQueryString & "     WHERE pr_slno='" & dr("PR_SLNO") & "'"
                                    strSQLQueryString = strSQLQueryString & "     AND BMC_SLNO          IS NULL"
                                    strSQLQueryString = strSQLQueryString & "     AND (NVL(pac_mark,'N') ='N'"
                                    strSQLQueryString = strSQLQueryString & "     AND NVL(PAC_REJECT,'N')='N')"
                                    strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drInv.Item("Pd_Code") & "' "
                                    _oleDbCmd.CommandText = strSQLQueryString
                                    StrProOrder = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                                    If StrProOrder <> "" Then

                                        ' The target is the insurance master just created, or else
                                        ' the one found for that day. Deleting any existing row
                                        ' first keeps the copy below from duplicating it.
                                        strSQLQueryString = "DELETE FROM INSPROCREQdetl WHERE INC_SLNO="
                                        If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                            strSQLQueryString = strSQLQueryString & "    '" & strInsSlno & "'"
                                        Else
                                            strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "'"
                                        End If

                                        strSQLQueryString = strSQLQueryString & " AND PD_CODE ='" & drInv.Item("Pd_Code") & "' AND IDC_MHCODE='" & HttpContext.Current.Session("HoCode") & "'"

                                        _oleDbCmd.CommandText = strSQLQueryString
                                        _oleDbCmd.ExecuteNonQuery()


                                        ' INSERT ... SELECT copies quantity, item number, tooth
                                        ' number, remarks and priority, taking LB_CODE from the
                                        ' procedure master through the scalar subquery. It must
                                        ' run before the procedure detail is deleted, because it
                                        ' reads that row.
                                        strSQLQueryString = "  INSERT "
                                        strSQLQueryString = strSQLQueryString + " INTO insprocreqdetl"
                                        strSQLQueryString = strSQLQueryString + "("
                                        strSQLQueryString = strSQLQueryString + " INC_SLNO,"
                                        strSQLQueryString = strSQLQueryString + " PD_CODE,"
                                        strSQLQueryString = strSQLQueryString + " PRN_ITEMSLNO,"
                                        strSQLQueryString = strSQLQueryString + " PRN_QTY,"
                                        strSQLQueryString = strSQLQueryString + " LB_CODE,"
                                        strSQLQueryString = strSQLQueryString + " inc_toothno,"
                                        strSQLQueryString = strSQLQueryString + " REMARKS,"
                                        strSQLQueryString = strSQLQueryString + " IDC_MHCODE,"
                                        strSQLQueryString = strSQLQueryString + " INC_PRIORITY"
                                        strSQLQueryString = strSQLQueryString + ")"
                                        strSQLQueryString = strSQLQueryString + "   SELECT"
                                        If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                            strSQLQueryString = strSQLQueryString & "    '" & strInsSlno & "',"
                                        Else
                                            strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "',"
                                        End If
                                        strSQLQueryString = strSQLQueryString & "     PD_CODE,"
                                        strSQLQueryString = strSQLQueryString & "     PRN_ITEMSLNO,"
                                        strSQLQueryString = strSQLQueryString & "     PRN_QTY,"
                                        strSQLQueryString = strSQLQueryString & "     (SELECT LB_CODE"
                                        strSQLQueryString = strSQLQueryString & "     FROM patprocdreqmst"
                                        strSQLQueryString = strSQLQueryString & "     WHERE patprocdreqmst.pr_slno = patprocdreqdet.pr_slno"
                                        strSQLQueryString = strSQLQueryString & "      ) LB_CODE,"
                                        strSQLQueryString = strSQLQueryString & "     prc_toothno,"
                                        strSQLQueryString = strSQLQueryString & "     REMARKS,"
                                        strSQLQueryString = strSQLQueryString & "     PDC_MHCODE,"
                                        strSQLQueryString = strSQLQueryString & "     PROCEDURE_PRIORITY"
                                        strSQLQueryString = strSQLQueryString & "     FROM patprocdreqdet"
                                        strSQLQueryString = strSQLQueryString & "     WHERE pr_slno ='" & StrProOrder & "'"
                                        strSQLQueryString = strSQLQueryString & "     AND BMC_SLNO          IS NULL"
                                        strSQLQueryString = strSQLQueryString & "     AND (NVL(pac_mark,'N') ='N'"
                                        strSQLQueryString = strSQLQueryString & "     AND NVL(PAC_REJECT,'N')='N')"
                                        strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drInv.Item("Pd_Code") & "' "
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        _oleDbCmd.ExecuteNonQuery()

                                        strSQLQueryString = " Delete"
                                        strSQLQueryString = strSQLQueryString & " FROM patprocdreqdet"
                                        strSQLQueryString = strSQLQueryString & "     WHERE pr_slno ='" & StrProOrder & "'"
                                        strSQLQueryString = strSQLQueryString & " AND BMC_SLNO IS NULL"
                                        strSQLQueryString = strSQLQueryString & " AND (NVL(pac_mark,'N') ='N'"
                                        strSQLQueryString = strSQLQueryString & " AND NVL(PAC_REJECT,'N')='N')"
                                        strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drInv.Item("Pd_Code") & "' "
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        _oleDbCmd.ExecuteNonQuery()

                                        ' A procedure master left with no detail rows is removed.
                                        strSQLQueryString = "   SELECT count(*)"
                                        strSQLQueryString = strSQLQueryString & "     FROM patprocdreqdet "
                                        strSQLQueryString = strSQLQueryString & "     WHERE pr_slno ='" & StrProOrder & "'"
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        Dim i As Integer
                                        i = _oleDbCmd.ExecuteScalar
                                        If i = 0 Then

                                            strSQLQueryString = " Delete "
                                            strSQLQueryString = strSQLQueryString + " FROM patprocdreqmst"
                                            strSQLQueryString = strSQLQueryString & " WHERE pr_slno ='" & StrProOrder & "'"
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                        End If

                                        ' Exam detail rows for this code now point at the
                                        ' insurance master, with SC_APPROVALREQ 'Y' and PR_SLNO
                                        ' cleared.
                                        strSQLQueryString = "update PatProcdReqExamdetl set "
                                        strSQLQueryString = strSQLQueryString & "  SC_APPROVALREQ='Y', "
                                        strSQLQueryString = strSQLQueryString & "   PR_SLNO = NULL ,"
                                        strSQLQueryString = strSQLQueryString & "   INC_SLNO = "
                                        If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                            strSQLQueryString = strSQLQueryString & "    '" & strInsSlno & "'"
                                        Else
                                            strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "'"
                                        End If

                                        strSQLQueryString = strSQLQueryString & "   WHERE "
                                        strSQLQueryString = strSQLQueryString & "   PR_SLNO ='" & StrProOrder & "' "
                                        strSQLQueryString = strSQLQueryString & "   AND PD_CODE='" & drInv.Item("Pd_Code") & "' "
                                        strSQLQueryString = strSQLQueryString & "   AND PT_NO = :p0 "
                                        strSQLQueryString = strSQLQueryString & "   AND DO_CODE=:p1 "
                                        strSQLQueryString = strSQLQueryString & "   AND  VSC_SLNO=:p2 "
                                        ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo)

                                        ' The same flag is set for this consultation and code in
                                        ' the prefixed oppatientinvgst and FUTUREINVGSTREQ tables.
                                        strSQLQueryString = " update " + strFuncCode + "oppatientinvgst set SC_APPROVALREQ='Y' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                        strSQLQueryString = strSQLQueryString + " PD_CODE='" & drInv.Item("Pd_Code") & "'"
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        _oleDbCmd.ExecuteNonQuery()

                                        strSQLQueryString = " update " + strFuncCode + "FUTUREINVGSTREQ set SC_APPROVALREQ='Y' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                        strSQLQueryString = strSQLQueryString + " PD_CODE='" & drInv.Item("Pd_Code") & "'"
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        _oleDbCmd.ExecuteNonQuery()

                                    End If
                                Next
                            Next
                        End If
                    Else
                        ' prdSlno starts empty for this branch and is assigned only when a new
                        ' procedure master is created below.
                        Dim dtProReq As New DataTable
                        prdSlno = ""
                        ' Loads every open insurance master of the doctor, visit and patient,
                        ' ordered or not, with dates as text for splicing.
                        strSQLQueryString = "select inc_slno,to_char(INS_DATE,'dd/MM/yyyy')INS_DATE,to_char(IND_ORDERED_DATE,'dd/MM/yyyy hh24:mi:ss')IND_ORDERED_DATE  from insprocreqmst "
                        strSQLQueryString = strSQLQueryString & "  where "
                        strSQLQueryString = strSQLQueryString & " do_code=:p0 "
                        strSQLQueryString = strSQLQueryString & " and INC_VSCSLNO=:p1 "
                        strSQLQueryString = strSQLQueryString & " and pt_no=:p2 "
                        strSQLQueryString = strSQLQueryString & " and INS_CANCEL is null"
                        strSQLQueryString = strSQLQueryString & " and INC_CLOSE not in('Y','S','R')"
                        BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.PatientNo})
                        Dim drrex As OracleClient.OracleDataReader = _oleDbCmd.ExecuteReader()
                        Try
                            dtGetInsProcReqMst.Load(drrex)
                        Finally
                            If DirectCast(drrex, IDisposable) IsNot Nothing Then
                                drrex.Dispose()
                            End If
                        End Try
                        _oleDbCmd.Parameters.Clear()
                        If dtGetInsProcReqMst.Rows.Count > 0 Then
                            For Each drMst As DataRow In dtGetInsProcReqMst.Rows



                                ' Same candidate selection as the other branch, narrowed to
                                ' ApprovalRequired 'Y' (AppReq 'Y' for entries). OuCode is renamed
                                ' OutletCode so both sources expose the lab code under one name.
                                If (dtLoadInvestigations.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").Length > 0) Then
                                    'if the It is New Record Then COPY dtLoadInvestigations to dtGetAllInverwrite
                                    dtGetAllInverwrite = dtLoadInvestigations.Select("Scheme='I' and Billed='N' and ApprovalRequired='Y' and (ApprovalStatus ='NotApproved' OR ApprovalStatus ='NotRequired') and OPC_APPReqRequest='N'").CopyToDataTable
                                    dtGetAllInverwrite.Columns(0).ColumnName = "Pd_Code"
                                End If
                                If (dtGetEntries.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").Length > 0) Then
                                    'if the It is New Record Then COPY dtGetEntries to dtGetmatchEquip
                                    dtGetmatchEquip = dtGetEntries.Select("Scheme='I' and Billed='N' AND AppReq='Y' AND pec_appreqrequest='N'").CopyToDataTable
                                    dtGetmatchEquip.Columns("OuCode").ColumnName = "OutletCode"
                                End If
                                dtGetAllInverwrite.Merge(dtGetmatchEquip)
                                Dim objInvBLL As New InvestigationDAL
                                For Each drIns As DataRow In dtGetAllInverwrite.Rows
                                    Dim StrProOrder As String = ""
                                    ' Only codes for which GetProcedureApprReqd returns "N", given
                                    ' the code and its SC_CODE, are moved to a procedure request.
                                    StrProOrder = objInvDAL.GetProcedureApprReqd(drIns.Item("Pd_Code"), drIns.Item("SC_CODE"))
                                    If StrProOrder = "N" Then
                                        ' Looks for an uncancelled procedure master for this
                                        ' doctor, visit, lab and patient dated on the insurance
                                        ' master's INS_DATE day.
                                        strSQLQueryString = "Select MAX(PR_SLNO) from patprocdreqmst where "
                                        strSQLQueryString = strSQLQueryString & " DO_CODE=:p0 "
                                        strSQLQueryString = strSQLQueryString & " and VISIT_SLNO=:p1 "
                                        strSQLQueryString = strSQLQueryString & " and LB_CODE='" & drIns.Item("OutletCode") & "' "
                                        strSQLQueryString = strSQLQueryString & " and PT_NO=:p2 "
                                        strSQLQueryString = strSQLQueryString & " AND PRC_CANCEL is null "
                                        strSQLQueryString = strSQLQueryString & " and PRD_DATE between to_date('" & drMst.Item("INS_DATE") & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                                        strSQLQueryString = strSQLQueryString & " and to_date('" & drMst.Item("INS_DATE") & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                                        BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_VisitDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.PatientNo})
                                        strProProrderdated = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                                        _oleDbCmd.Parameters.Clear()
                                        If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                            ' With no master found, a number comes from
                                            ' gen_procd_req_slno for the current year, using the
                                            ' same year-plus-000001 fallback. The new master
                                            ' copies INS_DATE as PRD_DATE and the ordered date
                                            ' when present.
                                            strSQLQueryString = "   Select  NVL(gen_procd_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & HttpContext.Current.Session.Item("HoCode") & "'),0) from dual"
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            prdSlno = _oleDbCmd.ExecuteScalar & ""
                                            If prdSlno = "" Then
                                                Dim Toyear As String = DateTime.Today.Year
                                                prdSlno = Toyear & "000001"
                                            End If
                                            strSQLQueryString = " Insert into patprocdreqmst(PR_SLNO,VISIT_SLNO,PRD_DATE,OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE, "
                                            strSQLQueryString = strSQLQueryString & "     PRD_ORDERED_DATE,"
                                            strSQLQueryString = strSQLQueryString & " PRC_MHCODE,PRC_MODULE,PRC_eAuthFileName) "
                                            strSQLQueryString = strSQLQueryString & " values("
                                            strSQLQueryString = strSQLQueryString & "'" & prdSlno & "',"
                                            strSQLQueryString = strSQLQueryString & ":p0,"
                                            strSQLQueryString = strSQLQueryString & " to_date('" & drMst.Item("INS_DATE") & "','dd/MM/yyyy'),"
                                            strSQLQueryString = strSQLQueryString & "'" & OutletCode & "',"
                                            strSQLQueryString = strSQLQueryString & ":p1,"
                                            strSQLQueryString = strSQLQueryString & ":p2,"
                                            strSQLQueryString = strSQLQueryString & "'" & drIns.Item("OutletCode") & "',"
                                            strSQLQueryString = strSQLQueryString & "'" & HttpContext.Current.Session("UserCode") & "',"

                                            If Not IsDBNull(drMst.Item("IND_ORDERED_DATE")) Then
                                                strSQLQueryString = strSQLQueryString & " to_date('" & drMst.Item("IND_ORDERED_DATE") & "','dd/MM/yyyy hh24:mi:ss'),"

                                            Else
                                                strSQLQueryString = strSQLQueryString & " NULL,"

                                            End If

                                            strSQLQueryString = strSQLQueryString & "'" & HttpContext.Current.Session("hoCode") & "','',"
                                            strSQLQueryString = strSQLQueryString & " '" & (_OpConsultDto.eAuthFileName & "").Replace("'", "''") & "')"
                                            ' Binds :p0 VisitSlNo, :p1 DoctorCode and :p2
                                            ' PatientNo; every other value is spliced in.
                                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _OpConsultDto.VisitSlNo, _OpConsultDto.DoctorCode, _OpConsultDto.PatientNo)
                                        End If


                                        ' The move happens only if the insurance master still has
                                        ' a detail row for this code with INS_mark 'N' or NULL.
                                        Dim StrInsOrder As String = ""
                                        strSQLQueryString = "   SELECT "
                                        strSQLQueryString = strSQLQueryString & "     INC_SLNO "
                                        strSQLQueryString = strSQLQueryString & "     FROM INSPROCREQdetl "
                                        strSQLQueryString = strSQLQueryString & "     WHERE INC_SLNO='" & drMst.Item("inc_slno") & "' "
                                        strSQLQueryString = strSQLQueryString & "     AND NVL(INS_mark,'N') ='N'"
                                        strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drIns.Item("Pd_Code") & "' "
                                        _oleDbCmd.CommandText = strSQLQueryString
                                        StrInsOrder = IIf(IsDBNull(_oleDbCmd.ExecuteScalar) = False, _oleDbCmd.ExecuteScalar, "")
                                        If StrInsOrder <> "" Then

                                            ' Same order as the other branch in the opposite
                                            ' direction. The steps are: clear the target procedure
                                            ' row, copy from the insurance row, delete the
                                            ' insurance row, drop the insurance master if empty,
                                            ' then reset the flags.
                                            strSQLQueryString = "DELETE FROM patprocdreqdet WHERE PR_SLNO="
                                            If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                                strSQLQueryString = strSQLQueryString & "    '" & prdSlno & "'"
                                            Else
                                                strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "'"
                                            End If

                                            strSQLQueryString = strSQLQueryString & " AND PD_CODE ='" & drIns.Item("Pd_Code") & "' "
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                            ' The copy maps IDC_MHCODE to PDC_MHCODE, inc_toothno
                                            ' to prc_toothno and INC_PRIORITY to
                                            ' PROCEDURE_PRIORITY, and stamps the session user and
                                            ' SYSDATE.
                                            strSQLQueryString = " Insert into patprocdreqdet("
                                            strSQLQueryString = strSQLQueryString & " PR_SLNO, PD_CODE,REMARKS, PRN_QTY,PRN_ITEMSLNO,PDC_MHCODE,"
                                            strSQLQueryString = strSQLQueryString & " prc_toothno,PRC_MODULE,us_code,PRD_ENTdate,PROCEDURE_PRIORITY) "
                                            strSQLQueryString = strSQLQueryString & "   SELECT"

                                            If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                                strSQLQueryString = strSQLQueryString & "    '" & prdSlno & "',"
                                            Else
                                                strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "',"
                                            End If

                                            strSQLQueryString = strSQLQueryString & " PD_CODE,"
                                            strSQLQueryString = strSQLQueryString & " REMARKS,"
                                            strSQLQueryString = strSQLQueryString & " PRN_QTY,PRN_ITEMSLNO,IDC_MHCODE,"
                                            strSQLQueryString = strSQLQueryString & " inc_toothno,"
                                            strSQLQueryString = strSQLQueryString & "'',"
                                            strSQLQueryString = strSQLQueryString & "'" & HttpContext.Current.Session("usercode") & "',"
                                            strSQLQueryString = strSQLQueryString & " sysdate,INC_PRIORITY"
                                            strSQLQueryString = strSQLQueryString & "     FROM INSPROCREQdetl"
                                            strSQLQueryString = strSQLQueryString & "     WHERE INC_slno ='" & StrInsOrder & "'"
                                            strSQLQueryString = strSQLQueryString & "     AND NVL(INS_mark,'N') ='N'"
                                            strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drIns.Item("Pd_Code") & "' "
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                            strSQLQueryString = " Delete"
                                            strSQLQueryString = strSQLQueryString & " FROM INSPROCREQdetl"
                                            strSQLQueryString = strSQLQueryString & "     WHERE INC_slno ='" & StrInsOrder & "'"
                                            strSQLQueryString = strSQLQueryString & "     AND NVL(INS_mark,'N') ='N'"
                                            strSQLQueryString = strSQLQueryString & "     AND PD_CODE ='" & drIns.Item("Pd_Code") & "' "
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                            ' An insurance master left without detail rows is
                                            ' deleted.
                                            strSQLQueryString = "   SELECT count(*)"
                                            strSQLQueryString = strSQLQueryString & "     FROM INSPROCREQdetl "
                                            strSQLQueryString = strSQLQueryString & "     WHERE INC_slno ='" & StrInsOrder & "'"
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            Dim i As Integer
                                            i = _oleDbCmd.ExecuteScalar
                                            If i = 0 Then

                                                strSQLQueryString = " Delete "
                                                strSQLQueryString = strSQLQueryString + " FROM insprocreqmst"
                                                strSQLQueryString = strSQLQueryString & " WHERE INC_slno ='" & StrInsOrder & "'"
                                                _oleDbCmd.CommandText = strSQLQueryString
                                                _oleDbCmd.ExecuteNonQuery()

                                            End If


                                            ' Exam detail rows switch back: SC_APPROVALREQ 'N',
                                            ' INC_SLNO cleared and PR_SLNO set to the procedure
                                            ' master.
                                            strSQLQueryString = "update PatProcdReqExamdetl set "
                                            strSQLQueryString = strSQLQueryString & "  SC_APPROVALREQ='N', "
                                            strSQLQueryString = strSQLQueryString & "   INC_SLNO = NULL ,"
                                            strSQLQueryString = strSQLQueryString & "   PR_SLNO = "
                                            If IsDBNull(strProProrderdated) = True Or strProProrderdated = "" Then
                                                strSQLQueryString = strSQLQueryString & "    '" & prdSlno & "'"
                                            Else
                                                strSQLQueryString = strSQLQueryString & "    '" & strProProrderdated & "'"
                                            End If

                                            strSQLQueryString = strSQLQueryString & "   WHERE "
                                            strSQLQueryString = strSQLQueryString & "   INC_SLNO ='" & StrInsOrder & "' "
                                            strSQLQueryString = strSQLQueryString & "   AND PD_CODE='" & drIns.Item("Pd_Code") & "' "
                                            strSQLQueryString = strSQLQueryString & "   AND PT_NO = :p0 "
                                            strSQLQueryString = strSQLQueryString & "   AND DO_CODE=:p1 "
                                            strSQLQueryString = strSQLQueryString & "   AND  VSC_SLNO=:p2 "
                                            ExecuteBoundNonQuery(_oleDbCmd, strSQLQueryString, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo)

                                            ' Clears the approval flag in oppatientinvgst and
                                            ' FUTUREINVGSTREQ for this consultation and code.
                                            strSQLQueryString = " update " + strFuncCode + "oppatientinvgst set SC_APPROVALREQ='N' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                            strSQLQueryString = strSQLQueryString + " PD_CODE='" & drIns.Item("Pd_Code") & "'"
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                            strSQLQueryString = " update " + strFuncCode + "FUTUREINVGSTREQ set SC_APPROVALREQ='N' where OPN_KEY=" & _OpConsultDto.OpnKey & " and "
                                            strSQLQueryString = strSQLQueryString + " PD_CODE='" & drIns.Item("Pd_Code") & "'"
                                            _oleDbCmd.CommandText = strSQLQueryString
                                            _oleDbCmd.ExecuteNonQuery()

                                        End If
                                    End If
                                Next
                            Next
                        End If
                    End If
                    ' Final sweep: any open, unbilled procedure master of this doctor, visit and
                    ' patient that the branches above left without detail rows is deleted.
                    Dim dtGetMastCount As New DataTable
                    Dim intPrSlNo As Integer
                    Dim StrProOrder1 As String = ""
                    strSQLQueryString = "select PR_SLNO from patprocdreqmst"
                    strSQLQueryString = strSQLQueryString & "  where "
                    strSQLQueryString = strSQLQueryString & " do_code=:p0 "
                    strSQLQueryString = strSQLQueryString & " and VISIT_SLNO=:p1 "
                    strSQLQueryString = strSQLQueryString & " and pt_no=:p2 "
                    strSQLQueryString = strSQLQueryString & " and BMC_SLNO is null"
                    strSQLQueryString = strSQLQueryString & " AND PRC_CANCEL is null"
                    BindCommandParameters(_oleDbCmd, strSQLQueryString, New Object() {_OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo})
                    Dim drGetMast As OracleClient.OracleDataReader = _oleDbCmd.ExecuteReader()
                    Try
                        dtGetMastCount.Load(drGetMast)
                    Finally
                        If DirectCast(drGetMast, IDisposable) IsNot Nothing Then
                            drGetMast.Dispose()
                        End If
                    End Try
                    _oleDbCmd.Parameters.Clear()
                    If dtGetMastCount.Rows.Count > 0 Then
                        For Each drMstCount As Object In dtGetMastCount.Rows
                            strSQLQueryString = " select  count(*) from PATPROCDREQDET   "
                            strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= '" & drMstCount("PR_SLNO") & "'  "
                            _oleDbCmd.CommandText = strSQLQueryString
                            intPrSlNo = _oleDbCmd.ExecuteScalar
                            If intPrSlNo = 0 Then
                                strSQLQueryString = "DELETE FROM PATPROCDREQMST "
                                strSQLQueryString = strSQLQueryString & " WHERE PR_SLNO= '" & drMstCount("PR_SLNO") & "' "
                                _oleDbCmd.CommandText = strSQLQueryString
                                _oleDbCmd.ExecuteNonQuery()
                            End If
                        Next
                    End If
                End If

            End If

            ' The commit happens only when this call began the transaction. Otherwise the True
            ' returned below means only that no statement failed, and the caller decides whether
            ' to commit.
            If result Then
                _oleDbTrans.Commit()
                _OleConn.Close()
            End If

            blnRtn = True
        Catch ex As Exception
            ' Building the log line reads HttpContext.Current.Request, so this catch block also
            ' needs a live web request.
            clsAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , " + "Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' When the caller passed the transaction, this method returns False and leaves the
            ' rollback to the caller.
            If result Then
                If _oleDbTrans IsNot Nothing Then _oleDbTrans.Rollback()
            End If

            blnRtn = False
        Finally
            ' The command is always disposed, but the connection only when this call owned the
            ' transaction, and that includes a caller's connection passed without a transaction.
            _oleDbCmd.Dispose()
            If result Then
                _OleConn.Dispose()
            End If
        End Try

        Return blnRtn
    End Function

    ''' <summary>
    ''' Binds the values, runs the statement and clears Parameters in Finally. The next statement
    ''' that sets only CommandText thus starts with no parameters, even after a failure. Returns the
    ''' affected row count, which callers here ignore.
    ''' </summary>
    Private Shared Function ExecuteBoundNonQuery(ByVal cmd As OracleClient.OracleCommand, ByVal sql As String, ByVal ParamArray values() As Object) As Integer
        BindCommandParameters(cmd, sql, values)
        Try
            Return cmd.ExecuteNonQuery()
        Finally
            cmd.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Same pattern as ExecuteBoundNonQuery, but returns the first column of the first row: Nothing
    ''' when there is no row, DBNull when the value is NULL.
    ''' </summary>
    Private Shared Function ExecuteBoundScalar(ByVal cmd As OracleClient.OracleCommand, ByVal sql As String, ByVal ParamArray values() As Object) As Object
        BindCommandParameters(cmd, sql, values)
        Try
            Return cmd.ExecuteScalar()
        Finally
            cmd.Parameters.Clear()
        End Try
    End Function

    ''' <summary>
    ''' Values bind by position under the names p0, p1 and onwards, matching :p0, :p1 in the SQL, so
    ''' the array must follow the placeholder numbers, not their order in the text. Example: {"A",
    ''' "", Nothing, 0} binds p0 = "A", p1 and p2 = DBNull, p3 = 0.
    ''' </summary>
    Private Shared Sub BindCommandParameters(ByVal cmd As OracleClient.OracleCommand, ByVal sql As String, ByVal values() As Object)
        ' Clearing first drops any parameters left by a statement that failed before its own
        ' cleanup.
        cmd.Parameters.Clear()
        cmd.CommandText = sql
        For i As Integer = 0 To values.Length - 1
            Dim value As Object = values(i)
            ' Nothing and empty text both become DBNull, so those columns are stored as NULL; zero
            ' and other non-text values pass unchanged, and AddWithValue infers their type.
            If value Is Nothing OrElse (TypeOf value Is String AndAlso DirectCast(value, String).Length = 0) Then
                value = DBNull.Value
            End If
            cmd.Parameters.AddWithValue("p" & i, value)
        Next
    End Sub

#End Region

End Class
