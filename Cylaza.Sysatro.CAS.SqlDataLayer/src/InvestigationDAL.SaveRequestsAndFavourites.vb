' Reads and saves investigation orders for a consultation or a discharge, the doctor's and
' department's favourite procedures, and the requests raised from those orders, using OLE DB
' commands with positional ? parameters. Each public Doc/Dept pair hands off to one private worker
' with a bDept flag, so both favourite tables share one query and one save loop. Save and
' SaveDischargeInvgst work in a single transaction: they pick the ordering outlet with
' GetInvRequestOutlet, upsert each order through SaveInvRow, then pass the same list to
' SaveInvRequests, which writes request numbers back into each item's PRSlno. Values are always
' added in the same order as their placeholders in the built SQL. Errors are logged through
' AppSettings.SaveTextToFile; the readers return False or Nothing, and the order saves roll back
' and rethrow.
Partial Public Class InvestigationDAL

    ''' <summary>
    ''' True when the patient has lab or scan results of this doctor's orders that are checked but
    ''' not yet viewed by the doctor, within the given visit when VisitSlno is set.
    ''' </summary>
    Public Function CheckPendingStatus(ByVal DoCode As String, ByVal PatientNo As String, Optional ByVal VisitSlno As String = "") As Boolean
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim stSql As String = ""
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' One statement sums two scalar subqueries, one per result table, so a single round
            ' trip counts both. For example, 2 pending tests and 0 pending scans give 2, which
            ' means True.
            For Each sTable As String In New String() {"testresult", "scanresult"}
                ' The first pass opens with "select (" and the second joins with ") + ("; the text
                ' added after the loop closes the bracket, giving select (A) + (B) from dual.
                stSql &= IIf(stSql = "", "select (", ") + (")
                stSql &= "select count(*) from billmast, billdetl, " & sTable & " R where billmast.bmc_slno = billdetl.bmc_slno "
                stSql &= " and billdetl.bmc_slno = R.bmc_slno and billdetl.pd_code = R.pd_code and billdetl.bmc_cnt = R.bmc_cnt "
                stSql &= " and billmast.pt_no = ? and billdetl.bmc_do_code = ? "
                ' Each table has its own checked and viewed flag columns. Through nvl, a null
                ' checked flag never counts, and a null viewed flag counts as not yet viewed.
                stSql &= IIf(sTable = "testresult", " and nvl(R.TSC_CHECKED,'N') = 'Y' and nvl(R.TDC_DOCTORVIEW,'N') = 'N' ", " and nvl(R.SCAN_CHECKED,'N') = 'Y' and nvl(R.SCAN_DOCTORVIEW,'N') = 'N' ")
                ' Values are added per subquery in placeholder order: patient, doctor, then visit
                ' when one is given. That makes six values with a visit and four without.
                oCmd.Parameters.AddWithValue("?", PatientNo & "")
                oCmd.Parameters.AddWithValue("?", DoCode & "")
                If VisitSlno <> "" Then
                    stSql &= " and billmast.vsc_slno = ? "
                    oCmd.Parameters.AddWithValue("?", VisitSlno)
                End If
            Next
            oCmd.CommandText = stSql & ") from dual"
            ' Any positive total of the two counts means at least one result is waiting.
            Dim bPending As Boolean = CLng(oCmd.ExecuteScalar()) > 0
            oConn.Close()
            Return bPending
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A database error comes back as False, the same answer as "nothing pending".
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The procedure types (CLINICALPROCCODE) of the session hospital's active procedures.
    ''' </summary>
    Public Function GetProcedureType() As DataTable
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTable As New DataTable
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' distinct and the not-null test leave one row per procedure type that is actually in
            ' use.
            oCmd.CommandText = "select distinct CLINICALPROCCODE from VW_PRODESCRIPTION where MH_CODE = ? and PDC_STATUS = 'Y' and CLINICALPROCCODE is not null order by CLINICALPROCCODE"
            ' Appending "" turns a missing session entry into an empty string, so the query simply
            ' finds no rows.
            oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            Using oReader As OleDb.OleDbDataReader = oCmd.ExecuteReader()
                oTable.Load(oReader)
            End Using
            oConn.Close()
            Return oTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure the caller gets Nothing, not an empty table, and has to check for it.
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Procedures with the doctor's favourite marks (drprocedure, per consult type). FilterVal is a
    ''' procedure type (CLINICALPROCCODE, "" or "ALL" for all), ProCode words that must all appear
    ''' in the description, SecondaryDesc "Y" shows the CPT description, ProGroup a procedure group.
    ''' </summary>
    Public Function GetProcedureforDocFavourite(ByVal DocCode As String, ByVal FilterVal As String, Optional ByVal ProCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal SecondaryDesc As String = "", Optional ByVal ProGroup As String = "") As DataTable
        Return LoadFavouriteProcedures(False, DocCode, FilterVal, ProCode, bFavourites, ConsultType, SecondaryDesc, ProGroup)
    End Function

    ''' <summary>
    ''' As GetProcedureforDocFavourite, with the marks of the doctor's department (deptprocedure).
    ''' </summary>
    Public Function GetProcedureforDeptFavourite(ByVal DocCode As String, ByVal FilterVal As String, Optional ByVal ProCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal ConsultType As String = "O", Optional ByVal SecondaryDesc As String = "", Optional ByVal ProGroup As String = "") As DataTable
        Return LoadFavouriteProcedures(True, DocCode, FilterVal, ProCode, bFavourites, ConsultType, SecondaryDesc, ProGroup)
    End Function

    ''' <summary>
    ''' Builds one outer-join query over the active procedures of the session hospital and marks
    ''' each one with the owner's favourite row, if there is one; bDept picks deptprocedure or
    ''' drprocedure.
    ''' </summary>
    Private Function LoadFavouriteProcedures(ByVal bDept As Boolean, ByVal DocCode As String, ByVal FilterVal As String, ByVal ProCode As String, ByVal bFavourites As Boolean, ByVal ConsultType As String, ByVal SecondaryDesc As String, ByVal ProGroup As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTable As New DataTable
        Dim stSql As String
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' sOwner is the value the favourite table is joined on: the doctor code for
            ' drprocedure, or the department found just below for deptprocedure.
            Dim sOwner As String = DocCode & ""
            If bDept Then
                ' The doctor's department comes first: an outer join can not take a subquery.
                oCmd.CommandText = "select SPECIALITY.DP_CODE from DOCTOR, SPECIALITY where DOCTOR.SP_CODE = SPECIALITY.SP_CODE and DOCTOR.DO_CODE = ?"
                oCmd.Parameters.AddWithValue("?", DocCode & "")
                ' With no matching doctor, ExecuteScalar gives Nothing and & "" makes it "". The
                ' join then finds no favourite rows, so every procedure is marked 'N'.
                sOwner = oCmd.ExecuteScalar() & ""
                ' Cleared so the department lookup's value does not stay ahead of the main query's
                ' positional placeholders.
                oCmd.Parameters.Clear()
            End If
            ' ROW_NUMBER uses the same order as the final sort, so SLNO runs 1, 2, 3 down the
            ' result. Favourite is 'Y' only where the outer join found a row.
            stSql = "select ROW_NUMBER() over(order by P.PDC_DESC) SLNO, decode(F.PD_CODE,null,'N','Y') Favourite, "
            ' The first placeholder is SecondaryDesc. With 'Y' the CPT description is shown,
            ' falling back to the plain description when that is null.
            stSql &= " decode(?,'Y',nvl(P.PDC_CPTDESC,P.PDC_DESC),P.PDC_DESC) PDC_DESC, P.PD_CODE, P.CLINICALPROCCODE, P.PG_CODE, P.CPT_CODE, "
            oCmd.Parameters.AddWithValue("?", SecondaryDesc & "")
            If bDept Then
                ' Department favourites have no nick name or default flag, so constants keep the
                ' same columns and names as the doctor query.
                stSql &= " '' NickName, 'N' DefaultValue, nvl(F.RANK,0) SortOrder from VW_PRODESCRIPTION P, deptprocedure F "
                ' The (+) marks make the favourite table the optional side. Putting the owner and
                ' consult-type tests on it as well keeps procedures with no matching favourite,
                ' instead of dropping them.
                stSql &= " where F.PD_CODE(+) = P.PD_CODE and F.DP_CODE(+) = ? and F.DPC_CONSULTTYPE(+) = ? "
            Else
                stSql &= " F.DPC_FAVNAME NickName, nvl(F.DEFVAL,'N') DefaultValue, nvl(F.DR_RANK,0) SortOrder from VW_PRODESCRIPTION P, drprocedure F "
                stSql &= " where F.PD_CODE(+) = P.PD_CODE and F.DO_CODE(+) = ? and F.DPC_CONSULTTYPE(+) = ? "
            End If
            ' For either table, the owner and the consult type bind to the two join placeholders,
            ' in that order.
            oCmd.Parameters.AddWithValue("?", sOwner)
            oCmd.Parameters.AddWithValue("?", ConsultType & "")
            stSql &= " and P.PDC_STATUS = 'Y' and P.PDC_REQINBILLSCRN = 'Y' and P.MH_CODE = ? "
            oCmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            ' An empty filter or "ALL" in any letter case means no filter on procedure type.
            If FilterVal <> "" AndAlso FilterVal.ToUpper <> "ALL" Then
                stSql &= " and P.CLINICALPROCCODE = ? "
                oCmd.Parameters.AddWithValue("?", FilterVal)
            End If
            If ProGroup <> "" Then
                stSql &= " and P.PG_CODE = ? "
                oCmd.Parameters.AddWithValue("?", ProGroup)
            End If
            If ProCode <> "" Then
                ' Each space-separated word adds its own LIKE test, so every word must appear
                ' somewhere in the description, CPT code or alias, in any order. For example, "x
                ' ray" adds %X% and %RAY%.
                For Each sWord As String In ProCode.ToUpper.Split(" "c)
                    stSql &= " and upper(P.PDC_DESC || ' ' || P.CPT_CODE || ' ' || P.PDC_ALIAS) like ? "
                    oCmd.Parameters.AddWithValue("?", "%" & sWord & "%")
                Next
            End If
            If bFavourites Then
                ' With bFavourites only matched rows are returned; without it the whole active
                ' list comes back, each row with its mark.
                stSql &= " and decode(F.PD_CODE,null,'N','Y') = 'Y' "
            End If
            oCmd.CommandText = stSql & " order by P.PDC_DESC"
            Using oReader As OleDb.OleDbDataReader = oCmd.ExecuteReader()
                oTable.Load(oReader)
            End Using
            oConn.Close()
            Return oTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Rewrites the doctor's favourite procedures (drprocedure) for the consult type: each listed
    ''' procedure is deleted and inserted again when still a favourite. One transaction.
    ''' </summary>
    Public Function SaveFavourite(ByVal _ProcedureDtoList As List(Of Core.InverstigationFavouriteDTO), Optional ByVal ConsultType As String = "O") As Boolean
        Return SaveFavouriteProcedures(False, _ProcedureDtoList, ConsultType)
    End Function

    ''' <summary>
    ''' As SaveFavourite, for the department of each item's doctor (deptprocedure).
    ''' </summary>
    Public Function SaveDepartFavourite(ByVal _ProcedureDtoList As List(Of Core.InverstigationFavouriteDTO), Optional ByVal ConsultType As String = "O") As Boolean
        Return SaveFavouriteProcedures(True, _ProcedureDtoList, ConsultType)
    End Function

    ''' <summary>
    ''' Replaces favourite rows item by item inside one transaction; bDept writes deptprocedure
    ''' under the department of each item's doctor, otherwise drprocedure under the doctor.
    ''' </summary>
    Private Function SaveFavouriteProcedures(ByVal bDept As Boolean, ByVal _ProcedureDtoList As List(Of Core.InverstigationFavouriteDTO), ByVal ConsultType As String) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        ' This subquery has its own placeholder, bound to the item's doctor code, so department
        ' statements take a doctor code and the database resolves the department.
        Const sDeptOfDoctor As String = "(select SPECIALITY.DP_CODE from DOCTOR, SPECIALITY where DOCTOR.SP_CODE = SPECIALITY.SP_CODE and DOCTOR.DO_CODE = ?)"
        Try
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans
            ' Every listed item is deleted first and inserted again only when Favourite is set.
            ' Unmarking an item removes its row, and saving an item twice still leaves one row.
            For Each oItem As Core.InverstigationFavouriteDTO In _ProcedureDtoList
                ' Each statement builds its own value list, so the previous one is cleared first.
                oCmd.Parameters.Clear()
                If bDept Then
                    oCmd.CommandText = "delete from deptprocedure where PD_CODE = ? and DPC_CONSULTTYPE = ? and DP_CODE = " & sDeptOfDoctor
                Else
                    oCmd.CommandText = "delete from drprocedure where PD_CODE = ? and DPC_CONSULTTYPE = ? and DO_CODE = ?"
                End If
                oCmd.Parameters.AddWithValue("?", oItem.ProcCode & "")
                oCmd.Parameters.AddWithValue("?", ConsultType & "")
                ' The third value is the doctor code for both tables: it is compared with DO_CODE
                ' directly, or fed into the department subquery.
                oCmd.Parameters.AddWithValue("?", oItem.DocCode & "")
                oCmd.ExecuteNonQuery()
                If oItem.Favourite Then
                    oCmd.Parameters.Clear()
                    If bDept Then
                        oCmd.CommandText = "insert into deptprocedure(DP_CODE, PD_CODE, DPC_CONSULTTYPE, RANK) values(" & sDeptOfDoctor & ", ?, ?, ?)"
                        oCmd.Parameters.AddWithValue("?", oItem.DocCode & "")
                    Else
                        ' The insert takes department and speciality from the doctor row. The
                        ' outer join keeps the row when the speciality is missing, leaving DP_CODE
                        ' null. An unknown doctor code inserts nothing and raises no error.
                        oCmd.CommandText = "insert into drprocedure(DP_CODE, SP_CODE, DO_CODE, PD_CODE, DPC_CONSULTTYPE, DPC_FAVNAME, DEFVAL, DR_RANK) " &
                            "select SPECIALITY.DP_CODE, DOCTOR.SP_CODE, DOCTOR.DO_CODE, ?, ?, ?, ?, ? from DOCTOR, SPECIALITY where DOCTOR.SP_CODE = SPECIALITY.SP_CODE(+) and DOCTOR.DO_CODE = ?"
                    End If
                    ' Placeholder order for departments: doctor (inside the subquery), procedure,
                    ' consult type, rank. For doctors: procedure, consult type, nick name,
                    ' default, rank, doctor.
                    oCmd.Parameters.AddWithValue("?", oItem.ProcCode & "")
                    oCmd.Parameters.AddWithValue("?", ConsultType & "")
                    If Not bDept Then
                        oCmd.Parameters.AddWithValue("?", oItem.NickName & "")
                        oCmd.Parameters.AddWithValue("?", IIf(oItem.DefaultValue, "Y", "N"))
                    End If
                    oCmd.Parameters.AddWithValue("?", oItem.SortOrder)
                    If Not bDept Then oCmd.Parameters.AddWithValue("?", oItem.DocCode & "")
                    oCmd.ExecuteNonQuery()
                End If
            Next
            ' Commit happens only after every item is done, so one failing item undoes all earlier
            ' deletes and inserts of the call.
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' The rollback runs only once a transaction was begun; the caller then receives False.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the consultation's orders in one transaction: makes sure the consultation exists,
    ''' writes the listed items to OPPATIENTINVGST (today's orders) or FUTUREINVGSTREQ (orders with a
    ''' future date), updating stored ones in place, drops the request lines of removed items, and with bSendRequest raises
    ''' the requests (PATPROCDREQMST/DET, or INSPROCREQMST/DETL where approval is required) that
    ''' LoadInvestigations reads back by item number. The comment goes to the consultation and the
    ''' visit. Returns True or throws.
    ''' </summary>
    Public Function Save(ByVal _invDtoList As List(Of Core.InvestigationDto), ByVal _OpConsultDto As Core.OpConsultDto, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "", Optional ByVal sDraft As String = "") As Boolean
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Dim _OpConsultDAL As New OpConsultDAL
        Dim _SavedOpConsultDto As Core.OpConsultDto
        Dim _VisitDto As Core.VisitDto
        ' The request priority is the caller's, not that of the saved consultation.
        Dim sPriority As String = _OpConsultDto.Priority & ""
        Dim sUser As String = System.Web.HttpContext.Current.Session("UserCode") & ""
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Dim sOutlet As String
        Try
            ' sClinicalUser is set on each call and prefixes the clinical table names used here
            ' and in the helper methods.
            sClinicalUser = objAppSettings.GetClinicalUser()
            If MHCode = "" Then MHCode = sHoCode
            ' The consultation and visit are read before the transaction begins, so the checks
            ' below happen before any write.
            _SavedOpConsultDto = _OpConsultDAL.GetOpConsultation(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "N")
            _VisitDto = New VisitDAL().GetVisit(_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, "")
            ' With no visit found the save stops here. No transaction exists yet, so the catch
            ' block only logs and wraps the error.
            If _VisitDto.VisitSlNo.Length = 0 Then
                Throw New Exception("Failed to Get Visit Details.")
            End If
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans
            ' An OpnKey of 0 means no consultation is stored. It is saved on this connection and
            ' transaction; otherwise the stored consultation replaces the caller's, and its visit
            ' date and doctor are written below.
            If _SavedOpConsultDto.OpnKey = 0 Then
                _OpConsultDto = _OpConsultDAL.Save(_OpConsultDto, oConn, oTrans, "")
            Else
                _OpConsultDto = _SavedOpConsultDto
            End If
            ' A key of 0 after saving means the consultation could not be written, and the whole
            ' transaction is rolled back.
            If _OpConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If
            sOutlet = GetInvRequestOutlet(oCmd)

            ' The database clock is read once, so every row written by this call carries the same
            ' time stamp.
            Dim dNow As DateTime = CDate(OPBillDAL.OpBillSql(oCmd, "select sysdate from dual").ExecuteScalar())
            For Each oInv As Core.InvestigationDto In _invDtoList
                ' A current order lives in OPPATIENTINVGST, one with a due date in FUTUREINVGSTREQ;
                ' a removed order leaves both. A stored order is updated in place, keeping its
                ' request date, so its request lines still find it.
                Dim aKeyVals() As Object = {_OpConsultDto.OpnKey, oInv.ProcedureCode, oInv.ItemSlno}
                ' An unset Date equals Nothing, so any real date makes the item a future order.
                Dim bFuture As Boolean = oInv.FutureReqDate <> Nothing
                ' A future item is removed from the current table, which moves an order that has
                ' been rescheduled. A removed item is deleted from both tables.
                If oInv.Removed OrElse bFuture Then OPBillDAL.OpBillSql(oCmd, "delete from " & sClinicalUser & "OPPATIENTINVGST where OPN_KEY = ? and PD_CODE = ? and VSN_ORDER = ?", aKeyVals).ExecuteNonQuery()
                ' A current item is removed from the future table, which moves an order back to
                ' today.
                If oInv.Removed OrElse Not bFuture Then OPBillDAL.OpBillSql(oCmd, "delete from " & sClinicalUser & "FUTUREINVGSTREQ where OPN_KEY = ? and PD_CODE = ? and FIN_ORDER = ?", aKeyVals).ExecuteNonQuery()
                If oInv.Removed Then Continue For
                If Not bFuture Then
                    ' This table has no insert-only columns, so EDT_DATE is rewritten on every
                    ' save. VSD_DATE keeps only the date part, and INVGST_REQUEST records whether
                    ' requests were sent.
                    SaveInvRow(oCmd, sClinicalUser & "OPPATIENTINVGST", New String() {"OPN_KEY", "PD_CODE", "VSN_ORDER"}, aKeyVals,
                               New String() {"VSC_SLNO", "PT_NO", "VSD_DATE", "DO_CODE", "OU_CODE", "OUCODE1", "PROCNAME", "RATE", "OPN_QTY", "OPC_TOOTHNO", "REMARKS", "INVGST_REQUEST", "SC_APPROVALREQ",
                                             "US_CODE", "OPC_MHCODE", "OPC_APPREQREQUEST", "OPC_PRIORITY", "LB_CODE", "OPC_DRAFT", "OPC_INSURED", "EDT_DATE"},
                               New Object() {_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.VisitDate.Date, _OpConsultDto.DoctorCode, sOutlet, oInv.OutletCode, GetInvestTypeString(oInv.InvestType),
                                             oInv.Rate, oInv.Quantity, oInv.Tooth, oInv.Remarks, IIf(bSendRequest, "Y", "N"), IIf(oInv.ApprovalRequired, "Y", "N"), sUser, sHoCode, oInv.AppReqrequest,
                                             oInv.ProcdPriority, oInv.lb_CODE, IIf(sDraft = "Y", "Y", "N"), oInv.sInsured, dNow},
                               New String() {}, New Object() {})
                Else
                    ' A future order keeps its outlet in LB_CODE, which LoadInvestigations reads as OUCODE1.
                    SaveInvRow(oCmd, sClinicalUser & "FUTUREINVGSTREQ", New String() {"OPN_KEY", "PD_CODE", "FIN_ORDER"}, aKeyVals,
                               New String() {"VSC_SLNO", "PT_NO", "VSD_DATE", "DO_CODE", "OU_CODE", "LB_CODE", "PROCNAME", "RATE", "FIN_QTY", "FIC_TOOTHNO", "FIC_REMARKS", "SC_APPROVALREQ", "US_CODE",
                                             "FIC_MHCODE", "FIC_APPREQREQUEST", "FIC_PRIORITY", "FUTURE_DATE"},
                               New Object() {_OpConsultDto.VisitSlNo, _OpConsultDto.PatientNo, _OpConsultDto.VisitDate.Date, _OpConsultDto.DoctorCode, sOutlet, oInv.OutletCode, GetInvestTypeString(oInv.InvestType),
                                             oInv.Rate, oInv.Quantity, oInv.Tooth, oInv.Remarks, IIf(oInv.ApprovalRequired, "Y", "N"), sUser, sHoCode, oInv.AppReqrequest, oInv.ProcdPriority, oInv.FutureReqDate.Date},
                               New String() {"REQUESTED_DATE"}, New Object() {dNow})
                End If
            Next

            ' The priority is the caller's. The IP number is empty because these are consultation
            ' orders.
            SaveInvRequests(oCmd, _invDtoList, bSendRequest, _OpConsultDto.PatientNo, _OpConsultDto.DoctorCode, _OpConsultDto.VisitSlNo, _VisitDto.VisitSlNoUnique, _VisitDto.InsuranceNo, "", sOutlet, sPriority, Comment, MHCode)

            ' Both comment columns are overwritten with Comment, so an empty comment clears them.
            OPBillDAL.OpBillSql(oCmd, "update " & sClinicalUser & "oppatientconsult set OPC_DRCOMMENTS = ? where OPN_KEY = ?", Comment, _OpConsultDto.OpnKey).ExecuteNonQuery()
            OPBillDAL.OpBillSql(oCmd, "update visitdetl set VSC_DRCOMMENTS = ? where VSC_SLNO = ?", Comment, _OpConsultDto.VisitSlNo).ExecuteNonQuery()
            ' The commit also covers the consultation saved above, so a later failure leaves no
            ' consultation without its orders.
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException for callers.
            Throw New Exception("Failed to Save Investigation.", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the investigations ordered at discharge (dischargeinvgstreq, keyed by IP number and
    ''' item number, all due on their FutureReqDate) and with bSendRequest raises their requests
    ''' dated that day, as LoadDischargeProcedure reads them back. One transaction; True or throws.
    ''' </summary>
    Public Function SaveDischargeInvgst(ByVal _invDtoList As List(Of Core.InvestigationDto), ByVal _dischargeInvgstDto As Core.DischargeInvestigationDTO, ByVal bSendRequest As Boolean, ByVal Comment As String, Optional ByVal MHCode As String = "") As Boolean
        Dim objAppSettings As New AppSettings()
        Dim oConn As New OleDb.OleDbConnection()
        Dim oCmd As New OleDb.OleDbCommand()
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Dim sOutlet As String
        Try
            sClinicalUser = objAppSettings.GetClinicalUser()
            If MHCode = "" Then MHCode = sHoCode
            oConn.ConnectionString = objAppSettings.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans
            sOutlet = GetInvRequestOutlet(oCmd)
            Dim dNow As DateTime = CDate(OPBillDAL.OpBillSql(oCmd, "select sysdate from dual").ExecuteScalar())
            For Each oInv As Core.InvestigationDto In _invDtoList
                ' Discharge orders are all future requests; one without a date is due today. A
                ' stored order is updated in place, keeping its request date.
                If oInv.FutureReqDate = Nothing Then oInv.FutureReqDate = Date.Today
                ' Discharge rows are also keyed by session hospital, so the same IP number and
                ' item under another hospital is left alone.
                Dim aKeyVals() As Object = {_dischargeInvgstDto.IPNo, oInv.ProcedureCode, oInv.ItemSlno, sHoCode}
                If oInv.Removed Then
                    OPBillDAL.OpBillSql(oCmd, "delete from " & sClinicalUser & "dischargeinvgstreq where IP_NO = ? and PD_CODE = ? and DPN_ORDER = ? and DPC_MHCODE = ?", aKeyVals).ExecuteNonQuery()
                    Continue For
                End If
                ' REQUESTED_DATE is written only on insert, so an update keeps the first request
                ' time.
                SaveInvRow(oCmd, sClinicalUser & "dischargeinvgstreq", New String() {"IP_NO", "PD_CODE", "DPN_ORDER", "DPC_MHCODE"}, aKeyVals,
                           New String() {"PT_NO", "OU_CODE", "DPN_QTY", "DPC_TOOTHNO", "RATE", "DO_CODE", "OUCODE1", "REMARKS", "SC_APPROVALREQ", "PROCNAME", "DPD_DATE", "US_CODE"},
                           New Object() {_dischargeInvgstDto.PatientNo, sOutlet, oInv.Quantity, oInv.Tooth, oInv.Rate, _dischargeInvgstDto.DoCode, oInv.OutletCode, oInv.Remarks,
                                         IIf(oInv.ApprovalRequired, "Y", "N"), GetInvestTypeString(oInv.InvestType), oInv.FutureReqDate.Date, System.Web.HttpContext.Current.Session("UserCode") & ""},
                           New String() {"REQUESTED_DATE"}, New Object() {dNow})
            Next
            ' Visit number, unique visit and insurance number are empty here, and the IP number
            ' links the requests. The priority comes from the discharge DTO.
            SaveInvRequests(oCmd, _invDtoList, bSendRequest, _dischargeInvgstDto.PatientNo, _dischargeInvgstDto.DoCode, "", "", "", _dischargeInvgstDto.IPNo, sOutlet, _dischargeInvgstDto.Priority & "", Comment, MHCode)
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Save Investigation.", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The ordering outlet: clinicalparam's outlet for the session hospital, else the CLINICAL outlet.
    ''' </summary>
    Private Function GetInvRequestOutlet(ByVal oCmd As OleDb.OleDbCommand) As String
        ' & "" turns a missing clinicalparam row into "", which starts the fallback. If neither
        ' lookup finds a row, "" is returned.
        Dim sOutlet As String = OPBillDAL.OpBillSql(oCmd, "select CPC_OUCODE from " & sClinicalUser & "clinicalparam where MH_CODE = ?", System.Web.HttpContext.Current.Session("HoCode") & "").ExecuteScalar() & ""
        If sOutlet = "" Then
            sOutlet = OPBillDAL.OpBillSql(oCmd, "select ou_code from outlet where ouc_desc = 'CLINICAL'").ExecuteScalar() & ""
        End If
        Return sOutlet
    End Function

    ''' <summary>
    ''' Request lines of removed items are dropped (and their masters once empty). With
    ''' bSendRequest, each kept item not yet sent gets a request line under one master per
    ''' approval need, due date, outlet and type: PATPROCDREQMST/DET, or INSPROCREQMST/DETL when
    ''' approval is required. A future item's master is dated on its due day and ordered today;
    ''' a current one is dated now with no ordered date. Edited items already sent get their line
    ''' updated. Line numbers are the items' ItemSlno; a line's remarks are the doctor's comment,
    ''' else the item's remarks.
    ''' </summary>
    Private Sub SaveInvRequests(ByVal oCmd As OleDb.OleDbCommand, ByVal _invDtoList As List(Of Core.InvestigationDto), ByVal bSendRequest As Boolean, ByVal sPtNo As String, ByVal sDoCode As String,
                                ByVal sVisitSlno As String, ByVal sVisitUniq As String, ByVal sInsSlno As String, ByVal sIpNo As String, ByVal sOutlet As String, ByVal sPriority As String, ByVal sComment As String, ByVal sMhCode As String)
        ' This works on the caller's command and transaction, so everything it writes commits or
        ' rolls back with the calling save.
        Dim sHoCode As String = System.Web.HttpContext.Current.Session("HoCode") & ""
        Dim sUser As String = System.Web.HttpContext.Current.Session("UserCode") & ""
        Dim sPrevKey As String = "", sSlno As String = ""
        For Each oInv As Core.InvestigationDto In _invDtoList
            ' A removed item that was already sent loses its line in both request families, since
            ' PRSlno alone does not say which one holds it. This happens even without
            ' bSendRequest.
            If oInv.Removed AndAlso oInv.PRSlno <> "" Then
                OPBillDAL.OpBillSql(oCmd, "delete from patprocdreqdet where PR_SLNO = ? and PD_CODE = ? and PRN_ITEMSLNO = ?", oInv.PRSlno, oInv.ProcedureCode, oInv.ItemSlno).ExecuteNonQuery()
                ' The master is deleted only when no detail lines remain, so other items under the
                ' same request keep it.
                OPBillDAL.OpBillSql(oCmd, "delete from patprocdreqmst where PR_SLNO = ? and not exists (select 1 from patprocdreqdet where patprocdreqdet.PR_SLNO = patprocdreqmst.PR_SLNO)", oInv.PRSlno).ExecuteNonQuery()
                OPBillDAL.OpBillSql(oCmd, "delete from insprocreqdetl where INC_SLNO = ? and PD_CODE = ? and PRN_ITEMSLNO = ?", oInv.PRSlno, oInv.ProcedureCode, oInv.ItemSlno).ExecuteNonQuery()
                OPBillDAL.OpBillSql(oCmd, "delete from insprocreqmst where INC_SLNO = ? and not exists (select 1 from insprocreqdetl where insprocreqdetl.INC_SLNO = insprocreqmst.INC_SLNO)", oInv.PRSlno).ExecuteNonQuery()
            End If
        Next
        ' Without bSendRequest only the removals above are made; kept items are not sent.
        If Not bSendRequest Then Exit Sub
        ' Sorting puts items with the same key next to each other, so each group needs one master.
        ' For example, two items without approval due on the same date at one outlet and type
        ' share a master, and an approval item gets its own.
        For Each oInv As Core.InvestigationDto In (From I In _invDtoList Where Not I.Removed Order By I.ApprovalRequired, I.FutureReqDate, I.OutletCode, I.InvestType Select I)
            Dim bFuture As Boolean = oInv.FutureReqDate <> Nothing
            ' For an edited item that was already sent, only the quantity on its existing line is
            ' changed; no new line is raised.
            If oInv.ItemEditted AndAlso oInv.PRSlno <> "" Then
                OPBillDAL.OpBillSql(oCmd, "update " & If(oInv.ApprovalRequired, "insprocreqdetl", "patprocdreqdet") & " set PRN_QTY = ? where " & If(oInv.ApprovalRequired, "INC_SLNO", "PR_SLNO") & " = ? and PD_CODE = ? and PRN_ITEMSLNO = ?",
                          oInv.Quantity, oInv.PRSlno, oInv.ProcedureCode, oInv.ItemSlno).ExecuteNonQuery()
                Continue For
            End If
            ' Items already sent and not edited are skipped. They do not change sPrevKey, so they
            ' never split a group.
            If oInv.PRSlno <> "" Then Continue For
            ' Date ticks tell due dates apart. All current items share the unset date, so they
            ' group only by approval need, outlet and type.
            Dim sKey As String = oInv.ApprovalRequired & "|" & oInv.FutureReqDate.Date.Ticks & "|" & oInv.OutletCode & "|" & oInv.InvestType
            If sKey <> sPrevKey Then
                If oInv.ApprovalRequired Then
                    ' The number comes from a database function for the year and MHCode. An empty
                    ' or zero result falls back to the year followed by 000001.
                    sSlno = OPBillDAL.OpBillSql(oCmd, "select NVL(gen_ins_proc_req_slno(?, ?),0) from dual", Date.Today.Year.ToString, sMhCode).ExecuteScalar() & ""
                    If sSlno = "" OrElse sSlno = "0" Then sSlno = Date.Today.Year & "000001"
                    ' For a future master, the date is bound to the due day and the ordered date
                    ' is today. For a current one, the date is sysdate and the ordered date null.
                    ' InvRequestValues places the extra value to match.
                    OPBillDAL.OpBillSql(oCmd, "insert into insprocreqmst(INC_SLNO, INS_SLNO, PT_NO, INS_DATE, IND_ORDERED_DATE, OU_CODE, DO_CODE, INS_PRIORITY, VSC_SLNO, US_CODE, INC_CLOSE, INC_MHCODE, INC_VSCSLNO, IP_NO) " &
                              "values(?, ?, ?, " & If(bFuture, "?, trunc(sysdate)", "sysdate, null") & ", ?, ?, ?, ?, ?, 'N', ?, ?, ?)",
                              InvRequestValues(bFuture, oInv.FutureReqDate.Date, sSlno, sInsSlno, sPtNo, sOutlet, sDoCode, sPriority, sVisitUniq, sUser, sHoCode, sVisitSlno, sIpNo)).ExecuteNonQuery()
                Else
                    ' Same numbering and fallback as above, using the generator for patient
                    ' requests.
                    sSlno = OPBillDAL.OpBillSql(oCmd, "select NVL(gen_procd_req_slno(?, ?),0) from dual", Date.Today.Year.ToString, sMhCode).ExecuteScalar() & ""
                    If sSlno = "" OrElse sSlno = "0" Then sSlno = Date.Today.Year & "000001"
                    OPBillDAL.OpBillSql(oCmd, "insert into patprocdreqmst(PR_SLNO, VISIT_SLNO, IP_NO, PRD_DATE, PRD_ORDERED_DATE, OU_CODE, DO_CODE, PT_NO, LB_CODE, US_CODE, PRC_PRIORITY, PRC_MHCODE) " &
                              "values(?, ?, ?, " & If(bFuture, "?, trunc(sysdate)", "sysdate, null") & ", ?, ?, ?, ?, ?, ?, ?)",
                              InvRequestValues(bFuture, oInv.FutureReqDate.Date, sSlno, sVisitSlno, sIpNo, sOutlet, sDoCode, sPtNo, oInv.OutletCode, sUser, sPriority, sHoCode)).ExecuteNonQuery()
                End If
                ' Items that follow with the same key reuse sSlno instead of creating another
                ' master.
                sPrevKey = sKey
            End If
            ' The line number is ItemSlno, matching the keys used by the delete and the quantity
            ' update above.
            If oInv.ApprovalRequired Then
                OPBillDAL.OpBillSql(oCmd, "insert into insprocreqdetl(INC_SLNO, PD_CODE, PRN_QTY, LB_CODE, REMARKS, IDC_MHCODE, PRN_ITEMSLNO, INC_TOOTHNO) values(?,?,?,?,?,?,?,?)",
                          sSlno, oInv.ProcedureCode, oInv.Quantity, oInv.OutletCode, If(sComment <> "", sComment, oInv.Remarks), sHoCode, oInv.ItemSlno, oInv.Tooth).ExecuteNonQuery()
            Else
                OPBillDAL.OpBillSql(oCmd, "insert into patprocdreqdet(PR_SLNO, PD_CODE, REMARKS, PAC_MARK, PRN_QTY, PRN_ITEMSLNO, PDC_MHCODE, PRC_LBCODE, PRC_TOOTHNO, PRC_APPROVEDDOCTOR) values(?,?,?,'N',?,?,?,?,?,?)",
                          sSlno, oInv.ProcedureCode, If(sComment <> "", sComment, oInv.Remarks), oInv.Quantity, oInv.ItemSlno, sHoCode, oInv.OutletCode, oInv.Tooth, sDoCode).ExecuteNonQuery()
            End If
            ' The request number goes back into the caller's item. A later save with the same list
            ' sees the item as sent, and skips it or updates its line.
            oInv.PRSlno = sSlno
        Next
    End Sub

    ''' <summary>
    ''' Updates the order row with the given key, or inserts it (with the insert-only columns) when
    ''' there is none.
    ''' </summary>
    Friend Shared Sub SaveInvRow(ByVal oCmd As OleDb.OleDbCommand, ByVal sTable As String, ByVal aKeyCols() As String, ByVal aKeyVals() As Object, ByVal aCols() As String, ByVal aVals() As Object,
                                 ByVal aNewCols() As String, ByVal aNewVals() As Object)
        ' The update puts values first and then keys, in the order of "set A = ?, B = ? where K1 =
        ' ? and K2 = ?". Zero affected rows means no row exists, so an insert follows.
        If OPBillDAL.OpBillSql(oCmd, "update " & sTable & " set " & String.Join(" = ?, ", aCols) & " = ? where " & String.Join(" = ? and ", aKeyCols) & " = ?", aVals.Concat(aKeyVals).ToArray()).ExecuteNonQuery() = 0 Then
            ' For keys {K1, K2}, columns {A} and insert-only {N}, the insert lists K1, K2, A, N,
            ' and its values follow in that same order.
            Dim aAllCols() As String = aKeyCols.Concat(aCols).Concat(aNewCols).ToArray()
            ' One ? is written per column, so placeholder and value counts always match.
            OPBillDAL.OpBillSql(oCmd, "insert into " & sTable & "(" & String.Join(", ", aAllCols) & ") values(" & String.Join(", ", Enumerable.Repeat("?", aAllCols.Length)) & ")",
                      aKeyVals.Concat(aVals).Concat(aNewVals).ToArray()).ExecuteNonQuery()
        End If
    End Sub

    ''' <summary>
    ''' The values of a request master in placeholder order: the due date goes in fourth place
    ''' only for a future master.
    ''' </summary>
    Private Shared Function InvRequestValues(ByVal bFuture As Boolean, ByVal dDue As Date, ByVal ParamArray values() As Object) As Object()
        Dim oList As New List(Of Object)(values)
        ' For a future master the values run slno, then the next two fields, then the due date,
        ' then the rest, matching "?, ?, ?, ?, trunc(sysdate)" in the insert; a current master
        ' leaves the list unchanged.
        If bFuture Then oList.Insert(3, dDue)
        Return oList.ToArray()
    End Function

End Class
