' Builds the list of radiology procedure lines already saved for one patient, visit and doctor,
' one output row per saved line, with billing, insurance-approval and scheme-coverage data added.
' A single command object is reused for every query. The main query is buffered into a table
' first, then for each line the follow-up lookups run in a fixed order: billing request, insurance
' request (with its own billing lookup), visit scheme, scheme coverage, and the copay credit-limit
' flag for insured covered items. Later steps read values that earlier steps wrote into the same
' output row, so the order cannot be changed freely. The hospital code is read from the web
' session, so an active HTTP context is required.
Imports Cylaza.Sysatro.CAS.CoreHIS
Imports Cylaza.Sysatro.CAS.SqlDataLayer.AppSettings
Imports System.IO
Imports System.Web
Imports System.Data.OracleClient
Partial Public Class GraphicalRadiologyDAL
#Region "Clinical Information"

#Region "Get Procedures Saved "
    ''' <summary>
    ''' Logs any failure and returns Nothing instead of throwing, so callers must test the result
    ''' for Nothing. VsdDate is compared with each line's saved date to set FutureReq; its default
    ''' midnight value equals Nothing for a Date, which turns that comparison off.
    ''' </summary>
    Public Function GetSavedData(ByVal ptno As String, ByVal vscslno As String, ByVal docode As String, Optional ByVal VsdDate As Date = #12:00:00 AM#, Optional ByVal _sqlCon As OracleConnection = Nothing, Optional ByVal _oleDbTrans As OracleTransaction = Nothing) As DataTable

        Dim objAppSettings As New AppSettings
        Dim cmd As New OracleCommand
        Dim dtSavedData As New DataTable
        Dim dt As New DataTable
        Dim getsql As String = ""
        Dim bConnectionOpened As Boolean = False
        Try
            ' A connection is opened here only when the caller passed none; bConnectionOpened
            ' records that, so a caller's connection is used but never closed or disposed by this
            ' method.
            If IsNothing(_sqlCon) Then
                _sqlCon = New OracleClient.OracleConnection
                _sqlCon.ConnectionString = objAppSettings.GetConnectionStringForFunc()
                _sqlCon.Open()
                bConnectionOpened = True
            End If

            cmd.Connection = _sqlCon
            ' When the caller supplies a transaction, it is attached so that every query below
            ' runs inside it on the shared connection.
            If Not IsNothing(_oleDbTrans) Then cmd.Transaction = _oleDbTrans

            ' Organs joins the radiology type, exam and organ descriptions with single spaces, and
            ' each rate is wrapped in NVL so a missing rate reads as 0.
            getsql = "Select pe_slno,PE_remarks ClinicalInfo,PatProcdReqExamdetl.Pd_Code,Vsd_date,prc_desc || ' ' || proexammast.pec_desc || ' ' ||  poc_desc Organs,'' Views,'' TotalView,nvl(PEN_rate,0) SchemeRate, "
            getsql = getsql & " SC_APPROVALREQ AppReq,INC_SLNO InsSlno, prc_desc,proexammast.pec_desc,  poc_desc,pdc_desc,nvl(PEN_rate,0) PDN_RATE,Prodescription.ou_code OuCode,proExamOrganProcDetl.pe_code,proExamOrganProcDetl.po_code,"
            getsql = getsql & " proExamOrganProcDetl.prc_code,CPT_CODE,PatProcdReqExamdetl.pr_slno,PatProcdReqExamdetl.inc_slno,nvl(PON_TotalViews,0) PON_TotalViews,"
            ' Oracle treats '' as NULL, so any PPC_LEFTRIGHT value other than R or L gives a null
            ' direction.
            getsql = getsql & " decode(proExamOrganProcDetl.PPC_LEFTRIGHT,'R','Right','L','Left','') direction,nvl(PEN_QTY,0) PEN_QTY,PatProcdReqExamdetl.PEC_instructions instructions,"
            ' Favourite is Y when DRproorgans has a row for this organ, doctor and hospital, and
            ' the outer NVL makes it N when there is none. As a scalar subquery, it must match at
            ' most one row, or Oracle raises an error for the whole statement.
            getsql = getsql & " nvl((select  DECODE (NVL (po_code, 'N'), 'N','N', 'Y')  from DRproorgans where  po_code=proorgansmast.po_code and do_code=:fav_docode"
            getsql = getsql & " and DPC_MHCODE=:fav_hocode),'N') Favourite,nvl(PEC_Allowduplicate,'N') PEC_Allowduplicate,PatProcdReqExamdetl.VSD_DATE FUTUREDATE,nvl(pec_appreqrequest,'N') pec_appreqrequest,PEN_ORDER ItemOrder,nvl(PEN_rate,0) PEN_rate  "
            getsql = getsql & " From PatProcdReqExamdetl,proExamOrganProcDetl,VW_Prodescription Prodescription,proexammast,proRadiologyType,proorgansmast  "
            getsql = getsql & " where proExamOrganProcDetl.pd_code=Prodescription.pd_code and  proExamOrganProcDetl.pe_code=proexammast.pe_code and  "
            getsql = getsql & " proExamOrganProcDetl.prc_code = proRadiologyType.prc_code And proExamOrganProcDetl.po_code = proorgansmast.po_code And "
            getsql = getsql & " proExamOrganProcDetl.prc_code=PatProcdReqExamdetl.PRC_CODE and proExamOrganProcDetl.pe_code= PatProcdReqExamdetl.PE_CODE and proExamOrganProcDetl.po_code=PatProcdReqExamdetl.po_code "
            ' Only lines for this patient, visit, doctor and session hospital are returned, in
            ' PEN_ORDER order, which becomes ItemOrder and the order of the output rows.
            getsql = getsql & " and  PatProcdReqExamdetl.pt_no=:ptno and vsc_slno=:vscslno and PatProcdReqExamdetl.do_code=:docode and "
            getsql = getsql & " PatProcdReqExamdetl.PEC_MHCODE=:pec_hocode and Prodescription.mh_code=:mh_hocode order by PEN_ORDER "
            cmd.CommandText = getsql
            cmd.Parameters.Clear()
            ' Parameters bind by name, so docode is bound twice, once for each placeholder name.
            ' Appending "" turns a Nothing argument into an empty string.
            cmd.Parameters.AddWithValue("fav_docode", docode & "")
            ' The session HoCode feeds three placeholders: the favourites subquery, the request
            ' line and the procedure description view.
            cmd.Parameters.AddWithValue("fav_hocode", HttpContext.Current.Session.Item("HoCode") & "")
            cmd.Parameters.AddWithValue("ptno", ptno & "")
            cmd.Parameters.AddWithValue("vscslno", vscslno & "")
            cmd.Parameters.AddWithValue("docode", docode & "")
            cmd.Parameters.AddWithValue("pec_hocode", HttpContext.Current.Session.Item("HoCode") & "")
            cmd.Parameters.AddWithValue("mh_hocode", HttpContext.Current.Session.Item("HoCode") & "")
            ' Load reads every row and closes the reader, which frees the command for the per-row
            ' lookups that follow.
            Using reader As OracleDataReader = cmd.ExecuteReader
                dtSavedData.Load(reader)
            End Using

            ' Columns are untyped strings except SchemeRate and Amt. InsSlno, bmc_slno, SC_CODE,
            ' Scheme, ExcludeCreditLimit and Amt are not copied from the main query. They are
            ' filled only by later lookups and stay DBNull when a lookup returns nothing.
            dt.Columns.Add("pe_slno")
            dt.Columns.Add("ClinicalInfo")
            dt.Columns.Add("Pd_Code")
            dt.Columns.Add("Vsd_date")
            dt.Columns.Add("Organs")
            dt.Columns.Add("Views")
            dt.Columns.Add("TotalView")
            dt.Columns.Add("SchemeRate", GetType(Double))
            dt.Columns.Add("AppReq")
            dt.Columns.Add("InsSlno")
            dt.Columns.Add("prc_desc")
            dt.Columns.Add("pec_desc")
            dt.Columns.Add("poc_desc")
            dt.Columns.Add("pdc_desc")
            dt.Columns.Add("PDN_RATE")
            dt.Columns.Add("OuCode")
            dt.Columns.Add("pe_code")
            dt.Columns.Add("po_code")
            dt.Columns.Add("prc_code")
            dt.Columns.Add("CPT_CODE")
            dt.Columns.Add("pr_slno")
            dt.Columns.Add("inc_slno")
            dt.Columns.Add("bmc_slno")
            dt.Columns.Add("BILLED")
            dt.Columns.Add("PON_TotalViews")
            dt.Columns.Add("Direction")
            dt.Columns.Add("Amt", GetType(Double))
            dt.Columns.Add("Instructions")
            dt.Columns.Add("Favourite")
            dt.Columns.Add("PEC_Allowduplicate")
            dt.Columns.Add("FUTUREDATE")
            dt.Columns.Add("FutureReq")
            dt.Columns.Add("Scheme")
            dt.Columns.Add("SC_CODE")
            dt.Columns.Add("ApprovalStatus")
            dt.Columns.Add("pec_appreqrequest")
            dt.Columns.Add("MasterApprReqd")
            dt.Columns.Add("ExcludeCreditLimit")
            dt.Columns.Add("ItemOrder")

            For Each dr As DataRow In dtSavedData.Rows
                Dim dtSavedDataRows As DataRow
                dtSavedDataRows = dt.NewRow
                dtSavedDataRows("pe_slno") = dr("pe_slno")
                dtSavedDataRows("ClinicalInfo") = dr("ClinicalInfo")
                dtSavedDataRows("Pd_Code") = dr("Pd_Code")
                dtSavedDataRows("Vsd_date") = dr("Vsd_date")
                dtSavedDataRows("Organs") = dr("Organs")
                dtSavedDataRows("Views") = dr("Views")
                ' TotalView takes the saved quantity PEN_QTY, not the TotalView column of the
                ' query.
                dtSavedDataRows("TotalView") = dr("PEN_QTY")
                dtSavedDataRows("SchemeRate") = dr("SchemeRate")
                dtSavedDataRows("AppReq") = dr("AppReq")
                dtSavedDataRows("prc_desc") = dr("prc_desc")
                dtSavedDataRows("pec_desc") = dr("pec_desc")
                dtSavedDataRows("poc_desc") = dr("poc_desc")
                dtSavedDataRows("pdc_desc") = dr("pdc_desc")
                dtSavedDataRows("PDN_RATE") = dr("PDN_RATE")
                dtSavedDataRows("OuCode") = dr("OuCode")
                dtSavedDataRows("pe_code") = dr("pe_code")
                dtSavedDataRows("po_code") = dr("po_code")
                dtSavedDataRows("prc_code") = dr("prc_code")
                dtSavedDataRows("CPT_CODE") = dr("CPT_CODE")
                dtSavedDataRows("pr_slno") = dr("pr_slno")
                dtSavedDataRows("inc_slno") = dr("inc_slno")
                dtSavedDataRows("Direction") = dr("direction")
                dtSavedDataRows("PON_TotalViews") = dr("PON_TotalViews")
                dtSavedDataRows("Instructions") = dr("instructions")
                dtSavedDataRows("Favourite") = dr("Favourite")
                dtSavedDataRows("PEC_Allowduplicate") = dr("PEC_Allowduplicate")
                ' BILLED starts as N and ApprovalStatus as NotRequired. These defaults stand
                ' unless the billing or insurance lookups below find rows.
                dtSavedDataRows("BILLED") = "N"
                dtSavedDataRows("FUTUREDATE") = dr("FUTUREDATE")
                dtSavedDataRows("ApprovalStatus") = "NotRequired"
                dtSavedDataRows("pec_appreqrequest") = dr("pec_appreqrequest")
                dtSavedDataRows("ItemOrder") = dr("ItemOrder")
                ' MasterApprReqd stays empty unless the scheme-coverage lookup finds a row.
                dtSavedDataRows("MasterApprReqd") = ""
                ' FutureReq is Y only when a real VsdDate was passed and it differs from the saved
                ' date, including the time part. For example, the same day with a different time
                ' still gives Y.
                If VsdDate <> Nothing Then
                    If VsdDate <> dr("FUTUREDATE") Then
                        dtSavedDataRows("FutureReq") = "Y"
                    Else
                        dtSavedDataRows("FutureReq") = "N"
                    End If
                Else
                    dtSavedDataRows("FutureReq") = "N"
                End If


                ' The billing lookup runs only for lines linked to a procedure request. It matches
                ' on the request serial, procedure code, patient, visit and doctor.
                If Not IsDBNull(dr("pr_slno")) Then
                    getsql = "select NVL (PAC_MARK, 'N') BILLED,patprocdreqdet.BMC_SLNO,patprocdreqdet.PRN_QTY  from patprocdreqmst,patprocdreqdet where"
                    getsql = getsql & " patprocdreqmst.pr_slno = patprocdreqdet.pr_slno and patprocdreqmst.pr_slno=:pr_slno "
                    getsql = getsql & " and patprocdreqdet.pd_code=:pd_code and  patprocdreqmst.pt_no=:ptno "
                    getsql = getsql & " and patprocdreqmst.VISIT_SLNO=:vscslno and patprocdreqmst.do_code=:docode"
                    cmd.CommandText = getsql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("pr_slno", dr("pr_slno") & "")
                    cmd.Parameters.AddWithValue("pd_code", dr("Pd_Code") & "")
                    cmd.Parameters.AddWithValue("ptno", ptno & "")
                    cmd.Parameters.AddWithValue("vscslno", vscslno & "")
                    cmd.Parameters.AddWithValue("docode", docode & "")
                    ' If several rows match, the last one read sets BILLED and bmc_slno. Amt is
                    ' set to the line's rate only when at least one row is found.
                    Using reader As OracleDataReader = cmd.ExecuteReader
                        While reader.Read
                            If Not reader.IsDBNull(0) Then
                                dtSavedDataRows("BILLED") = reader.GetValue(0)

                            End If
                            If Not reader.IsDBNull(1) Then
                                dtSavedDataRows("bmc_slno") = reader.GetValue(1)
                            Else
                                dtSavedDataRows("bmc_slno") = ""
                            End If
                            dtSavedDataRows("Amt") = dr("PEN_RATE")
                        End While
                    End Using
                End If

                ' ApprovalStatus is Approved for mark Y and Rejected for R. Otherwise it is Sent
                ' when CLOSE is S, and NotApproved for any other CLOSE value.
                If Not IsDBNull(dr("inc_slno")) Then
                    ' NVL maps a null INS_MARK to N and a null INC_CLOSE to N. Such lines
                    ' therefore end up as NotApproved unless CLOSE is S. PR_SLNO links the
                    ' insurance request to a billing request.
                    getsql = "select NVL (INS_MARK, 'N') ApprovalStatus,INSPROCREQDETL.PRN_QTY,nvl(INC_CLOSE,'N') CLOSE,PR_SLNO from INSPROCREQMST,INSPROCREQDETL where"
                    getsql = getsql & " INSPROCREQMST.inc_slno = INSPROCREQDETL.inc_slno and INSPROCREQMST.inc_slno=:inc_slno "
                    getsql = getsql & " and INSPROCREQDETL.pd_code=:pd_code and  INSPROCREQMST.pt_no=:ptno "
                    getsql = getsql & " and INSPROCREQMST.INC_VSCSLNO=:vscslno and INSPROCREQMST.do_code=:docode"
                    cmd.CommandText = getsql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("inc_slno", dr("inc_slno") & "")
                    cmd.Parameters.AddWithValue("pd_code", dr("Pd_Code") & "")
                    cmd.Parameters.AddWithValue("ptno", ptno & "")
                    cmd.Parameters.AddWithValue("vscslno", vscslno & "")
                    cmd.Parameters.AddWithValue("docode", docode & "")
                    Using reader As OracleDataReader = cmd.ExecuteReader
                        While reader.Read
                            If Not reader.IsDBNull(0) Then
                                If reader.GetValue(0) = "Y" Then
                                    dtSavedDataRows("ApprovalStatus") = "Approved"
                                ElseIf reader.GetValue(0) = "R" Then
                                    dtSavedDataRows("ApprovalStatus") = "Rejected"
                                ElseIf Not reader.IsDBNull(2) AndAlso reader.GetValue(2) = "S" Then
                                    dtSavedDataRows("ApprovalStatus") = "Sent"
                                Else
                                    dtSavedDataRows("ApprovalStatus") = "NotApproved"
                                End If

                                ' bmc_slno is cleared, and then a billing lookup keyed by the
                                ' insurance row's PR_SLNO runs. Its BILLED and bmc_slno overwrite
                                ' whatever the earlier billing lookup wrote for this line.
                                dtSavedDataRows("bmc_slno") = ""
                                If Not reader.IsDBNull(3) Then
                                    getsql = "select NVL (PAC_MARK, 'N') BILLED,patprocdreqdet.BMC_SLNO,patprocdreqdet.PRN_QTY  from patprocdreqmst,patprocdreqdet where"
                                    getsql = getsql & " patprocdreqmst.pr_slno = patprocdreqdet.pr_slno and patprocdreqmst.pr_slno=:pr_slno "
                                    getsql = getsql & " and patprocdreqdet.pd_code=:pd_code and  patprocdreqmst.pt_no=:ptno "
                                    getsql = getsql & " and patprocdreqmst.VISIT_SLNO=:vscslno and patprocdreqmst.do_code=:docode"
                                    cmd.CommandText = getsql
                                    cmd.Parameters.Clear()
                                    cmd.Parameters.AddWithValue("pr_slno", reader.GetValue(3) & "")
                                    cmd.Parameters.AddWithValue("pd_code", dr("Pd_Code") & "")
                                    cmd.Parameters.AddWithValue("ptno", ptno & "")
                                    cmd.Parameters.AddWithValue("vscslno", vscslno & "")
                                    cmd.Parameters.AddWithValue("docode", docode & "")
                                    Using readerInside As OracleDataReader = cmd.ExecuteReader
                                        While readerInside.Read
                                            If Not readerInside.IsDBNull(0) Then
                                                dtSavedDataRows("BILLED") = readerInside.GetValue(0)

                                            End If
                                            If Not readerInside.IsDBNull(1) Then
                                                dtSavedDataRows("bmc_slno") = readerInside.GetValue(1)
                                            Else
                                                dtSavedDataRows("bmc_slno") = ""
                                            End If
                                            dtSavedDataRows("Amt") = dr("PEN_RATE")
                                        End While
                                    End Using
                                End If
                            End If
                            ' Amt is set to the line's rate for every insurance row read, even
                            ' when the approval mark is null.
                            dtSavedDataRows("Amt") = dr("PEN_RATE")
                        End While
                    End Using
                End If

                'get Scheme
                Dim DSCSD As String = ""
                ' The visit's insurance serial and scheme code are taken from the visit tables.
                ' This is the only source of InsSlno in the output; the main query's InsSlno
                ' column is never copied. If no row matches, both columns stay DBNull.
                getsql = " Select INS_SLNO,visitmast.SC_CODE SC_CODE from visitmast, visitdetl where  "
                getsql = getsql & "visitmast.VSC_SLNO=visitdetl.VSC_SLNO and "
                getsql = getsql & "visitmast.VSC_SLNO=:vscslno and "
                getsql = getsql & "visitdetl.PT_NO=:ptno and "
                getsql = getsql & "visitdetl.DO_CODE=:docode"
                cmd.CommandText = getsql
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("vscslno", vscslno & "")
                cmd.Parameters.AddWithValue("ptno", ptno & "")
                cmd.Parameters.AddWithValue("docode", docode & "")
                Using reader As OracleDataReader = cmd.ExecuteReader
                    While reader.Read
                        If Not reader.IsDBNull(0) Then
                            dtSavedDataRows("InsSlno") = reader.GetValue(0)
                        Else
                            dtSavedDataRows("InsSlno") = ""
                        End If
                        If Not reader.IsDBNull(1) Then
                            dtSavedDataRows("SC_CODE") = reader.GetValue(1)
                        Else
                            dtSavedDataRows("SC_CODE") = ""
                        End If
                    End While
                End Using

                ' The query filters on F.PD_CODE, so every returned row gives Covered Y. When no
                ' row matches, DSCSD stays empty and the line counts as not covered.
                getsql = " Select DECODE(F.PD_CODE,NULL,'N','Y') Covered,NVL(F.SC_APPROVALREQ,'N') MasterApprReqd from schemeop F  where  "
                getsql = getsql & " F.SC_CODE=:sc_code  "
                getsql = getsql & " and F.SCC_MHCODE=:hocode"
                getsql = getsql & " and F.PD_CODE=:pd_code"
                cmd.CommandText = getsql
                cmd.Parameters.Clear()
                ' This reads the SC_CODE written by the visit lookup just above, so the two
                ' lookups must keep this order. An empty code is bound as '', which Oracle treats
                ' as NULL and which matches no scheme row.
                cmd.Parameters.AddWithValue("sc_code", dtSavedDataRows("SC_CODE") & "")
                cmd.Parameters.AddWithValue("hocode", HttpContext.Current.Session.Item("HoCode") & "")
                cmd.Parameters.AddWithValue("pd_code", dr("Pd_Code") & "")
                Using reader As OracleDataReader = cmd.ExecuteReader
                    While reader.Read
                        If Not reader.IsDBNull(0) Then
                            DSCSD = reader.GetValue(0)
                        Else
                            DSCSD = ""
                        End If

                        If Not reader.IsDBNull(1) Then
                            dtSavedDataRows("MasterApprReqd") = reader.GetValue(1)
                        Else
                            dtSavedDataRows("MasterApprReqd") = ""
                        End If
                    End While
                End Using

                If dtSavedDataRows("InsSlno") & "" <> "" And dtSavedDataRows("SC_CODE") & "" <> "" And DSCSD = "Y" Then
                    dtSavedDataRows("Scheme") = "I"
                ElseIf dtSavedDataRows("SC_CODE") & "" <> "" And DSCSD = "Y" Then
                    dtSavedDataRows("Scheme") = "Y"
                Else
                    dtSavedDataRows("Scheme") = "N"
                End If

                'get the credit limit
                If dtSavedDataRows("Scheme") = "I" Then
                    dtSavedDataRows("ExcludeCreditLimit") = "N"
                    getsql = "Select Nvl(INC_EXCLUDELIMIT,'N') INC_EXCLUDELIMIT "
                    getsql = getsql & "From Ins_Categwisecopay "
                    getsql = getsql & " Where Ins_Slno = :ins_slno "
                    ' The procedure is mapped to its group, then to the group's category, and the
                    ' copay rows for this insurance serial are matched on that category.
                    getsql = getsql & " And Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = :pd_code))"
                    cmd.CommandText = getsql
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("ins_slno", dtSavedDataRows("InsSlno") & "")
                    cmd.Parameters.AddWithValue("pd_code", dr("Pd_Code") & "")
                    Using reader As OracleDataReader = cmd.ExecuteReader
                        While reader.Read
                            ' When several categories match, the last row read decides the flag.
                            dtSavedDataRows("ExcludeCreditLimit") = (reader.GetValue(0))
                        End While
                    End Using
                End If

                ' AcceptChanges after each add leaves every returned row Unchanged. A caller that
                ' inspects row states or calls GetChanges will therefore see no pending inserts.
                dt.Rows.Add(dtSavedDataRows)
                dt.AcceptChanges()
            Next
            ' A caller's connection is left open here, so the caller can keep using it, for
            ' example inside its transaction.
            If bConnectionOpened Then
                _sqlCon.Close()
            End If

            GetSavedData = dt
        Catch ex As Exception
            ' The log entry records the class, method, message and request URL. It relies on
            ' HttpContext.Current, just as the session reads above do.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " + ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetSavedData = Nothing
        Finally
            ' The command and connection are disposed only when this method opened the connection,
            ' on both the success and the failure paths.
            If bConnectionOpened Then
                cmd.Dispose()
                Call _sqlCon.Dispose()
            End If
        End Try
    End Function
#End Region


#End Region
End Class
