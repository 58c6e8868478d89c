' Reads investigation requests, a visit's doctor comment and priority, and a count of unviewed
' results from an Oracle database through OleDb. Each method opens its own connection from the
' AppSettings connection string and refreshes the shared sClinicalUser field. It builds SQL text
' with positional ? placeholders and disposes the command and connection in Finally. OleDb binds
' placeholders by position, so each AddWithValue call follows the text that adds its ?, and that
' order must be kept when editing. Failures are logged through AppSettings.SaveTextToFile with the
' current request URL, then swallowed or rethrown depending on the method.
#Region " Imports "
Imports Cylaza.Sysatro.CAS
Imports System.Web
Imports System.Web.Caching
Imports System.Text.RegularExpressions
Imports Cylaza.Sysatro.CAS.MWComponents


#End Region


Partial Public Class InvestigationDAL
#Region " Variable Declaration "
#End Region
#Region "GetInvestigationRequests"
    ''' <summary>
    ''' Returns a DataTable of investigation requests that are not tied to a pk_code for one patient
    ''' and doctor, optionally narrowed to one visit. Current requests and future-dated requests are
    ''' merged into one result. It returns Nothing if anything fails. With no declared return type
    ''' the result is typed Object, so callers must cast it.
    ''' </summary>
    Public Function GetInvestigationRequests(Optional ByVal DoCode As String = Nothing, Optional ByVal PatientNo As String = "", Optional ByVal VisitNo As String = "")
        Dim ErrObj As New AppSettings
        Dim Dbcon As New OleDb.OleDbConnection
        Dim DbCom As New OleDb.OleDbCommand
        Dim DT As New DataTable
        Dim sSQLstring As String = ""
        Dim sBillStatus As String = ""
        Try
            Dbcon.ConnectionString = ErrObj.GetConnectionString()
            Dbcon.Open()
            ' sClinicalUser is joined to the table name with no separator, so any qualifier it
            ' carries must include its own trailing dot.
            sClinicalUser = ErrObj.GetClinicalUser
            DbCom.Connection = Dbcon

            '---Sql to get the Scan/Radiology requests
            sSQLstring = " SELECT patprocdreqmst.pr_slno,patprocdreqdet.bmc_slno,patprocdreqmst.pt_no,prodescription.pdc_desc,"
            ' Yields 'Y' when at least one testresult row for this procedure, patient and bill has
            ' tsc_checked set to 'Y', otherwise 'N'; the count of matching rows is collapsed to a
            ' flag by decode.
            sSQLstring = sSQLstring & "(select  decode(count(tsc_checked),0,'N','Y') from testresult where pd_code=patprocdreqdet.pd_code AND pt_no=? and bmc_slno=patprocdreqdet.bmc_slno  and nvl(tsc_checked,'N')='Y') tsc_checked, "
            ' This ? is the first one in the text, so its value must be added before the patient
            ' and doctor filters below.
            DbCom.Parameters.AddWithValue("?", If(PatientNo, ""))
            ' The NULL FutureDate column keeps this half column-for-column aligned with the
            ' future-request half; UNION ALL needs equal column counts, and callers can tell
            ' future rows apart by a non-null FutureDate.
            sSQLstring = sSQLstring & " nvl(oppatientinvgst.opn_qty,1)Qty,oppatientinvgst.OPC_toothno Tooth,prodescription.cpt_code CPT,oppatientinvgst.remarks,NULL FutureDate  "
            sSQLstring = sSQLstring & " from patprocdreqmst, patprocdreqdet, prodescription, billmast, testresult, " & sClinicalUser & "oppatientinvgst"
            sSQLstring = sSQLstring & " where(patprocdreqmst.pr_slno = patprocdreqdet.pr_slno)"
            sSQLstring = sSQLstring & " and patprocdreqdet.pd_code = prodescription.pd_code"
            sSQLstring = sSQLstring & " and oppatientinvgst.pt_no = patprocdreqmst.pt_no"
            sSQLstring = sSQLstring & " and oppatientinvgst.do_code = patprocdreqmst.do_code"
            sSQLstring = sSQLstring & " and oppatientinvgst.vsc_slno = patprocdreqmst.visit_slno"
            sSQLstring = sSQLstring & " and oppatientinvgst.pd_code = patprocdreqdet.pd_code"
            sSQLstring = sSQLstring & " and oppatientinvgst.vsn_order  = patprocdreqdet.PRN_ITEMSLNO"
            ' The (+) outer joins keep requests that have no bill or no test result yet instead of
            ' dropping them.
            sSQLstring = sSQLstring & " and patprocdreqmst.bmc_slno = billmast.bmc_slno(+)  "
            sSQLstring = sSQLstring & " and patprocdreqmst.pt_no =billmast.pt_no(+)"
            sSQLstring = sSQLstring & " and patprocdreqdet.bmc_slno =testresult.bmc_slno(+)"
            sSQLstring = sSQLstring & " and patprocdreqdet.pd_code = testresult.tsc_pdcodesub(+)"
            sSQLstring = sSQLstring & " and patprocdreqmst.pk_code is null "
            sSQLstring = sSQLstring & " and patprocdreqmst.pt_no =?  "
            DbCom.Parameters.AddWithValue("?", If(PatientNo, ""))
            sSQLstring = sSQLstring & " and patprocdreqmst.do_code=? "
            DbCom.Parameters.AddWithValue("?", If(DoCode, ""))
            ' A VisitNo of Nothing compares equal to "" in Visual Basic, so Nothing and "" both
            ' skip the visit filter; the same test in the second half keeps placeholder counts
            ' matched.
            If VisitNo <> "" Then
                sSQLstring = sSQLstring & " and patprocdreqmst.visit_slno=?"
                DbCom.Parameters.AddWithValue("?", VisitNo)
            End If
            ' The second half repeats the same joins and filters against FUTUREINVGSTREQ; its four
            ' or five parameters must be added again in the same order as the first half's.
            sSQLstring = sSQLstring & " Union All "
            sSQLstring = sSQLstring & " SELECT patprocdreqmst.pr_slno,patprocdreqdet.bmc_slno,patprocdreqmst.pt_no,prodescription.pdc_desc, "
            sSQLstring = sSQLstring & "(select  decode(count(tsc_checked),0,'N','Y') from testresult where pd_code=patprocdreqdet.pd_code AND pt_no=? and bmc_slno=patprocdreqdet.bmc_slno  and nvl(tsc_checked,'N')='Y') tsc_checked, "
            DbCom.Parameters.AddWithValue("?", If(PatientNo, ""))
            sSQLstring = sSQLstring & " nvl(FUTUREINVGSTREQ.FIN_QTY,1)Qty,FUTUREINVGSTREQ.FIC_TOOTHNO Tooth,prodescription.cpt_code CPT,FUTUREINVGSTREQ.FIC_REMARKS,FUTURE_DATE FutureDate  "
            sSQLstring = sSQLstring & " from patprocdreqmst, patprocdreqdet, prodescription, billmast, testresult, " & sClinicalUser & "FUTUREINVGSTREQ"
            sSQLstring = sSQLstring & " where(patprocdreqmst.pr_slno = patprocdreqdet.pr_slno)"
            sSQLstring = sSQLstring & " and patprocdreqdet.pd_code = prodescription.pd_code"
            sSQLstring = sSQLstring & " and FUTUREINVGSTREQ.pt_no = patprocdreqmst.pt_no"
            sSQLstring = sSQLstring & " and FUTUREINVGSTREQ.do_code = patprocdreqmst.do_code"
            sSQLstring = sSQLstring & " and FUTUREINVGSTREQ.vsc_slno = patprocdreqmst.visit_slno"
            sSQLstring = sSQLstring & " and FUTUREINVGSTREQ.pd_code = patprocdreqdet.pd_code"
            sSQLstring = sSQLstring & " and FUTUREINVGSTREQ.Fin_order  = patprocdreqdet.PRN_ITEMSLNO"
            sSQLstring = sSQLstring & " and patprocdreqmst.bmc_slno = billmast.bmc_slno(+)  "
            sSQLstring = sSQLstring & " and patprocdreqmst.pt_no =billmast.pt_no(+)"
            sSQLstring = sSQLstring & " and patprocdreqdet.bmc_slno =testresult.bmc_slno(+)"
            sSQLstring = sSQLstring & " and patprocdreqdet.pd_code = testresult.tsc_pdcodesub(+)"
            sSQLstring = sSQLstring & " and patprocdreqmst.pk_code is null "
            sSQLstring = sSQLstring & " and patprocdreqmst.pt_no =?  "
            DbCom.Parameters.AddWithValue("?", If(PatientNo, ""))
            sSQLstring = sSQLstring & " and patprocdreqmst.do_code=? "
            DbCom.Parameters.AddWithValue("?", If(DoCode, ""))
            If VisitNo <> "" Then
                sSQLstring = sSQLstring & " and patprocdreqmst.visit_slno=?"
                DbCom.Parameters.AddWithValue("?", VisitNo)
            End If

            '------
            DbCom.CommandText = sSQLstring
            ' DT.Load takes its column names from the first SELECT, so the aliases there (Qty,
            ' Tooth, CPT, FutureDate) name the merged columns.
            Using Dr As OleDb.OleDbDataReader = DbCom.ExecuteReader
                DT.Load(Dr)
            End Using
            'Close the Connection
            Dbcon.Close()
            'Return the Populated DataTable
            Return DT
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this path assumes it runs inside
            ' a web request. The caller receives Nothing rather than an exception.
            ErrObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal here also closes the connection when the query fails before the explicit
            ' Close.
            DbCom.Dispose()
            Dbcon.Dispose()
        End Try
    End Function
