' Reads and writes outpatient investigation-package data in an Oracle database through OleDb. It
' covers the package catalogue and each package's procedures, the package items ordered in a
' consultation, the procedure-request master and detail rows built from those items, billed
' packages, and insurance approval requests. Each public method opens its own connection, builds
' one SQL string by concatenation with text values quoted through SqlText, and disposes the
' command and connection in Finally. Several queries filter on the HoCode session value, so a
' current HttpContext is needed. Save is the only method that writes, and it runs all its
' statements in one transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web


''' <summary>
''' Instances keep no state between calls except sClinicalUser. Every method that builds SQL with
''' that prefix reloads it from AppSettings first, so the methods can be called in any order on the
''' same instance.
''' </summary>
Public Class InvestigationtPackageDAL

    ''' <summary>
    ''' Schema prefix from AppSettings.GetClinicalUser, pasted directly before table names such as
    ''' PACKAGEINVGST, clinicalparam and oppatientconsult. Nothing is inserted between prefix and
    ''' table name, so any owner name it holds must already end with its own dot.
    ''' </summary>
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' Returns the active packages, optionally narrowed by a search term, with a Scheme flag for
    ''' SchemeCode: 'N' when the package has no PACKAGEDETAIL_SCHEME row for that scheme, otherwise
    ''' 'I' if Insured is set and 'Y' if not. Rows are ordered by description. On any error it logs
    ''' and returns Nothing, so callers must test the result before binding it.
    ''' </summary>
    Public Function LoadPackages(Optional SearchVal As String = "", Optional SchemeCode As String = "", Optional Insured As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            ' The connection string is read fresh on every call. The connection is opened here and
            ' closed before returning, and Finally disposes it even when the query throws.
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString

            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = " SELECT A.PK_CODE, "
            sqlstr = sqlstr & "       A.PKC_DESC, "
            sqlstr = String.Concat(sqlstr, "       A.pkn_amount totalamount, ")
            ' DISTINCT collapses the several detail rows one package can have for the same scheme
            ' into a single value, so the scalar subquery yields at most one row. DECODE then maps
            ' "no row" (NULL) to 'N' and any match to the insured or plain scheme letter chosen in
            ' VB by IIf.
            sqlstr = String.Concat(sqlstr, "      DECODE ((select distinct sc_code from   PACKAGEDETAIL_SCHEME where PACKAGEDETAIL_SCHEME.pk_code=A.pk_code AND SC_CODE='", SqlText(SchemeCode), "') , NULL, 'N',", IIf(Insured, "'I'", "'Y'"), ") Scheme")
            sqlstr = sqlstr & "  FROM PACKAGEMASTER A"
            ' NVL makes a NULL status count as inactive, so only packages explicitly marked 'Y'
            ' are listed.
            sqlstr = sqlstr & " WHERE NVL (PKC_STATUS, 'N') = 'Y' "
            ' The term is matched against code, description and alias joined by spaces, so "xyz"
            ' finds a package whose code, description or alias contains it. A SearchVal of Nothing
            ' fails on Length inside the Try, so the method logs and returns Nothing.
            If SearchVal.Length > 0 Then
                ' Quotes are doubled inline as SqlText would do, and the term is upper-cased to
                ' match the upper() applied in SQL. Any % or _ the user types still act as LIKE
                ' wildcards.
                sqlstr = sqlstr & " and upper(A.PK_CODE || ' ' || A.PKC_DESC || ' ' || A.PKC_ALIAS) LIKE '%" & SearchVal.Replace("'", "''").ToUpper & "%' "
            End If
            sqlstr = sqlstr & " ORDER BY PKC_DESC"
            _OleDbCommand.CommandText = sqlstr
            ' DataTable.Load reads the whole result, and Using closes the reader before the
            ' connection is closed below.
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            ' The logged text names the class and method through reflection and adds the request's
            ' RawUrl, so the log entry points to the page that made the call.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure is reported to the caller only as Nothing.
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the procedures of one package for the session's hospital, with package rate and
    ''' quantity, the outlet from billcounter, and a CPT code. When SchemeCode is given, the
    ''' scheme's own rate and quantity are outer-joined in. Procedures the scheme does not cover
    ''' keep the package figures and get Scheme 'N'. Covered ones get 'I' or 'Y' depending on
    ''' Insured. SchemeCode has no default, and passing Nothing makes the method log and return
    ''' Nothing.
    ''' </summary>
    Public Function GetProcedures(ByVal PackageCode As String, SchemeCode As String, Optional Insured As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString

            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = "  SELECT PRODESCRIPTION.PD_CODE PDCode,PACKAGEMASTER.pkc_desc pkgDesc,"
            sqlstr = sqlstr & "   PDC_DESC Description,"
            sqlstr = sqlstr & "    PDC_ALIAS Alias,"
            sqlstr = sqlstr & "    PRODESCRIPTION.COUCODE,"
            sqlstr = sqlstr & "    PACKAGEDETAIL_OP.PKN_RATE  ProcRate,"
            sqlstr = sqlstr & "    PACKAGEDETAIL_OP.PKN_qty  procqty,"
            sqlstr = sqlstr & "   billcounter.bcc_desc Outlet,"
            sqlstr = sqlstr & "   billcounter.ou_code OutletCode,"
            sqlstr = sqlstr & "   PRODESCRIPTION.CPT_CODE CPT,"
            ' Both branches emit the same five trailing columns (SchemeCode, ApprovalRequired,
            ' Scheme, Rate, qty), so the returned table has one shape whether or not a scheme was
            ' given.
            If SchemeCode.Length > 0 Then
                sqlstr = sqlstr & "      Scheme.sc_CODE SchemeCode,"
                sqlstr = sqlstr & "     'N' ApprovalRequired, "
                sqlstr = sqlstr & "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                ' Example: package rate 150 and qty 2 with no scheme row gives Rate 150 and qty 2.
                ' A scheme row with rate 120 and a NULL quantity gives Rate 120 and qty 0, because
                ' NVL applies only once the scheme row exists.
                sqlstr = sqlstr & "      decode(Scheme.sc_CODE,null, PACKAGEDETAIL_OP.PKN_RATE ,nvl(Scheme.pkn_rate,0)) Rate, "
                sqlstr = sqlstr & "      decode(Scheme.sc_CODE,null, PACKAGEDETAIL_OP.PKN_qty ,nvl(Scheme.pkn_qty,0)) qty "
            Else
                sqlstr = sqlstr & "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme, PACKAGEDETAIL_OP.PKN_RATE  Rate, PACKAGEDETAIL_OP.PKN_qty qty "
            End If
            sqlstr = sqlstr & "   FROM VW_PRODESCRIPTION PRODESCRIPTION,"
            sqlstr = sqlstr & "    PROGROUP,"
            sqlstr = sqlstr & "    PROCATEGORY, PACKAGEMASTER, PACKAGEDETAIL_OP,"
            sqlstr = sqlstr & "          billcounter"
            ' The scheme table is added to FROM only together with its join conditions further
            ' down. These three SchemeCode blocks must change together, or the query becomes a
            ' cross join or refers to an alias that is not there.
            If SchemeCode.Length > 0 Then
                sqlstr = sqlstr & "        , PACKAGEDETAIL_SCHEME scheme "
            End If
            sqlstr = sqlstr & "     WHERE PACKAGEMASTER.PK_CODE = PACKAGEDETAIL_OP.PK_CODE"
            sqlstr = sqlstr & "   AND PACKAGEDETAIL_OP.PD_CODE=PRODESCRIPTION.PD_CODE"
            ' The (+) makes billcounter optional, so a procedure with no matching outlet is still
            ' listed, with NULL Outlet and OutletCode.
            sqlstr = sqlstr & "    and  PRODESCRIPTION.ou_code= billcounter.ou_code (+)"
            sqlstr = sqlstr & "     AND PROGROUP.pc_Code = PROCATEGORY.pc_Code"
            sqlstr = sqlstr & "    AND PRODESCRIPTION.pg_code = PROGROUP.pg_Code"
            sqlstr = sqlstr & "    AND pdc_status = 'Y'"
            ' Only active procedures (pdc_status 'Y') whose PDC_REQINBILLSCRN flag is 'Y' are
            ' returned.
            sqlstr = sqlstr & "     AND PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y'"
            sqlstr = sqlstr & "    AND PACKAGEMASTER.PK_CODE = '" & SqlText(PackageCode) & "'"
            ' The hospital code comes from the HoCode session value rather than a parameter, so
            ' results depend on the caller's session.
            sqlstr = sqlstr & " and prodescription.mh_code='" & SqlText(HttpContext.Current.Session("HoCode")) & "' "
            If SchemeCode.Length > 0 Then
                sqlstr = sqlstr & "     AND PACKAGEDETAIL_OP.PK_CODE=Scheme.pk_code(+) "
                sqlstr = sqlstr & " and PACKAGEDETAIL_OP.pd_code=Scheme.pd_code (+)"
                ' The (+) on the SC_CODE comparison keeps the scheme filter inside the outer join.
                ' Without it, Oracle would drop every procedure the scheme does not cover instead
                ' of returning it with package figures.
                sqlstr = sqlstr & "      AND Scheme.sc_CODE(+)='" & SqlText(SchemeCode) & "'"
            End If
            sqlstr = sqlstr & "     ORDER BY  pdc_desc"

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a consultation's package items in one transaction, then returns True, or rolls back
    ''' and throws. The order is: load the visit and any saved consultation; create the consultation
    ''' if missing; resolve the ordering outlet; rewrite PACKAGEINVGST rows; remove request rows for
    ''' removed items and delete request masters left empty; if bSendRequest, add or update request
    ''' rows; finally store Comment on the consultation and visit rows. Failures are always rethrown
    ''' wrapped, never returned as False.
    ''' </summary>
    Public Function Save(_invDtoList As List(Of InvestigationPackageDTO), ByVal _OpConsultDto As OpConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbTransaction As OleDb.OleDbTransaction
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim __ClassDbFunctions As New ClassDbFunctions
        Dim _OpConsultDAl As New OpConsultDAL
        Dim _SavedOpConsultDto As New OpConsultDto
        Dim _OpConsultDTOTemp As New OpConsultDto
        ' Keeps a reference to what the caller passed, because _OpConsultDto is replaced below by
        ' either the newly saved or the previously saved consultation. The request master's
        ' priority is read from this caller-supplied object.
        _OpConsultDTOTemp = _OpConsultDto
        Dim _VisitDto As New VisitDto
        Dim _VisitDAL As New VisitDAL
        Dim sqlstr As String = ""
        Dim Dt As New DataTable()
        Dim OutletCode As String = ""
        Dim ItemSlno As Integer = 0

        Dim sql As String = ""
        Dim User As String = ""
        Dim Dt1 As New DataTable()

        Try
            sClinicalUser = _AppSettings.GetClinicalUser

            ' Both lookups run before the connection opens and are not given the transaction, so
            ' they see only already committed data.
            _SavedOpConsultDto = _OpConsultDAl.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            _VisitDto = _VisitDAL.GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")

            ' Throwing here happens before any transaction exists. The Catch block then skips
            ' rollback and reports "Failed to Save Investigation."
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If

            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            ' Every statement from here to Commit goes through _OleDbCommand on this transaction,
            ' so either all of them persist or none do.
            _OleDbTransaction = _OleDbConnection.BeginTransaction()
            _OleDbCommand.Transaction = _OleDbTransaction

            ' An OpnKey of 0 means no consultation is saved yet. It is created on the same
            ' connection and transaction, so it is rolled back along with the items if a later
            ' step fails.
            If _SavedOpConsultDto.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDAl.Save(_OpConsultDto, _OleDbConnection, _OleDbTransaction, "")
            Else
                _OpConsultDto = _SavedOpConsultDto
            End If

            ' Items are keyed by OpnKey, so nothing may be written without a real key.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' The ordering outlet comes first from the clinical parameters of the session
            ' hospital.
            sql = "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            _OleDbCommand.CommandText = sql
            ' Prefixing "" turns a missing row (Nothing) or a NULL column into an empty string, so
            ' the fallback test below covers both.
            OutletCode = "" & _OleDbCommand.ExecuteScalar()

            ' Fallback when the hospital has no configured outlet: the outlet whose description is
            ' CLINICAL.
            If OutletCode = "" Then
                sql = " select ou_code from outlet where ouc_desc='CLINICAL' "
                _OleDbCommand.CommandText = sql
                OutletCode = "" & _OleDbCommand.ExecuteScalar()
            End If

            ' Item rows are keyed by OPN_KEY, PK_CODE, PD_CODE and VSN_ORDER. An edit is done as
            ' delete plus insert. An item with neither flag is inserted directly, so resaving an
            ' existing item without ItemEditted hits the PR_PACKAGEINVGST key and produces
            ' "Primary Key Violation Found."
            For Each InvdtoTemp As InvestigationPackageDTO In _invDtoList
                ItemSlno = ItemSlno + 1
                ' Removed items are deleted only. Edited items are deleted here and inserted again
                ' by the block below with their new values.
                If InvdtoTemp.Removed Or InvdtoTemp.ItemEditted Then
                    sqlstr = " Delete from " & sClinicalUser & "PACKAGEINVGST where OPN_KEY=" & _OpConsultDto.OpnKey & "  "
                    sqlstr = sqlstr & " and  PK_CODE='" & SqlText(InvdtoTemp.PackageCode) & "' and pd_code='" & SqlText(InvdtoTemp.ProcedureCode) & "' and VSN_ORDER=" & InvdtoTemp.ItemSlno & ""
                    _OleDbCommand.CommandText = sqlstr
                    _OleDbCommand.ExecuteNonQuery()
                End If
                ' Every item that is not removed gets a fresh row, whether new or edited.
                If Not InvdtoTemp.Removed Then
                    sqlstr = " insert into " & sClinicalUser & "PACKAGEINVGST(OPN_KEY,VSC_SLNO,PT_NO,VSD_DATE,DO_CODE,PD_CODE,VSN_ORDER, "
                    sqlstr = sqlstr & "  OU_CODE,OUCODE1,PROCNAME,RATE,PRN_DOAPPROVEDQTY,PK_CODE,INVGST_REQUEST,"
                    sqlstr = sqlstr & " EDT_DATE,US_CODE,OPC_MHCODE) "
                    sqlstr = sqlstr & "                values("
                    sqlstr = sqlstr & _OpConsultDto.OpnKey & ","
                    sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.VisitSlNo) & "',"
                    sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.PatientNo) & "',"
                    ' The date is formatted with the invariant culture to match the to_date mask,
                    ' so the server culture cannot swap day and month. Only the day part of
                    ' VisitDate is stored.
                    sqlstr = sqlstr & "to_date('" & _OpConsultDto.VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                    sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.DoctorCode) & "',"
                    sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.ProcedureCode) & "',"
                    sqlstr = String.Concat(sqlstr, "", CStr(InvdtoTemp.ItemSlno), ",")
                    sqlstr = sqlstr & "'" & SqlText(OutletCode) & "',"
                    sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.OutletCode) & "',"
                    sqlstr = sqlstr & "'PACKAGE',"
                    sqlstr = String.Concat(sqlstr, "", CStr(InvdtoTemp.Rate), ",")
                    sqlstr = String.Concat(sqlstr, "", CStr(InvdtoTemp.ApprovedQuantity), ",")
                    sqlstr = sqlstr & " '" & SqlText(InvdtoTemp.PackageCode) & "',"
                    ' INVGST_REQUEST records whether this save also raised procedure requests.
                    sqlstr = sqlstr & "'" & IIf(bSendRequest, "Y", "N") & "',"
                    sqlstr = sqlstr & "sysdate,"
                    sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.UserCode) & "',"
                    ' OPC_MHCODE takes the MHCode argument, while the request tables below take
                    ' the session hoCode. The two can differ if the caller passes a different
                    ' code.
                    sqlstr = sqlstr & "'" & SqlText(MHCode) & "'"
                    sqlstr = sqlstr & ")"

                    User = InvdtoTemp.UserCode
                    _OleDbCommand.CommandText = sqlstr
                    _OleDbCommand.ExecuteNonQuery()
                End If
            Next

            ' Deletes the request detail line of each removed item, matched by the item's PRSlno,
            ' procedure code and item serial.
            For Each InvdtoTemp As InvestigationPackageDTO In _invDtoList
                If InvdtoTemp.Removed Then
                    sqlstr = " delete from patprocdreqdet where PR_SLNO = '" & SqlText(InvdtoTemp.PRSlno) & "' AND Pd_code='" & SqlText(InvdtoTemp.ProcedureCode) & "' and PRN_ITEMSLNO=" & InvdtoTemp.ItemSlno & ""
                    _OleDbCommand.CommandText = sqlstr
                    ' ExecuteScalar runs the DELETE as ExecuteNonQuery would; its return value is
                    ' ignored.
                    _OleDbCommand.ExecuteScalar()
                End If
            Next

            ' Runs as a separate pass after every detail delete, so the count reflects all
            ' removals of this save. Example: a master with two detail lines, both removed, counts
            ' 0 and is deleted. If only one is removed, the count is 1 and the master stays. A
            ' second removed item on the same master simply deletes nothing more.
            For Each InvdtoTemp As InvestigationPackageDTO In _invDtoList
                If InvdtoTemp.Removed Then
                    Dim mc As Object
                    sqlstr = "select count(*) from patprocdreqdet where PR_SLNO = '" & SqlText(InvdtoTemp.PRSlno) & "'"
                    _OleDbCommand.CommandText = sqlstr
                    mc = _OleDbCommand.ExecuteScalar()

                    ' COUNT(*) comes back as a boxed numeric, and the late-bound comparison with 0
                    ' treats it as a number.
                    If mc = 0 Then
                        sqlstr = " delete from patprocdreqmst where PR_SLNO = '" & SqlText(InvdtoTemp.PRSlno) & "'"
                        _OleDbCommand.CommandText = sqlstr
                        _OleDbCommand.ExecuteScalar()
                    End If

                End If
            Next

            ' Only items with ApprovalRequired False are turned into procedure requests. Items
            ' needing approval stay only in PACKAGEINVGST.
            If bSendRequest Then
                Dim progOutletCode As String = ""
                Dim PrSLNo As String = ""
                Dim prevOutlet As String = ""
                Dim prevPkg As String = ""
                Dim CurrentDate As String
                Dim _InvestigationDTOList As New List(Of InvestigationPackageDTO)

                ' Sorting by PackageCode puts each package's items next to each other, which the
                ' prevPkg check below relies on to open one master per package. Unsorted input A,
                ' B, A would open three masters; sorted, A, A, B opens two.
                _InvestigationDTOList = (From InvdtoTemp As InvestigationPackageDTO In _invDtoList Where InvdtoTemp.ApprovalRequired = False And InvdtoTemp.Removed = False Order By InvdtoTemp.PackageCode, InvdtoTemp.OutletCode, InvdtoTemp.ProcedureName Select InvdtoTemp).ToList()
                CurrentDate = DateTime.Now.ToString("dd/MM/yyyy") & ""
                __ClassDbFunctions.ConvertToDate(CurrentDate, Nothing, "dd/MM/yyyy")

                For Each InvdtoTemp As InvestigationPackageDTO In _InvestigationDTOList
                    ' Edited items update their existing detail line under the PRSlno they already
                    ' carry. New items are inserted under the current master.
                    If Not InvdtoTemp.ItemEditted Then
                        ' prevPkg advances only in the insert branch. A package whose earlier
                        ' items were all edited therefore opens a new master at its first new
                        ' item.
                        If InvdtoTemp.PackageCode <> prevPkg Then
                            ' The serial comes from gen_procd_req_slno for the current year and
                            ' the MHCode argument. NVL turns a NULL result into 0.
                            sqlstr = "   Select  NVL(gen_procd_req_slno((SELECT to_char(SYSDATE,'yyyy') as year FROM DUAL),'" & SqlText(MHCode) & "'),0) from dual"
                            _OleDbCommand.CommandText = sqlstr
                            PrSLNo = "" & _OleDbCommand.ExecuteScalar

                            ' Fallback serial: the four-digit current year followed by 000001.
                            If PrSLNo = "" Then
                                PrSLNo = Date.Today.Year & "" & "000001"
                            End If
                            ' One master per package. OU_CODE is the ordering outlet resolved
                            ' above, LB_CODE is the item's BillOutlet, and the user and hospital
                            ' come from session values.
                            sqlstr = " Insert into patprocdreqmst(PR_SLNO,VISIT_SLNO, PRD_DATE, OU_CODE, DO_CODE,"
                            sqlstr = sqlstr & "  PT_NO, LB_CODE,PK_CODE, US_CODE,PRC_PRIORITY,PRC_MHCODE) "
                            sqlstr = sqlstr & "values("
                            sqlstr = sqlstr & "'" & SqlText(PrSLNo) & "',"
                            sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.VisitSlNo) & "',"
                            sqlstr = sqlstr & "sysdate,"
                            sqlstr = sqlstr & "'" & SqlText(OutletCode) & "',"
                            sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.DoctorCode) & "',"
                            sqlstr = sqlstr & "'" & SqlText(_OpConsultDto.PatientNo) & "',"
                            sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.BillOutlet) & "',"
                            sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.PackageCode) & "',"
                            sqlstr = sqlstr & "'" & SqlText(HttpContext.Current.Session("UserCode")) & "',"
                            ' Priority comes from the caller's consultation object
                            ' (_OpConsultDTOTemp), not from the saved one that replaced
                            ' _OpConsultDto.
                            sqlstr = sqlstr & "'" & SqlText(_OpConsultDTOTemp.Priority) & "','" & SqlText(HttpContext.Current.Session("hoCode")) & "')"
                            _OleDbCommand.CommandText = sqlstr
                            _OleDbCommand.ExecuteNonQuery()
                        End If

                        ' Each detail line has PRN_QTY fixed at 1, the item's approved quantity,
                        ' the consulting doctor as approving doctor, and the item's outlet as
                        ' PRC_LBCODE.
                        sqlstr = " Insert into patprocdreqdet(PR_SLNO, PD_CODE,REMARKS,PAC_MARK, "
                        sqlstr = sqlstr & " PRN_QTY,PRN_DOAPPROVEDQTY,PRC_APPROVEDDOCTOR,PRN_ITEMSLNO,PDC_MHCODE,PRC_LBCODE) "
                        sqlstr = sqlstr & "values( "
                        sqlstr = sqlstr & "'" & SqlText(PrSLNo) & "',"
                        sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.ProcedureCode) & "',"
                        sqlstr = sqlstr & "'" & SqlText(InvdtoTemp.Remarks) & "','N',"
                        sqlstr = sqlstr & "1,"
                        sqlstr = String.Concat(sqlstr, "", CStr(InvdtoTemp.ApprovedQuantity), ",")
                        sqlstr = sqlstr & " '" & SqlText(_OpConsultDto.DoctorCode) & "',"
                        ' PRN_ITEMSLNO takes the same item serial written to VSN_ORDER in
                        ' PACKAGEINVGST. LoadInvestigations uses this match to find an item's
                        ' request line.
                        sqlstr = String.Concat(sqlstr, "", CStr(InvdtoTemp.ItemSlno), ",'")
                        sqlstr = sqlstr & SqlText(HttpContext.Current.Session("hoCode")) & "','" & SqlText(InvdtoTemp.OutletCode) & "')"
                        _OleDbCommand.CommandText = sqlstr
                        _OleDbCommand.ExecuteNonQuery()

                        progOutletCode = InvdtoTemp.OutletCode
                        prevPkg = InvdtoTemp.PackageCode
                    Else
                        ' The edit keeps the item on its original request line and resets PRN_QTY
                        ' to 1.
                        sqlstr = " update patprocdreqdet set REMARKS='" & SqlText(InvdtoTemp.Remarks) & "',"
                        sqlstr = sqlstr & "PRN_QTY=1,"
                        sqlstr = String.Concat(sqlstr, " PRN_DOAPPROVEDQTY=", CStr(InvdtoTemp.ApprovedQuantity), "")
                        sqlstr = sqlstr & " where PD_CODE='" & SqlText(InvdtoTemp.ProcedureCode) & "' and "
                        sqlstr = sqlstr & " PRN_ITEMSLNO=" & InvdtoTemp.ItemSlno & " and "
                        sqlstr = sqlstr & " PR_SLNO ='" & SqlText(InvdtoTemp.PRSlno) & "'"
                        _OleDbCommand.CommandText = sqlstr
                        _OleDbCommand.ExecuteNonQuery()
                    End If
                Next
            End If

            ' The comment updates run last, inside the same transaction, so a failure here also
            ' undoes the item changes. Comment is escaped inline the same way SqlText does.
            sqlstr = " Update  " & sClinicalUser & "oppatientconsult set OPC_DRCOMMENTS='" & Comment.Replace("'", "''") & "' "
            sqlstr = sqlstr & " where OPN_KEY=" & _OpConsultDto.OpnKey
            _OleDbCommand.CommandText = sqlstr
            _OleDbCommand.ExecuteNonQuery()

            ' visitdetl is addressed without the clinical prefix, unlike oppatientconsult above.
            sqlstr = " Update visitdetl set VSC_DRCOMMENTS='" & Comment.Replace("'", "''") & "' "
            sqlstr = sqlstr & " where VSC_SLNO='" & SqlText(_OpConsultDto.VisitSlNo) & "' "
            _OleDbCommand.CommandText = sqlstr
            _OleDbCommand.ExecuteNonQuery()

            ' Commit happens only after every statement has succeeded. Return True is reached only
            ' here.
            _OleDbTransaction.Commit()
            _OleDbConnection.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing when the failure happened before BeginTransaction (for
            ' example the visit check), so there is nothing to roll back.
            If _OleDbTransaction IsNot Nothing Then
                If _OleDbTransaction IsNot Nothing Then _OleDbTransaction.Rollback()
            End If
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A message naming the PR_PACKAGEINVGST constraint is reported as a duplicate item.
            ' Every other failure gets the generic message. The original exception is always kept
            ' as InnerException.
            If ex.Message.Contains("PR_PACKAGEINVGST") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Investigation.", ex)
            End If
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds the grid table of a consultation's saved package items. The return type is
    ''' undeclared, so callers receive Object holding a DataTable. Each PACKAGEINVGST row becomes
    ''' one row with scheme-adjusted quantity and value, a scheme flag and an item serial. Two
    ''' further queries per row fill in insurance approval status, priority, request serial, remarks
    ''' and billed state. Errors are logged and rethrown wrapped.
    ''' </summary>
    Public Function LoadInvestigations(OpnKey As Long)
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim Dt1 As New DataTable
        Dim Dt2 As New DataTable
        Dim clsDbFunctions = New ClassDbFunctions()
        Dim sqlstr As String = ""

        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection
            ' The inner query G collects each item with its package, procedure, package quantity
            ' and the visit's insurance serial and scheme. The outer query attaches the visit
            ' scheme's row for the same package and procedure, when one exists.
            sqlstr = "SELECT G.*,"
            sqlstr = sqlstr & "    DECODE (PACKAGEDETAIL_SCHEME.PD_CODE, NULL, 'N', 'Y') Covered,"
            sqlstr = sqlstr & "   DECODE(PACKAGEDETAIL_SCHEME.PKN_QTY,"
            sqlstr = sqlstr & "       NULL, 0,"
            sqlstr = sqlstr & "      PACKAGEDETAIL_SCHEME.PKN_QTY)"
            sqlstr = sqlstr & "  SCHEMEQTY"
            sqlstr = sqlstr & "   FROM PACKAGEDETAIL_SCHEME,"
            sqlstr = sqlstr & "    (SELECT pkgInvgst.VSC_SLNO,"
            sqlstr = sqlstr & "    pkgInvgst.pk_code,"
            sqlstr = sqlstr & "    PACKAGEMASTER.PKC_DESC,"
            sqlstr = sqlstr & "    pkgInvgst.PT_NO,"
            sqlstr = sqlstr & "    PRODESCRIPTION.PDC_DESC,"
            sqlstr = sqlstr & "    pkgInvgst.OU_CODE,"
            sqlstr = sqlstr & "    NVL (pkgInvgst.prn_doapprovedqty, 0) ApprQty,"
            sqlstr = sqlstr & "    PACKAGEDETAIL_OP.PKN_QTY QTY,"
            sqlstr = sqlstr & "    pkgInvgst.RATE,"
            sqlstr = sqlstr & "    pkgInvgst.VSD_DATE,"
            sqlstr = sqlstr & "    pkgInvgst.DO_CODE,"
            sqlstr = sqlstr & "    pkgInvgst.PD_CODE,"
            sqlstr = sqlstr & "    pkgInvgst.VSN_ORDER,"
            sqlstr = sqlstr & "    PRODESCRIPTION.CPT_CODE,"
            sqlstr = sqlstr & "    pkgInvgst.OUCODE1,"
            sqlstr = sqlstr & "    VISITMAST.INS_SLNO,"
            sqlstr = sqlstr & "    VISITMAST.SC_CODE,"
            sqlstr = sqlstr & "    VISITMAST.VSC_SLNO as VisitSerial,"
            sqlstr = sqlstr & "    VISITMAST.VSC_SLNOUNIQ,"
            sqlstr = sqlstr & "    NVL (pkgInvgst.SC_APPROVALREQ, 'N') SC_APPROVALREQ"
            sqlstr = sqlstr & "    FROM " & sClinicalUser & "PACKAGEINVGST pkgInvgst,"
            sqlstr = sqlstr & "    PRODESCRIPTION,"
            sqlstr = sqlstr & "    PACKAGEMASTER,"
            sqlstr = sqlstr & "    PACKAGEDETAIL_OP,"
            sqlstr = sqlstr & "    VISITMAST"
            sqlstr = sqlstr & "     WHERE PACKAGEMASTER.PK_CODE = pkgInvgst.PK_CODE"
            sqlstr = sqlstr & "     AND pkgInvgst.PD_CODE = PRODESCRIPTION.PD_CODE"
            sqlstr = sqlstr & "    AND PACKAGEMASTER.PK_CODE = PACKAGEDETAIL_OP.PK_CODE"
            sqlstr = sqlstr & "    AND pkgInvgst.PD_CODE = PACKAGEDETAIL_OP.PD_CODE"
            sqlstr = sqlstr & "    AND pkgInvgst.VSC_SLNO = VISITMAST.VSC_SLNO"
            sqlstr = sqlstr & "    AND pkgInvgst.opn_key = " & OpnKey & ") G"
            ' Outer joins keep items the scheme does not cover. For those, Covered is 'N' and
            ' SCHEMEQTY is 0.
            sqlstr = sqlstr & "    WHERE PACKAGEDETAIL_SCHEME.PD_CODE(+) = G.PD_CODE"
            sqlstr = sqlstr & "       AND PACKAGEDETAIL_SCHEME.SC_CODE(+) = G.SC_CODE"
            sqlstr = sqlstr & "       AND PACKAGEDETAIL_SCHEME.PK_CODE(+) = G.PK_CODE"
            sqlstr = sqlstr & "   ORDER BY G.VSN_ORDER"

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            ' Columns added without a type are String, so rates, quantities and serials are stored
            ' as text. Only Value is Double.
            Dt1.Columns.Add("PdCode")
            Dt1.Columns.Add("Description")
            Dt1.Columns.Add("CPT")
            Dt1.Columns.Add("Rate")
            Dt1.Columns.Add("Qty")
            Dt1.Columns.Add("Value", GetType(System.Double))
            Dt1.Columns.Add("Remarks")
            Dt1.Columns.Add("Scheme")
            Dt1.Columns.Add("ApprovalRequired")
            Dt1.Columns.Add("OutletCode")
            Dt1.Columns.Add("ApprovalStatus")
            Dt1.Columns.Add("Billed")
            Dt1.Columns.Add("Group")
            Dt1.Columns.Add("Type")
            Dt1.Columns.Add("Priority")
            Dt1.Columns.Add("ItemSlno")
            Dt1.Columns.Add("IsFutureRequest")
            Dt1.Columns.Add("FutureDate")
            Dt1.Columns.Add("RequestedDate")
            Dt1.Columns.Add("PRSlno")
            Dt1.Columns.Add("ApprQty")
            Dt1.Columns.Add("pkgDesc")
            Dt1.Columns.Add("pkCode")

            For Each dr1 As DataRow In Dt.Rows
                Dim dr2 As DataRow = Dt1.NewRow()
                dr2.Item("PdCode") = dr1.Item("PD_CODE")
                dr2.Item("Description") = dr1.Item("PDC_DESC")
                dr2.Item("CPT") = dr1.Item("CPT_CODE")
                dr2.Item("Rate") = dr1.Item("Rate")
                ' A nonzero scheme quantity takes precedence over the package quantity. A scheme
                ' quantity of 0, including the 0 produced for uncovered items, falls back to the
                ' package QTY.
                If Not IsDBNull(dr1.Item("SCHEMEQTY")) AndAlso dr1.Item("SCHEMEQTY") <> 0 Then
                    dr2.Item("Qty") = Val(dr1.Item("SCHEMEQTY"))
                Else
                    dr2.Item("Qty") = Val(dr1.Item("QTY"))
                End If
                ' NVL in the query turns a missing approved quantity into 0, and 0 is shown as
                ' blank rather than as a number.
                If Not IsDBNull(dr1.Item("ApprQTY")) AndAlso dr1.Item("ApprQTY") <> 0 Then
                    dr2.Item("ApprQty") = Val(dr1.Item("ApprQTY"))
                Else
                    dr2.Item("ApprQty") = ""
                End If

                ' Value uses the scheme-adjusted Qty set above and the query's RATE column.
                ' For example, package QTY 3 and RATE 200 give a Value of 400 when the
                ' scheme quantity is 2.
                dr2.Item("Value") = Val(dr2.Item("Qty") & "") * dr1.Item("Rate")
                ' The scheme flag is 'I' when the visit has both an insurance serial and a scheme
                ' code and the item is covered. It is 'Y' when covered with a scheme but no
                ' insurance serial, and 'N' otherwise. Example: SC_CODE set, INS_SLNO NULL and
                ' Covered 'Y' gives 'Y'.
                If Not IsDBNull(dr1.Item("INS_SLNO")) And Not IsDBNull(dr1.Item("SC_CODE")) And dr1.Item("Covered") = "Y" Then
                    dr2.Item("Scheme") = "I"
                ElseIf Not IsDBNull(dr1.Item("SC_CODE")) And dr1.Item("Covered") = "Y" Then
                    dr2.Item("Scheme") = "Y"
                Else
                    dr2.Item("Scheme") = "N"
                End If
                dr2.Item("ApprovalRequired") = dr1.Item("SC_APPROVALREQ")
                dr2.Item("OutletCode") = dr1.Item("OUCODE1")
                ' These defaults stand unless the insurance or request lookups below find a
                ' matching row.
                dr2.Item("ApprovalStatus") = "NotRequired"
                dr2.Item("Priority") = "L"
                ' Rows whose VSN_ORDER is 99 get the next serial after those already added:
                ' serials 1 and 2 give 3, and an empty table gives 1. Because the query sorts by
                ' VSN_ORDER, such rows come after the lower serials.
                If Not IsDBNull(dr1.Item("VSN_ORDER")) AndAlso dr1.Item("VSN_ORDER") = 99 Then
                    If Dt1.Rows.Count > 0 Then
                        Dim drtemp() As DataRow
                        drtemp = Dt1.Select("ItemSlno=max(ItemSlno)")
                        If drtemp.Length > 0 Then
                            ' Val converts the text serials to numbers before Max, so "10" ranks
                            ' above "9".
                            dr2.Item("ItemSlno") = (Aggregate r As DataRow In Dt1.Rows Into Max(Val(r.Item("ItemSlno") & ""))) + 1
                        End If
                    Else
                        dr2.Item("ItemSlno") = 1
                    End If

                Else
                    dr2.Item("ItemSlno") = dr1.Item("VSN_ORDER")

                End If

                dr2.Item("Billed") = "N"
                dr2.Item("pkgDesc") = dr1.Item("PKC_DESC")
                dr2.Item("pkCode") = dr1.Item("pk_code")

                ' Looks up insurance request lines for the same patient, procedure, doctor and
                ' unique visit serial. If several match, the last row read decides status,
                ' priority and PRSlno.
                sqlstr = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY from INSPROCREQMST,INSPROCREQDETL  "
                sqlstr = sqlstr & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO='" & SqlText(dr1.Item("PT_NO")) & "' and INSPROCREQDETL.PD_CODE='" & SqlText(dr1.Item("PD_CODE")) & "'"
                sqlstr = sqlstr & " AND INSPROCREQMST.VSC_SLNO = '" & SqlText(dr1.Item("VSC_SLNOUNIQ")) & "' "
                sqlstr = sqlstr & " and DO_CODE='" & SqlText(dr1.Item("DO_CODE")) & "' "
                _OleDbCommand.CommandText = sqlstr
                Using dr11 As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    While dr11.Read()
                        If Not dr11.IsDBNull(1) Then
                            ' NVL makes an unmarked line read 'N'. 'Y' means Approved, 'R' means
                            ' Rejected, and anything else means NotApproved.
                            If dr11.GetValue(1) = "Y" Then
                                dr2.Item("ApprovalStatus") = "Approved"
                            ElseIf dr11.GetValue(1) = "R" Then
                                dr2.Item("ApprovalStatus") = "Rejected"
                            Else
                                dr2.Item("ApprovalStatus") = "NotApproved"
                            End If
                        End If
                        dr2.Item("Priority") = dr11.GetValue(4)
                        dr2.Item("PRSlno") = dr11.GetValue(0)
                    End While
                End Using

                ' Looks up the procedure-request line Save wrote for this item, matched on item
                ' serial, package, visit and doctor. Running after the insurance lookup, it
                ' overwrites Priority and PRSlno whenever both find a row.
                sqlstr = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,'') From PATPROCDREQMST,PATPROCDREQDET  "
                ' The match uses the stored VSN_ORDER, not the serial reassigned above, so rows
                ' with VSN_ORDER 99 match request lines saved with 99.
                sqlstr = sqlstr & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO='" & SqlText(dr1.Item("PT_NO")) & "' and PATPROCDREQDET.PD_CODE='" & SqlText(dr1.Item("PD_CODE")) & "' and PATPROCDREQDET.PRN_ITEMSLNO=" & dr1.Item("VSN_ORDER") & "  AND  "
                sqlstr = sqlstr & " PATPROCDREQMST.PK_CODE='" & SqlText(dr1.Item("pk_code")) & "' AND"
                sqlstr = sqlstr & " PATPROCDREQMST.VISIT_SLNO = '" & SqlText(dr1.Item("VisitSerial")) & "' "
                sqlstr = sqlstr & " and DO_CODE='" & SqlText(dr1.Item("DO_CODE")) & "' "
                _OleDbCommand.CommandText = sqlstr
                Using dr12 As OleDbDataReader = _OleDbCommand.ExecuteReader()
                    While dr12.Read()
                        ' A bill number on the request line marks the item as billed.
                        If Not dr12.IsDBNull(1) Then
                            dr2.Item("Billed") = "Y"
                        Else
                            dr2.Item("Billed") = "N"
                        End If
                        dr2.Item("Priority") = dr12.GetValue(2)
                        dr2.Item("PRSlno") = dr12.GetValue(0)
                        dr2.Item("Remarks") = dr12.GetValue(3)

                    End While
                End Using
                ' AcceptChanges after each add leaves every row Unchanged, so callers receive a
                ' table with no pending edits.
                Dt1.Rows.Add(dr2)
                Dt1.AcceptChanges()
            Next
            _OleDbConnection.Close()
            Return Dt1
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the list loaders, this method rethrows a wrapped error instead of returning
            ' Nothing.
            Throw New Exception("Failed to Load Investigations", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the packages saved under one consultation for a patient and visit, one row per
    ''' distinct combination of package, outlet, user and doctor, ordered by package code. Errors
    ''' are logged and rethrown wrapped.
    ''' </summary>
    Public Function LoadPatientPackages(OpnKey As Long, PatientNo As String, VisitNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection
            ' DISTINCT removes the per-procedure duplicates. Because ou_code, us_code and do_code
            ' are selected too, a package whose items were saved by two users appears twice.
            sqlstr = "SELECT distinct a.pk_code,b.pkc_desc,b.pkc_alias,a.ou_code,a.us_code,a.do_code"
            sqlstr = sqlstr & "    FROM " & sClinicalUser & "PACKAGEINVGST A, packagemaster B"
            ' OpnKey is quoted as text here, so Oracle converts it when comparing with opn_key.
            sqlstr = sqlstr & "   where A.pk_code=B.pk_code and A.pt_no='" & SqlText(PatientNo) & "' and A.opn_key='" & OpnKey & "' and vsc_slno='" & SqlText(VisitNo) & "'"
            sqlstr = sqlstr & "   ORDER BY A.PK_CODE"
            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Load Investigations", ex)
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patients with package bills for a doctor, optionally within a date range and narrowed
    ''' by a patient number or name search. Each patient appears once, with a formatted name, age
    ''' and gender plus the doctor's name, ordered by patient name. Errors are logged and yield
    ''' Nothing.
    ''' </summary>
    Public Function LoadPackagePatients(DoCode As String, SearchVal As String, FromDate As DateTime, toDate As DateTime) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString

            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = "  SELECT DISTINCT"
            sqlstr = sqlstr & "      PATIENT.pt_no,"
            sqlstr = sqlstr & "   INITCAP (salutation.sac_alias) || ' ' || INITCAP (PATIENT.ptc_ptname)"
            sqlstr = sqlstr & "      PatientName,"
            sqlstr = sqlstr & "   PATIENT.PTN_YEARAGE,"
            sqlstr = sqlstr & "   PATIENT.ptn_monthage,"
            sqlstr = sqlstr & "   PATIENT.ptn_dayage,"
            sqlstr = sqlstr & "   PATIENT.ptc_ptname PATNAME,"
            ' Example: year age 34, NULL month age and day age 5 produce "34Y 0M  5D  ", with two
            ' spaces before the day part and two trailing.
            sqlstr = sqlstr & "   NVL(PATIENT.PTN_YEARAGE, 0) || 'Y' || ' '|| NVL (PATIENT.ptn_monthage, 0) || 'M'"
            sqlstr = sqlstr & "  || '  '"
            sqlstr = sqlstr & "  || NVL (PATIENT.ptn_dayage, 0)"
            sqlstr = sqlstr & "  || 'D'"
            sqlstr = sqlstr & "  || '  '"
            sqlstr = sqlstr & "     Age,"
            ' Any value other than 'F', including NULL, is shown as Male.
            sqlstr = sqlstr & "  DECODE (PATIENT.PTC_SEX, 'F', 'Female', 'Male') Gender,"
            sqlstr = sqlstr & "     PATIENT.PTD_DOB,"
            sqlstr = sqlstr & "     doctor.doc_name"
            sqlstr = sqlstr & "     FROM"
            sqlstr = sqlstr & "     patient,"
            sqlstr = sqlstr & "   salutation,"
            sqlstr = sqlstr & "   doctor"
            sqlstr = sqlstr & "   WHERE"
            ' The doctor table is filtered to this one doctor only to supply doc_name. The same
            ' code also restricts the bill subquery below.
            sqlstr = sqlstr & "    doctor.do_code = '" & SqlText(DoCode) & "'"
            sqlstr = sqlstr & "    AND patient.sa_code = salutation.sa_code(+)"

            sqlstr = sqlstr & " AND PATIENT.PT_NO IN"
            sqlstr = sqlstr & "        (SELECT DISTINCT PT_NO"
            sqlstr = sqlstr & "    FROM BILLMAST"
            sqlstr = sqlstr & "          WHERE "
            ' A DateTime parameter equals Nothing only at its default value, so the range is
            ' applied only when both dates are set. Each fragment ends with AND because the
            ' pk_code condition always follows. The range runs from the start of FromDate to
            ' 23:59:59 of toDate, so a single-day range covers that whole day.
            If FromDate <> Nothing And toDate <> Nothing Then
                sqlstr = sqlstr & "  billmast.bmd_date  between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                sqlstr = sqlstr & " TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND "
            End If
            ' Only bills carrying a package code count.
            sqlstr = sqlstr & "   billmast.pk_code IS NOT NULL"
            sqlstr = sqlstr & "  AND BILLMAST.DO_CODE = '" & SqlText(DoCode) & "')"

            ' Both sides are upper-cased, so the search ignores case and matches either the
            ' patient number or the name.
            If SearchVal <> "" Then
                sqlstr = sqlstr & " and UPPER(patient.PT_NO || ' ' || patient.PTC_PTNAME )like '%" & SqlText(SearchVal.ToUpper) & "%' "
            End If
            sqlstr = sqlstr & "    ORDER BY PATNAME  "

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists outpatient package bills for a patient and doctor in the session hospital, newest
    ''' first, with package code, description, bill number and formatted bill date. Errors are
    ''' logged and yield Nothing.
    ''' </summary>
    Public Function LoadBilledPackages(PatientNo As String, DoCode As String, FromDate As Date, ToDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection
            sqlstr = "select packagemaster.pk_code pkcode,packagemaster.pkc_desc pkgdesc,billmast.bmc_slno ,"
            ' In Oracle, HH is the 12-hour clock and is paired with the AM/PM marker.
            sqlstr = sqlstr & "   to_char( billmast.bmd_date,'dd/MM/yyyy HH:mi:ss AM') billdate"
            sqlstr = sqlstr & "   from billmast,packagemaster where pt_no='" & SqlText(PatientNo) & "'"
            ' The range is applied only when both dates are set and covers FromDate's midnight
            ' through ToDate at 23:59:59.
            If FromDate <> Nothing And ToDate <> Nothing Then
                sqlstr = sqlstr & "  AND billmast.bmd_date  between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                sqlstr = sqlstr & " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')  "
            End If
            sqlstr = sqlstr & "   AND billmast.pk_code IS NOT NULL"
            ' Restricts results to outpatient bills ('O').
            sqlstr = sqlstr & "   AND billmast.BMC_IPOP='O' "
            sqlstr = sqlstr & "   and packagemaster.pk_code=billmast.pk_code"
            sqlstr = sqlstr & "   and billmast.do_code='" & SqlText(DoCode) & "'"
            sqlstr = sqlstr & " and billmast.mh_code='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            sqlstr = sqlstr & "  order by bmd_date desc"
            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the procedures on one package bill with each line's billing status, the package
    ''' approval status and the formatted approval date. The rows are limited to the given patient,
    ''' doctor and package and to the session hospital. Errors are logged and yield Nothing.
    ''' </summary>
    Public Function LoadProcdFromPackage(PatientNo As String, Docode As String, PkCode As String, BillNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = " select BILLDETL.PD_CODE,BILLDETL.PKC_STATUS APPRVALBILLSTAT,PACKAGEBILLINGDETAILS.PKC_STATUS  APPRVLPKGSTATUS,"
            sqlstr = sqlstr & "  to_char(PACKAGEBILLINGDETAILS.PKD_APPROVEDDT,'dd/MM/yyyy HH:mi:ss AM') ApprDate,PRODESCRIPTION.PDC_DESC"
            sqlstr = sqlstr & " from BILLMAST, BILLDETL, PACKAGEBILLINGDETAILS, PRODESCRIPTION"
            sqlstr = sqlstr & " where BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO"
            sqlstr = sqlstr & " AND BILLMAST.BMC_SLNO=PACKAGEBILLINGDETAILS.BMC_SLNO"
            sqlstr = sqlstr & " AND BILLMAST.PK_CODE=BILLDETL.PK_CODE"
            sqlstr = sqlstr & " AND BILLMAST.PK_CODE=PACKAGEBILLINGDETAILS.PK_CODE"
            ' BMC_CNT pairs each bill line with its own approval row. Without it, every line would
            ' join to every approval row of the bill.
            sqlstr = sqlstr & " AND BILLDETL.BMC_CNT=PACKAGEBILLINGDETAILS.BMC_CNT"
            sqlstr = sqlstr & " AND BILLDETL.PD_CODE=PRODESCRIPTION.PD_CODE"
            sqlstr = sqlstr & "  AND BILLMAST.BMC_SLNO='" & SqlText(BillNo) & "'"
            sqlstr = sqlstr & " AND BILLMAST.PT_NO='" & SqlText(PatientNo) & "'"
            sqlstr = sqlstr & " AND BILLMAST.PK_CODE='" & SqlText(PkCode) & "'"
            sqlstr = sqlstr & " AND BILLMAST.DO_CODE='" & SqlText(Docode) & "'"
            ' The hospital filter is applied separately to all three tables that carry a hospital
            ' code.
            sqlstr = sqlstr & " AND BILLMAST.MH_CODE='" & SqlText(HttpContext.Current.Session("HOCODE")) & "'"
            sqlstr = sqlstr & " AND BILLDETL.MH_CODE='" & SqlText(HttpContext.Current.Session("HOCODE")) & "'"
            sqlstr = sqlstr & " AND PACKAGEBILLINGDETAILS.PKC_MHCODE='" & SqlText(HttpContext.Current.Session("HOCODE")) & "'"
            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Lists insurance approval requests with doctor name, cancel and close flags, readable
    ''' priority and an approval-file marker, newest first. Patient, doctor and date filters are
    ''' each optional. Errors are logged and yield Nothing.
    ''' </summary>
    Public Function LoadInsuredInvestListForPatient(PatientNo As String, DoCode As String, FrmDate As Date, toDate As Date) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = " SELECT INSPROCREQMST.INC_SLNO as IncSlno, "
            sqlstr = sqlstr & "       INSPROCREQMST.INS_SLNO as InsSlno,"
            sqlstr = sqlstr & "       INSPROCREQMST.PT_NO as PtNo, "
            sqlstr = sqlstr & "       INSPROCREQMST.IP_NO, "
            sqlstr = sqlstr & "       to_char(INSPROCREQMST.INS_DATE,'dd/MM/yyyy hh:mi:ss am') as InsDate, "
            sqlstr = sqlstr & "       INSPROCREQMST.DO_CODE, "
            sqlstr = sqlstr & "       DOCTOR.DOC_NAME as DocName,"
            sqlstr = sqlstr & "       INSPROCREQMST.INS_CANCEL,"
            sqlstr = sqlstr & "       INSPROCREQMST.INC_CLOSE,"
            sqlstr = sqlstr & "       INSPROCREQMST.VSC_SLNO,"
            ' 'L' and 'H' become Low and High; any other priority is NULL. APPROVALFILE is 'N'
            ' when no approval file path is stored, and the path itself otherwise.
            sqlstr = sqlstr & "       decode(INSPROCREQMST.INS_PRIORITY,'L','Low','H','High') as InsPriority, nvl(INC_APPRFILEPATH,'N') APPROVALFILE "
            sqlstr = sqlstr & "  FROM INSPROCREQMST,DOCTOR "
            sqlstr = sqlstr & "  WHERE DOCTOR.DO_CODE=INSPROCREQMST.DO_CODE "
            ' Only Nothing skips a filter. Any other string, including an empty one, is applied as
            ' an equality test.
            If Not IsNothing(PatientNo) Then
                sqlstr = sqlstr & "  AND INSPROCREQMST.PT_NO='" & SqlText(PatientNo) & "' "
            End If
            If Not IsNothing(DoCode) Then
                sqlstr = sqlstr & "  AND  INSPROCREQMST.DO_CODE='" & SqlText(DoCode) & "'"
            End If
            ' trunc drops the time of day, so requests anywhere on either end date are included.
            If FrmDate <> Nothing And toDate <> Nothing Then
                sqlstr = sqlstr & "  AND trunc(INSPROCREQMST.INS_DATE) >= to_date('" & FrmDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                sqlstr = sqlstr & "  AND trunc(INSPROCREQMST.INS_DATE) <= to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            End If
            sqlstr = sqlstr & "  order by INSPROCREQMST.INS_DATE desc "

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the lines of one insurance request with procedure description, insurer mark and
    ''' remarks. The ApprovalRem column is chosen as described at the DECODE below. Errors are
    ''' logged and yield Nothing.
    ''' </summary>
    Public Function LoadInsuredInvestDetl(InsurSlno As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = " SELECT INSPROCREQDETL.INC_SLNO, "
            sqlstr = sqlstr & "       INSPROCREQDETL.PD_CODE AS ProCode, "
            sqlstr = sqlstr & "       PRODESCRIPTION.PDC_DESC AS ProDesc, "
            sqlstr = sqlstr & "       INSPROCREQDETL.INS_MARK AS InsMarked, "
            sqlstr = sqlstr & "       INSPROCREQDETL.REMARKS, "
            ' The remark on the matching procedure-request line wins. Only when it is NULL is the
            ' denial description used.
            sqlstr = sqlstr & "       decode(patprocdreqdet.REMARKS,null, eclaimdenialcode.DENIAL_DESCR,patprocdreqdet.REMARKS) ApprovalRem "
            sqlstr = sqlstr & "  FROM INSPROCREQMST, "
            sqlstr = sqlstr & "       INSPROCREQDETL, "
            sqlstr = sqlstr & "       PRODESCRIPTION,  "
            sqlstr = sqlstr & "       patprocdreqdet, "
            sqlstr = sqlstr & "       eclaimdenialcode "
            sqlstr = sqlstr & " WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO "
            sqlstr = sqlstr & "       AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
            ' Outer joins keep lines that have no procedure-request line or no denial code, with
            ' NULL in the joined columns.
            sqlstr = sqlstr & "  and INSPROCREQDETL.pr_SLNO = patprocdreqdet.pr_SLNO(+) "
            sqlstr = sqlstr & " AND INSPROCREQDETL.PD_CODE = patprocdreqdet.PD_CODE(+)"
            ' trim on both sides lets padded and unpadded denial codes match.
            sqlstr = sqlstr & " and trim(INSPROCREQDETL.INC_DENIALCODE)=trim(eclaimdenialcode.DENIAL_CODE(+))"
            sqlstr = sqlstr & " AND INSPROCREQDETL.INC_SLNO='" & SqlText(InsurSlno) & "'"

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using
            _OleDbConnection.Close()
            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same result shape as LoadPackagePatients, so callers can bind either one the same way. Here
    ''' the patient must have an insurance approval request by the doctor, optionally within the
    ''' date range; no package condition applies.
    ''' </summary>
    Public Function LoadInsurancePatients(DoCode As String, SearchVal As String, FromDate As DateTime, toDate As DateTime) As DataTable
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim Dt As New DataTable
        Dim sqlstr As String = ""
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString

            _OleDbConnection.Open()
            sClinicalUser = _AppSettings.GetClinicalUser
            _OleDbCommand.Connection = _OleDbConnection

            sqlstr = "  SELECT DISTINCT"
            sqlstr = sqlstr & "      PATIENT.pt_no,"
            sqlstr = sqlstr & "   INITCAP (salutation.sac_alias) || ' ' || INITCAP (PATIENT.ptc_ptname)"
            sqlstr = sqlstr & "      PatientName,"
            sqlstr = sqlstr & "   PATIENT.PTN_YEARAGE,"
            sqlstr = sqlstr & "   PATIENT.ptn_monthage,"
            sqlstr = sqlstr & "   PATIENT.ptn_dayage,"
            sqlstr = sqlstr & "   PATIENT.ptc_ptname PATNAME,"
            sqlstr = sqlstr & "   NVL(PATIENT.PTN_YEARAGE, 0) || 'Y' || ' '|| NVL (PATIENT.ptn_monthage, 0) || 'M'"
            sqlstr = sqlstr & "  || '  '"
            sqlstr = sqlstr & "  || NVL (PATIENT.ptn_dayage, 0)"
            sqlstr = sqlstr & "  || 'D'"
            sqlstr = sqlstr & "  || '  '"
            sqlstr = sqlstr & "     Age,"
            sqlstr = sqlstr & "  DECODE (PATIENT.PTC_SEX, 'F', 'Female', 'Male') Gender,"
            sqlstr = sqlstr & "     PATIENT.PTD_DOB,"
            sqlstr = sqlstr & "     doctor.doc_name"
            sqlstr = sqlstr & "     FROM"
            sqlstr = sqlstr & "     patient,"
            sqlstr = sqlstr & "   salutation,"
            sqlstr = sqlstr & "   doctor"
            sqlstr = sqlstr & "   WHERE"
            sqlstr = sqlstr & "    doctor.do_code = '" & SqlText(DoCode) & "'"
            sqlstr = sqlstr & "    AND patient.sa_code = salutation.sa_code(+)"

            sqlstr = sqlstr & " AND PATIENT.PT_NO IN"
            sqlstr = sqlstr & "        (SELECT DISTINCT PT_NO"
            sqlstr = sqlstr & "    FROM INSPROCREQMST"
            sqlstr = sqlstr & "          WHERE "
            ' The range applies only when both dates are set. The trailing AND is needed because
            ' the doctor condition always follows.
            If FromDate <> Nothing And toDate <> Nothing Then
                sqlstr = sqlstr & "  INSPROCREQMST.INS_DATE  between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                sqlstr = sqlstr & " TO_DATE('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND "
            End If
            sqlstr = sqlstr & "  INSPROCREQMST.DO_CODE = '" & SqlText(DoCode) & "')"

            If SearchVal <> "" Then
                sqlstr = sqlstr & " and UPPER(patient.PT_NO || ' ' || patient.PTC_PTNAME )like '%" & SqlText(SearchVal.ToUpper) & "%' "
            End If
            sqlstr = sqlstr & "    ORDER BY PATNAME  "

            _OleDbCommand.CommandText = sqlstr
            Using dr As OleDbDataReader = _OleDbCommand.ExecuteReader()
                Dt.Load(dr)
            End Using

            _OleDbConnection.Close()

            Return Dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the billing outlet configured in VW_OPPARAM for the given hospital code. It does not
    ''' use the clinical prefix.
    ''' </summary>
    Public Function GetPackageOutlet(mhCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim _OleDbConnection As New OleDb.OleDbConnection
        Dim _OleDbCommand As New OleDb.OleDbCommand
        Dim sqlstr As String = ""
        Dim outlet As String
        Try
            _OleDbConnection.ConnectionString = _AppSettings.GetConnectionString
            _OleDbConnection.Open()
            _OleDbCommand.Connection = _OleDbConnection
            sqlstr = "select OPC_BILLOUTLET from VW_OPPARAM where MH_CODE='" & SqlText(mhCode) & "'"
            _OleDbCommand.CommandText = sqlstr
            ' Prefixing "" turns no row or a NULL value into an empty string.
            outlet = _OleDbCommand.ExecuteScalar() & ""
            _OleDbConnection.Close()
            Return outlet
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors also return an empty string, so callers cannot tell a failure from an
            ' unconfigured outlet.
            Return ""
        Finally
            _OleDbCommand.Dispose()
            _OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns any value into text for a quoted SQL literal. Nothing and DBNull become an empty
    ''' string through concatenation, and each single quote is doubled, so a'b becomes a''b. Numeric
    ''' values that the methods concatenate directly do not pass through here.
    ''' </summary>
    Private Shared Function SqlText(ByVal Value As Object) As String
        Return CStr(Value & "").Replace("'", "''")
    End Function

End Class
