' Builds and runs parameterised Oracle SQL over OLE DB to read insurance procedure-approval
' requests: a filtered list of request headers with per-request counts of item decisions, the
' number of files attached to a request, and the priced line items of one request. Each method
' opens its own connection from AppSettings.GetConnectionString and reads the hospital code
' (HoCode) and, where used, the central-hospital flag from the web session. Values are bound to
' positional "?" markers, so each parameter is added in the same order as its marker appears in
' the SQL text. The command and connection are disposed in Finally. On any exception the error and
' request URL are logged through SaveTextToFile and the method returns Nothing, so callers must
' test for Nothing rather than catch.
Imports System.Data.SqlClient
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports FentaVo.Mediware.CAS.Core
Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns one row per request by joining three CTEs: InsProReq (filtered headers), InsProcSum
    ''' (decision counts per request) and InsQuery (latest query target). Every optional filter
    ''' appends its SQL fragment and adds its parameter in one step, which keeps the positional
    ''' markers aligned. InsProcSum is joined without an outer-join marker, so a request with no
    ''' detail rows is left out of the result.
    ''' </summary>
    Public Function GetProcedureRequests(ByVal fromDate As Date, ByVal todate As Date, ByVal status As String, Optional ByVal flag As String = "", Optional ByVal TPA As String = "", Optional ByVal Insurance As String = "", Optional ByVal Doctor As String = "", Optional ByVal ptno As String = "", Optional ByVal ReqType As String = "ALL") As DataTable
        Dim trace As New AppSettings
        Dim cmd As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            connection.ConnectionString = trace.GetConnectionString
            connection.Open()
            cmd.Connection = connection
            Dim CHosp = System.Web.HttpContext.Current.Session("CentralHospital")
            ' When the "Multi" app setting is absent it counts as "N", which selects the
            ' single-hospital policy join below.
            Dim strmulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(strmulti) Then strmulti = "N"
            strSQL = " WITH InsProReq AS  ( "
            strSQL += "   SELECT distinct   INSPROCREQMST.INC_SLNO, INSPROCREQMST.INC_APPRFILEPATH apprfilepath,'' sfilepath,"
            strSQL += "  PATINSURANCE.INS_POLICYNO, NVL (INSPROCREQMST.INC_CLOSE, 'N') INC_CLOSE,  INSURANCEMASTER.INC_DESC,"
            strSQL += "    TPAMASTER.TPA_NAME, POLICYMASTER.POC_NAME, INSPROCREQMST.INS_SLNO ,"
            ' IP_NO that is null or '0' marks an outpatient request ("OP"); any other value gives
            ' "IP".
            strSQL += "    DECODE (NVL (INSPROCREQMST.IP_NO, '0'), '0', 'OP', 'IP') ipop,  PTC_PTNAME, INITCAP (DOC_NAME) DOC_NAME, INSPROCREQMST.PT_NO PatientNo,"
            strSQL += "       TO_CHAR (INS_DATE, 'dd/mm/yyyy') INS_DATE,  INSPROCREQMST.DO_CODE, INS_PRIORITY,"
            ' Maps INC_CLOSE codes to display labels, with null read as 'N' (Pending). A code not
            ' in the list, such as 'W', produces a null dstatus.
            strSQL += "         DECODE (NVL (inc_close, 'N'),'N', 'Pending','Y', 'Closed','S', 'Sent','Q', 'Ext. Query Asked','D', 'Ext. Query Replied','I', 'Int. Query Asked','E', 'Int. Query Replied') dstatus,"
            strSQL += "   patient.PTC_PTNAME  PatientName, patient.PTC_TYPE   PatientType,  patient.PTC_PTTYPE  PType, patient.PTC_SEX  Sex, patient.PTD_DOB  Dob, "
            strSQL += "  patient.PTN_DAYAGE  DayAge,  patient.PTN_MONTHAGE  MonthAge, patient.PTC_PATIENTIMAGENAME  PatientPhoto, patient.PTN_YEARAGE  YearAge, "
            strSQL += "patient.PTC_MOBILE  PatientMob, SALUTATION.SAC_DESC  SalDesc, NVL (INSPROCREQMST.inn_resubcount, 0)  inn_resubcount"
            strSQL += "    FROM INSPROCREQMST,"
            strSQL += "    patient,"
            strSQL += "     doctor,"
            strSQL += "    PATINSURANCE,"
            strSQL += "     INSURANCEMASTER,"
            strSQL += "     TPAMASTER,"
            strSQL += "     POLICYMASTER,"
            strSQL += "     SALUTATION"
            strSQL += "   WHERE      patient.PT_NO = INSPROCREQMST.PT_NO "
            strSQL += "    AND INSPROCREQMST.do_code = doctor.do_code "
            strSQL += "     AND PATINSURANCE.INS_SLNO = INSPROCREQMST.INS_SLNO "
            strSQL += "    AND PATINSURANCE.PT_NO = INSPROCREQMST.PT_NO       "
            ' The Oracle (+) markers make the insurer, TPA and policy lookups optional, so
            ' requests without them are still listed.
            strSQL += "    AND PATINSURANCE.IN_CODE = INSURANCEMASTER.IN_CODE(+)       "
            strSQL += "     AND PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE(+)        "
            strSQL += "        AND POLICYMASTER.PO_CODE(+) = PATINSURANCE.PO_CODE    "
            ' The policy is restricted to the session hospital and matched on either TPA or
            ' insurer only when both the central-hospital flag and Multi are "Y". This marker is
            ' the first in the statement, so its parameter is added first.
            If CHosp = "Y" And strmulti = "Y" Then
                strSQL += " AND POLICYMASTER.mh_code=?"
                ' A missing HoCode session value makes ToString throw, and the Catch then turns
                ' the call into a Nothing result.
                cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                strSQL += "   And ( PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE or PATINSURANCE.IN_CODE   = POLICYMASTER.IN_CODE)"
            Else
                strSQL += "         AND     POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE "
            End If

            ' A TPA that is empty or only whitespace adds no TPA filter. The same applies to
            ' Insurance, Doctor and ptno below.
            If TPA.Trim.Length <> 0 Then
                If CHosp = "Y" And strmulti = "Y" Then
                    strSQL += "         AND PATINSURANCE.TP_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", TPA)
                    strSQL += "         AND     POLICYMASTER.TP_CODE = TPAMASTER.TP_CODE "
                Else

                    strSQL += "         AND PATINSURANCE.TP_CODE = ?  "
                    cmd.Parameters.AddWithValue("?", TPA)
                    strSQL += "         AND     POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE "
                End If

            End If
            If Insurance.Trim.Length <> 0 Then

                strSQL += "         AND PATINSURANCE.IN_CODE = ?  "
                cmd.Parameters.AddWithValue("?", Insurance)
                strSQL += "         AND     POLICYMASTER.IN_CODE(+) = PATINSURANCE.IN_CODE "
            End If
            strSQL += "       AND patient.SA_CODE = SALUTATION.SA_CODE        "
            ' The range runs from 00:00:00 on fromDate to 23:59:59 on todate. Passing the same day
            ' for both therefore covers that whole day. Invariant-culture dd/MM/yyyy text matches
            ' the to_date mask whatever the server culture.
            strSQL += " AND INSPROCREQMST.INS_DATE between to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
            strSQL += " AND  to_date('" & todate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            If Doctor.Trim.Length <> 0 Then
                strSQL += "         AND doctor.do_code = ?  "
                cmd.Parameters.AddWithValue("?", Doctor)


            End If
            If ptno.Trim() <> "" Then
                strSQL += "         AND PATIENT.PT_NO = ?  "
                cmd.Parameters.AddWithValue("?", ptno)

            End If
            ' An empty status adds no status filter. With flag "Insprereq", status is a
            ' comma-separated list of raw INC_CLOSE codes, and "ALL" turns the filter off. Other
            ' flags treat status as a named mode.
            If status <> "" Then
                If flag = "Insprereq" Then
                    If status <> "ALL" Then
                        Dim statusMarks As New List(Of String)
                        ' Each code gets its own marker and parameter. For example, "S,Q" yields
                        ' in(?,?) bound to "S" and "Q". Split does not trim, so the codes must
                        ' come without surrounding spaces.
                        For Each statusValue As String In status.Split(","c)
                            statusMarks.Add("?")
                            cmd.Parameters.AddWithValue("?", statusValue)
                        Next
                        strSQL += " and NVL(INC_CLOSE,'N') in(" & String.Join(",", statusMarks) & ")"
                    End If
                ElseIf status.Trim = "Sent" Then
                    strSQL += " and NVL(INC_CLOSE,'N') in('S')"
                ElseIf status.Trim = "Completed" Then
                    strSQL += " and INC_CLOSE in('Y')"
                ElseIf status.Trim = "Pending" Then
                    strSQL += "AND  INC_SLNO  =''"
                ElseIf status.Trim = "PSent" Then
                    strSQL += "AND  INC_SLNO  =''"
                ElseIf status.Trim = "PCompleted" Then
                    strSQL += "AND  INC_SLNO  =''"
                ElseIf status.Trim = "PPending" Then

                    ' "PPending" keeps only requests whose status is null or 'N'. "PAll" below
                    ' also admits the internal-query codes 'I' and 'E'.
                    strSQL += " and NVL(INC_CLOSE,'N') in('N')"
                ElseIf status.Trim = "PAll" Then
                    strSQL += " and NVL(INC_CLOSE,'N') in('N','I','E')"
                ElseIf status.Trim = "All" Then
                    ' "All" excludes pending ('N' or null) and internal-query ('I', 'E') requests.
                    strSQL += " and INC_CLOSE in('Y','S','Q','D','W')"
                End If
            End If
            ' Closes the InsProReq CTE with the hospital restriction. This is the last marker
            ' inside it, so its parameter is added after all the optional filters.
            strSQL += "  AND INSPROCREQmst.INC_MHCODE =?),"
            cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
            strSQL += " InsProcSum as ( "
            strSQL += "    Select InsProReq.INC_SLNO,      "
            ' Counts each request's detail rows by ins_mark: 'Y' approved, 'R' rejected, 'N'
            ' pending, 'I' not required. For marks Y, Y, R and null, the result is Approved 2,
            ' Rejected 1, Pending 0 and total 4, because a null mark matches none of the DECODE
            ' codes but is still counted in sum(1).
            strSQL += "    sum(Decode(INSPROCREQDETL.ins_mark,'Y',1,0)) Approved,"
            strSQL += "     sum    (Decode(INSPROCREQDETL.ins_mark,'R',1,0)) Rejected,"
            strSQL += "    sum   (Decode(INSPROCREQDETL.ins_mark,'N',1,0)) Pending,   "
            strSQL += "   sum  (Decode(INSPROCREQDETL.ins_mark,'I',1,0)) NotRequired  ,   "
            strSQL += "    sum(1) total,  "

            ' The latest send date among the request's items, formatted as text.
            strSQL += "   TO_CHAR (max(INSPROCREQDETL.INS_SENDDATE), 'dd/MM/yyyy')  INS_SENDDATE   "
            strSQL += " from InsProReq ,INSPROCREQDETL    "
            strSQL += "   WHERE      InsProReq.INC_SLNO = INSPROCREQDETL.INC_SLNO "
            strSQL += "   group by InsProReq.INC_SLNO ), "
            strSQL += " InsQuery as ( "
            strSQL += "     Select IQC_QUERYASKTO,IQC_SLNO from    "
            ' For each request, row_number ordered by IQN_SEQUENCE descending picks the single
            ' highest-sequence query row. InsQuery therefore holds at most one recipient per
            ' request.
            strSQL += "    (Select row_number() over (PARTITION BY ins_query.IQC_SLNO  order by ins_query.IQN_SEQUENCE DESC) rownumber,ins_query.IQC_SLNO,ins_query.IQC_QUERYASKTO from ins_query,InsProReq where INS_QUERY.IQC_SLNO = InsProReq.INC_SLNO)  where rownumber=1)    "
            strSQL += "  Select  * from InsProReq,InsProcSum,InsQuery "
            strSQL += "  where InsProReq.INC_SLNO = InsProcSum.INC_SLNO "
            ' The outer join keeps requests that have no query, with null IQC_SLNO and
            ' IQC_QUERYASKTO.
            strSQL += "     AND    InsProReq.INC_SLNO = InsQuery.IQC_SLNO(+)  "
            strSQL += "  ORDER BY InsProReq.INC_SLNO DESC "
            cmd.CommandText = strSQL
            ' The reader is closed by Using before Finally disposes the command and connection.
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            trace.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the INS_FILEDETL rows whose IQC_SLNO equals procSlNo for the session hospital. The
    ''' result is returned as text, or "" when the scalar is DBNull.
    ''' </summary>
    Public Function getapprfilecount(ByVal procSlNo As String) As String
        Dim trace As New AppSettings
        Dim Cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim sQry As String = ""
        Dim count As String = ""
        Try
            con.ConnectionString = trace.GetConnectionString
            con.Open()
            Cmd.Connection = con
            sQry = "select count(*) as filecount from INS_FILEDETL where INS_FILEDETL.IQC_SLNO =?  AND INS_FILEDETL.MH_CODE =?"
            Cmd.Parameters.AddWithValue("?", procSlNo)
            Cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString())
            Cmd.CommandText = sQry
            If Not IsDBNull(Cmd.ExecuteScalar) Then
                ' The numeric scalar is converted implicitly to its string form, for example 3
                ' becomes "3".
                count = Cmd.ExecuteScalar()
            End If
            Return count
        Catch ex As Exception
            trace.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' First reads the request's IP_NO to choose outpatient pricing (SCHEMEOP via the visit) or
    ''' inpatient pricing (SCHEMEIP via the admission's bed and room). flag "" keeps only pending
    ''' items, "ALL" or "View" keeps all items, and any other value is a comma list of marks. "View"
    ''' and "Y,N,R" also add the approval columns. _Eauthflag "Y" takes remarks from INC_DENIALCODE
    ''' instead of the approval detail.
    ''' </summary>
    Public Function GetProcedureDetails(ByVal ProcSlNo As String, Optional ByVal flag As String = "", Optional ByVal _Eauthflag As String = "N") As DataTable
        Dim trace As New AppSettings
        Dim cmd As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSQL As String = ""
        Dim dt As New DataTable
        Try
            connection.ConnectionString = trace.GetConnectionString
            connection.Open()
            cmd.Connection = connection
            Dim ProcIpNo = ""
            strSQL = "SELECT IP_NO FROM INSPROCREQmst WHERE INC_SLNO=?"
            cmd.Parameters.AddWithValue("?", ProcSlNo)
            cmd.CommandText = strSQL
            ' A null IP_NO leaves ProcIpNo empty, which selects the outpatient query.
            If Not IsDBNull(cmd.ExecuteScalar) Then
                ProcIpNo = cmd.ExecuteScalar
            End If
            ' The command is reused, so the ProcSlNo parameter from the lookup must be removed;
            ' otherwise it would shift every positional marker in the main query.
            cmd.Parameters.Clear()

            Dim CHosp = System.Web.HttpContext.Current.Session("CentralHospital")
            If ProcIpNo = "" Then
                ' Outpatient branch: the rate comes from the scheme item (schemeop) for the
                ' visit's scheme and the requested procedure.
                strSQL = "  SELECT INSPROCREQDETL.INC_SLNO,(SELECT PCC_DESC from PROCATEGORY where pc_code= PROGROUP.PC_CODE) PCC_DESC , PRODESCRIPTION.PDC_DESC ,PRODESCRIPTION.CPT_CODE,"
                strSQL += "  PRODESCRIPTION.PDC_ALIAS, "
                ' SiNo numbers the result rows in lb_code order.
                strSQL += "         progroup.pc_code pc_code, ROW_NUMBER() OVER (ORDER BY lb_code) SiNo ,"
                strSQL += "         INSPROCREQDETL.PD_CODE, "
                strSQL += "         INSPROCREQDETL.PP_CODE PP_CODE, "
                strSQL += "         INSPROCREQDETL.PRN_QTY PRN_QTY, "
                strSQL += "         INSPROCREQDETL.REMARKS DOCREMARKS, "
                strSQL += "         INS_MARK, "
                strSQL += "         DECODE(INS_MARK,'Y','Approved','R','Rejected','N','Pending') Status, "
                strSQL += "         INSPROCREQDETL.MARK_USCODE MARK_USCODE, "
                strSQL += "         INSPROCREQDETL.PR_SLNO PR_SLNO, "
                strSQL += "         NVL (SCN_OPRATE, 0) SCN_OPRATE, "
                ' NetAmnt is rate × quantity minus the discount percentage. Rate 200, quantity 3
                ' and discount 10 give 600 − 60 = 540. A null discount leaves the deduction at 0,
                ' so the result is 600.
                strSQL += "         NVL(SCN_DISCOUNTPER,0) SCN_DISCOUNTPER,NVL (SCN_OPRATE * INSPROCREQDETL.PRN_QTY, 0) - (NVL (( NVL (SCN_OPRATE * INSPROCREQDETL.PRN_QTY, 0)) * SCN_DISCOUNTPER, 0)/100) NetAmnt, "
                strSQL += "         INSPROCREQDETL.lb_code, "
                If flag = "View" Or flag = "Y,N,R" Then
                    strSQL += " PATPROCDREQDET.INS_APPROVALCODE  INS_APPROVALCODE , PATPROCDREQDET.REMARKS INS_REMARKS , TO_CHAR (PATPROCDREQDET.ins_APPDATE, 'dd/mm/yyyy') ins_APPDATE, TO_CHAR (PATPROCDREQDET.PRD_APPEXPDATE, 'dd/mm/yyyy') PRD_APPEXPDATE, "
                End If
                ' The approval code comes from the approval detail here, while the inpatient
                ' branch returns an empty literal under the same alias.
                strSQL += " PATPROCDREQDET.INS_APPROVALCODE approvalcode, "
                If _Eauthflag = "Y" Then
                    strSQL += "         INSPROCREQDETL.INC_DENIALCODE remarks,  "
                Else
                    strSQL += "         PATPROCDREQdet.remarks,  "
                End If
                strSQL += "         INSPROCREQDETL.INC_FILEPATH  "
                strSQL += "          ,TO_CHAR (patprocdreqdet.INS_APPDATE, 'dd/mm/yyyy') INS_APPDATE   "
                strSQL += "          ,PATPROCDREQDET.PRC_INSREMARKS PRC_INSREMARKS    "
                strSQL += "    FROM INSPROCREQmst, "
                strSQL += "         INSPROCREQDETL, "
                strSQL += "         PRODESCRIPTION, "
                strSQL += "         PROGROUP, "
                strSQL += "         visitkey, "
                strSQL += "         schemeop "
                strSQL += "         ,PATPROCDREQdet "
                strSQL += "   WHERE     INSPROCREQmst.inc_slno = INSPROCREQDETL.inc_slno "
                strSQL += "         AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
                strSQL += "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                strSQL += "         AND INSPROCREQmst.VSC_SLNO = visitkey.VSC_SLNO "
                strSQL += "         AND visitkey.SC_CODE = SCHEMEop.SC_CODE "
                strSQL += "         AND INSPROCREQDETL.PD_CODE = SCHEMEop.PD_CODE "
                strSQL += "         AND INSPROCREQmst.INC_SLNO = ? "
                cmd.Parameters.AddWithValue("?", ProcSlNo)

                ' The three-key outer join to PATPROCDREQdet keeps items that have no approval
                ' record yet, with null approval columns.
                strSQL += "         AND insprocreqdetl.pr_slno=PATPROCDREQdet.Pr_slno(+) "
                strSQL += "         AND insprocreqdetl.pd_code =patprocdreqdet.pd_code(+) "
                strSQL += "         AND insprocreqdetl.prn_itemslno = patprocdreqdet.prn_itemslno(+) "


                ' For a central hospital the request and its scheme rates are limited to the
                ' session hospital. This parameter comes after ProcSlNo, matching the order of the
                ' markers.
                If CHosp = "Y" Then
                    strSQL += "         AND INSPROCREQmst.INC_MHCODE=? "
                    cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                    strSQL += "         AND schemeop.SCC_MHCODE=INSPROCREQmst.INC_MHCODE "

                End If
                ' For example, flag "Y,R" appends in( ?,? ) bound to "Y" and "R". A null mark
                ' counts as 'N'.
                If flag = "" Then
                    strSQL += "         AND NVL (INS_MARK, 'N') = 'N' "
                ElseIf flag <> "ALL" And flag <> "View" Then
                    Dim flagMarks As New List(Of String)
                    For Each flagValue As String In flag.Split(","c)
                        flagMarks.Add("?")
                        cmd.Parameters.AddWithValue("?", flagValue)
                    Next
                    strSQL += " and nvl(ins_mark,'N') in( " & String.Join(",", flagMarks) & ")"
                End If
                strSQL += "ORDER BY INS_DATE DESC "
            Else
                ' Inpatient branch: SCN_IPRATE is aliased SCN_OPRATE so callers read the same
                ' column name in both branches. Admission, bed and priority columns from the
                ' header are added.
                strSQL = "  SELECT INSPROCREQDETL.INC_SLNO,(SELECT PCC_DESC from PROCATEGORY where pc_code= PROGROUP.PC_CODE) PCC_DESC , PRODESCRIPTION.PDC_DESC ,PRODESCRIPTION.CPT_CODE,PRODESCRIPTION.PDC_DESC , "
                strSQL += "         PRODESCRIPTION.PDC_ALIAS,progroup.pc_code pc_code, ROW_NUMBER() OVER (ORDER BY lb_code) SiNo,"
                strSQL += "         INSPROCREQDETL.PD_CODE, "
                strSQL += "         INSPROCREQDETL.PP_CODE PP_CODE, "
                strSQL += "         INSPROCREQDETL.PRN_QTY PRN_QTY, "
                strSQL += "         INSPROCREQDETL.REMARKS DOCREMARKS, "
                strSQL += "         INS_MARK, "
                strSQL += "         DECODE(INS_MARK,'Y','Approved','R','Rejected','N','Pending') Status, "
                strSQL += "         INSPROCREQDETL.MARK_USCODE MARK_USCODE, "
                strSQL += "         INSPROCREQDETL.PR_SLNO PR_SLNO, "
                strSQL += "         NVL (SCN_IPRATE,0) SCN_OPRATE , "
                strSQL += "         NVL(SCN_DISCOUNTPER,0) SCN_DISCOUNTPER,NVL (SCN_IPRATE * INSPROCREQDETL.PRN_QTY, 0) - (NVL (( NVL (SCN_IPRATE * INSPROCREQDETL.PRN_QTY, 0)) * SCN_DISCOUNTPER, 0)/100) NetAmnt, "
                strSQL += "         INSPROCREQmst.IP_NO, "
                strSQL += "         INSPROCREQmst.OU_CODE, "
                strSQL += "         INSPROCREQmst.DO_CODE, "
                strSQL += "         INSPROCREQmst.PT_NO, "
                strSQL += "         INSPROCREQDETL.LB_CODE, "
                strSQL += "         INSPROCREQmst.INS_PRIORITY, "
                strSQL += "         INSPROCREQmst.BD_CODE, "
                strSQL += "         INSPROCREQmst.INS_SLNO, "
                If flag = "View" Or flag = "Y,N,R" Then
                    strSQL += " PATPROCDREQDET.INS_APPROVALCODE  INS_APPROVALCODE , PATPROCDREQDET.REMARKS INS_REMARKS , TO_CHAR (PATPROCDREQDET.ins_APPDATE, 'dd/mm/yyyy') ins_APPDATE, TO_CHAR (PATPROCDREQDET.PRD_APPEXPDATE, 'dd/mm/yyyy') PRD_APPEXPDATE, "
                End If
                strSQL += "         '' approvalcode, "
                If _Eauthflag = "Y" Then
                    strSQL += "         INSPROCREQDETL.INC_DENIALCODE remarks,  "
                Else
                    strSQL += "         PATPROCDREQdet.remarks,  "
                End If
                strSQL += "         INSPROCREQDETL.INC_FILEPATH  "
                strSQL += "          ,TO_CHAR (patprocdreqdet.INS_APPDATE, 'dd/mm/yyyy') INS_APPDATE   "
                strSQL += "          ,PATPROCDREQDET.PRC_INSREMARKS PRC_INSREMARKS   "
                strSQL += "    FROM INSPROCREQmst, "
                strSQL += "         INSPROCREQDETL, "
                strSQL += "         PRODESCRIPTION, "
                strSQL += "         PROGROUP, "
                strSQL += "         IPADMISS, "
                strSQL += "         SCHEMEIP, "
                strSQL += "         BED, "
                strSQL += "         ROOMTYPE "
                strSQL += "         ,PATPROCDREQdet "
                strSQL += "   WHERE     INSPROCREQmst.inc_slno = INSPROCREQDETL.inc_slno "
                strSQL += "         AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
                strSQL += "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                ' The rate is chosen through admission → bed → room type. The scheme row must
                ' match both the admission's scheme and the room type's RC_CODE.
                strSQL += "         AND INSPROCREQmst.IP_NO = IPADMISS.IP_NO "
                strSQL += "         AND IPADMISS.BD_CODE = BED.BD_CODE "
                strSQL += "         AND BED.RT_CODE = ROOMTYPE.RT_CODE "
                strSQL += "         AND IPADMISS.SC_CODE = SCHEMEIP.SC_CODE "
                strSQL += "         AND ROOMTYPE.RC_CODE = SCHEMEIP.RC_CODE "
                strSQL += "         AND INSPROCREQDETL.PD_CODE = SCHEMEIP.PD_CODE "

                strSQL += "         AND INSPROCREQmst.INC_SLNO = ? "
                cmd.Parameters.AddWithValue("?", ProcSlNo)
                strSQL += "         AND insprocreqdetl.pr_slno=PATPROCDREQdet.Pr_slno(+) "
                strSQL += "         AND insprocreqdetl.pd_code =patprocdreqdet.pd_code(+) "
                strSQL += "         AND insprocreqdetl.prn_itemslno = patprocdreqdet.prn_itemslno(+) "

                ' Same hospital restriction as the outpatient branch, applied to SCHEMEIP.
                If CHosp = "Y" Then
                    strSQL += "         AND INSPROCREQmst.INC_MHCODE=? "
                    cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString().Trim())
                    strSQL += "         AND SCHEMEIP.SCC_MHCODE=INSPROCREQmst.INC_MHCODE "

                End If
                ' Same mark filter as the outpatient branch. Its parameters follow ProcSlNo and
                ' the optional HoCode, matching the marker order.
                If flag = "" Then
                    strSQL += "         AND NVL (INS_MARK, 'N') = 'N' "
                ElseIf flag <> "ALL" And flag <> "View" Then
                    Dim flagMarks As New List(Of String)
                    For Each flagValue As String In flag.Split(","c)
                        flagMarks.Add("?")
                        cmd.Parameters.AddWithValue("?", flagValue)
                    Next
                    strSQL += " and nvl(ins_mark,'N') in( " & String.Join(",", flagMarks) & ")"
                End If
                strSQL += "ORDER BY INS_DATE DESC  "
            End If
            cmd.CommandText = strSQL
            Using rdr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(rdr)
            End Using
            Return dt
        Catch ex As Exception
            trace.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            connection.Dispose()
        End Try
    End Function
End Class