#End Region
#Region " LoadDoctorsComment "
    ''' <summary>
    ''' Builds a one-row table holding a priority and a doctor's comment for one patient, doctor and
    ''' visit day. The row is filled from two request sources read in turn. Failures are logged and
    ''' rethrown wrapped, unlike the other methods here.
    ''' </summary>
    Public Function LoadDoctorsComment(ByVal VistDate As String, ByVal DoCode As String, ByVal Pt_No As String) 'Doctor Comment and Priority level
        Dim ErrObj As New AppSettings
        Dim Dbcon As New OleDb.OleDbConnection
        Dim DbCom As New OleDb.OleDbCommand
        Dim DT1 As New DataTable, DT2 As New DataTable
        Dim sSQLstring As String = ""
        Dim sInvnum As String = ""
        Try
            Dbcon.ConnectionString = ErrObj.GetConnectionString()
            Dbcon.Open()
            sClinicalUser = ErrObj.GetClinicalUser

            DbCom.Connection = Dbcon
            Dim DtrInv As OleDb.OleDbDataReader
            'Add Column to the Table
            DT2.Columns.Add("Priority")
            DT2.Columns.Add("DoctorsComment")
            ' One row is created up front and overwritten by every record read below; it is added
            ' to the table only once, at the end.
            Dim DR As DataRow = DT2.NewRow()

            ' The reader below uses positions, not names: index 3 is the remarks and index 4 is
            ' the priority, which defaults to 'L' when null. Reordering this select list changes
            ' what is stored.
            sSQLstring = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,''),nvl(INSPROCREQMST.INS_PRIORITY,'L') from INSPROCREQMST,INSPROCREQDETL  "
            sSQLstring = sSQLstring & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=?  AND  "
            DbCom.Parameters.AddWithValue("?", If(Pt_No, ""))
            ' CDate parses VistDate with the current culture and throws on text it cannot parse.
            ' Both bounds are rebuilt from the same day in invariant dd/MM/yyyy form, so the
            ' BETWEEN covers that whole day from 00:00:00 to 23:59:59.
            sSQLstring = sSQLstring & " INSPROCREQMST.INS_DATE between TO_DATE('" & CDate(VistDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
            sSQLstring = sSQLstring & " TO_DATE('" & CDate(VistDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=? order by pr_slno "
            DbCom.Parameters.AddWithValue("?", If(DoCode, ""))

            DbCom.CommandText = sSQLstring
            DtrInv = DbCom.ExecuteReader
            Using DtrInv
                ' Each record overwrites the same two fields, so after the loop the row holds the
                ' last record in pr_slno order.
                While DtrInv.Read
                    DR("Priority") = DtrInv.GetValue(4)
                    DR("DoctorsComment") = DtrInv.GetValue(3)
                End While
            End Using

            ' The command object is reused, so the two earlier positional values must be cleared
            ' or they would bind ahead of this query's placeholders.
            DbCom.Parameters.Clear()
            ' Here the priority is at index 2 (default 'L') and the remarks at index 3; the
            ' BMC_SLNO at index 1 is not read.
            sSQLstring = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,'') From PATPROCDREQMST,PATPROCDREQDET  "
            sSQLstring = sSQLstring & "                    Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO=?   AND  "
            DbCom.Parameters.AddWithValue("?", If(Pt_No, ""))
            sSQLstring = sSQLstring & "                    PATPROCDREQMST.PRD_DATE between TO_DATE('" & CDate(VistDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
            sSQLstring = sSQLstring & "                    TO_DATE('" & CDate(VistDate).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=?  order by pr_slno "
            DbCom.Parameters.AddWithValue("?", If(DoCode, ""))


            DbCom.CommandText = sSQLstring
            DtrInv = DbCom.ExecuteReader
            Using DtrInv
                ' Any record from this second query replaces the values left by the first query.
                ' The result is the last PATPROCDREQ record when one exists, otherwise the last
                ' INSPROCREQ record. With no record from either query, both fields stay DBNull.
                While DtrInv.Read
                    DR("Priority") = DtrInv.GetValue(2)
                    DR("DoctorsComment") = DtrInv.GetValue(3)
                End While
            End Using
            ' The row is added even when neither query matched, so callers always get exactly one
            ' row on success.
            DT2.Rows.Add(DR)
            ' AcceptChanges marks the row Unchanged, so the table reports no pending additions to
            ' later code.
            DT2.AcceptChanges()
            Dbcon.Close()
            Return DT2   'Pass back to the Function
        Catch ex As Exception
            ErrObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException for the caller.
            Throw New Exception("Failed to Load LoadDoctorsComment", ex)
        Finally   'Finaly block to Dispose command and connection
            DbCom.Dispose()
            Dbcon.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Counts checked lab, radiology and procedure results from the last 90 days that the doctor
    ''' has not yet viewed. Which doctors and patients are counted depends on CallFrom, DoCode and
    ''' the session.
    ''' </summary>
    Public Function GetResultCount(ByVal DoCode As String, Optional ByVal CallFrom As String = "", Optional ByVal PtNo As String = "") As Long
        Dim ErrObj As New AppSettings
        Dim Dbcon As New OleDb.OleDbConnection
        Dim DbCom As New OleDb.OleDbCommand
        Dim ResultCount As Long = 0
        Dim sSQLstring As String = ""
        Dim sPttype As String = ""
        Try
            Dbcon.ConnectionString = ErrObj.GetConnectionString()
            Dbcon.Open()
            sClinicalUser = ErrObj.GetClinicalUser
            DbCom.Connection = Dbcon
            'Sql to count the checked results not yet viewed by the doctor
            If DoCode.Length > 0 Then
                ' The outer sum adds the rows of the two inner queries. For example, three
                ' unviewed lab result groups give three rows of 1, plus a scan count of 2, for a
                ' total of 5.
                sSQLstring = " SELECT sum(Result) from ( "
                ' Each (bill, test) group below contributes exactly 1, so a lab result is counted
                ' once per bill and procedure however many testresult rows it has.
                sSQLstring = sSQLstring & " SELECT 1 Result "
                sSQLstring = sSQLstring & "FROM   billmast,Billdetl, testresult, doctor, patient, prodescription "
                sSQLstring = sSQLstring & "WHERE     billdetl.bmc_slno=testresult.bmc_slno(+) "
                sSQLstring = sSQLstring & "and  billmast.bmc_slno = billdetl.bmc_slno "
                sSQLstring = sSQLstring & "and  Billdetl.pd_code = testresult.pd_code(+) "
                sSQLstring = sSQLstring & "and billdetl.BMC_cnt = testresult.BMC_cnt(+) "
                sSQLstring = sSQLstring & "and testresult.tsc_Vieweddocode= doctor.do_code(+) "
                sSQLstring = sSQLstring & "and billmast.pt_no = Patient.pt_no "
                sSQLstring = sSQLstring & "and billdetl.pd_code=prodescription.pd_code "
                sSQLstring = sSQLstring & "and prodescription.CLINICALPROCCODE = 'LAB' "
                ' One doctor when CallFrom is "" or "CD" with a real code. All doctors linked to
                ' the session user when CallFrom is "CD" and DoCode is "All". Every other
                ' combination, including CallFrom "" with "All", uses the patient-and-doctor
                ' filter in the Else branch.
                If (CallFrom = "" Or CallFrom = "CD") And DoCode <> "All" Then
                    sSQLstring &= "and BILLDETL.BMC_DO_CODE=? "
                    DbCom.Parameters.AddWithValue("?", DoCode)
                ElseIf CallFrom = "CD" And DoCode = "All" Then
                    ' Doctors come from userdrlink rows for the session's HoCode and UserCode
                    ' whose udc_opip is 'O' or null. Prefixing "" turns a missing session value
                    ' into an empty string instead of Nothing.
                    sSQLstring &= "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where UD_MHCODE=? and US_CODE=? AND  nvl(udc_opip,'O')='O')"
                    DbCom.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                    DbCom.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                Else
                    ' Each IN holds a single placeholder, so it behaves as an equality test on one
                    ' patient and one doctor code.
                    sSQLstring &= " AND Billmast.pt_no IN (?) "
                    DbCom.Parameters.AddWithValue("?", If(PtNo, ""))
                    sSQLstring &= "and BILLDETL.BMC_DO_CODE IN (?) "
                    DbCom.Parameters.AddWithValue("?", DoCode)
                End If
                sSQLstring = sSQLstring & "       AND NVL (TDC_DOCTORVIEW, 'N') = 'N' "

                ' The window runs from midnight 90 days before today through 23:59:59 today, which
                ' is 91 calendar days counting today.
                sSQLstring = sSQLstring & " AND Billdetl.BMD_DATE BETWEEN "
                sSQLstring = sSQLstring & " TO_DATE ('" & Date.Today.AddDays(-90).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sSQLstring = sSQLstring & " TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSQLstring = sSQLstring & "       AND NVL (TSC_CHECKED, 'N') = 'Y' "
                sSQLstring = sSQLstring & "     group by Billdetl.bmc_slno,testresult.PD_CODE "
                sSQLstring = sSQLstring & "union all "
                ' count(*) without GROUP BY always yields one row, so the outer sum is a number
                ' even when no lab group matches.
                sSQLstring = sSQLstring & "SELECT count(*) "
                sSQLstring = sSQLstring & "  FROM prodescription,       patient,       Billdetl,       scanresult,       doctor, Billmast "
                sSQLstring = sSQLstring & " WHERE       Billdetl.pd_code = prodescription.pd_code  "
                sSQLstring = sSQLstring & "            and BILLMAST.BMC_SLNO = billdetl.bmc_slno  "
                sSQLstring = sSQLstring & "       AND Billmast.pt_no = Patient.pt_no         "
                sSQLstring = sSQLstring & "       AND Billdetl.pd_code = scanresult.pd_code(+) "
                sSQLstring = sSQLstring & "       AND Billdetl.bmc_slno = scanresult.bmc_slno(+) "
                sSQLstring = sSQLstring & "       AND billdetl.BMC_cnt = scanresult.BMC_cnt(+) "
                sSQLstring = sSQLstring & "       AND SCANRESULT.TSC_PDCODESUB(+)  IS NULL "
                sSQLstring = sSQLstring & "       AND scanresult.SRC_Vieweddocode = doctor.do_code(+)  "
                sSQLstring = sSQLstring & "       AND prodescription.CLINICALPROCCODE IN ('RADIOLOGY', 'PROCEDURE')   "
                If (CallFrom = "" Or CallFrom = "CD") And DoCode <> "All" Then
                    sSQLstring &= "and BILLDETL.BMC_DO_CODE=? "
                    DbCom.Parameters.AddWithValue("?", DoCode)
                ElseIf CallFrom = "CD" And DoCode = "All" Then
                    sSQLstring &= "and BILLDETL.BMC_DO_CODE in (select do_code from userdrlink where UD_MHCODE=? and US_CODE=? AND  nvl(udc_opip,'O')='O')"
                    DbCom.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("HoCode"))
                    DbCom.Parameters.AddWithValue("?", "" & HttpContext.Current.Session("UserCode"))
                Else
                    ' In this branch the doctor value is added before the patient value, the
                    ' reverse of the lab branch. That follows the order of the ? marks here, so
                    ' each branch must keep its own order.
                    sSQLstring = sSQLstring & " and Billdetl.bmc_do_code IN (?) "
                    DbCom.Parameters.AddWithValue("?", DoCode)
                    sSQLstring &= " AND Billmast.pt_no IN (?) "
                    DbCom.Parameters.AddWithValue("?", If(PtNo, ""))
                End If
                sSQLstring = sSQLstring & "       AND SCANRESULT.TSC_PDCODESUB IS NULL "
                sSQLstring = sSQLstring & " AND Billdetl.BMD_DATE BETWEEN "
                sSQLstring = sSQLstring & " TO_DATE ('" & Date.Today.AddDays(-90).ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')  AND "
                sSQLstring = sSQLstring & " TO_DATE ('" & Date.Today.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
                sSQLstring = sSQLstring & "       AND NVL (SCAN_DOCTORVIEW, 'N') = 'N'  "
                ' The trailing parenthesis closes the derived table opened by the outer SELECT
                ' sum.
                sSQLstring = sSQLstring & "       AND NVL (SCAN_CHECKED, 'N') = 'Y') "
            End If
            DbCom.CommandText = sSQLstring
            ' ExecuteScalar returns the database number as Object, and it is converted implicitly
            ' to Long.
            ResultCount = DbCom.ExecuteScalar
            Dbcon.Close()
            Return ResultCount
        Catch ex As Exception
            ErrObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing from a Long function yields 0, so a failure is indistinguishable
            ' from "no unviewed results".
            Return Nothing
        Finally
            DbCom.Dispose()
            Dbcon.Dispose()
        End Try
    End Function
End Class
