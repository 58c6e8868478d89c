' Reads and shapes inpatient investigation orders. Each query method opens its own OleDb
' connection from AppSettings and builds a SQL string with positional '?' markers. It binds values
' through AddParameter in exactly the order those markers appear, loads the reader into a
' DataTable, and disposes the command and connection in Finally. The two order loaders turn base
' rows into fixed-column tables, then query the INSPROCREQ and PATPROCDREQ request tables per item
' to fill approval, billing mark, priority and request serial. The item-list methods price
' procedures and templates from scheme, room and procedure rates, and the Check methods answer
' billing or result-status questions. On error, LoadIpInvestigations, LoadInvestigationsDisplay
' and LoadInvestigationsForVerbalOrder log and rethrow a wrapped exception,
' CheckedResultEnteredItem returns 0, and the other query methods return Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Public Class IpInvestigationDAL
    ''' <summary>
    ''' Prefix text from AppSettings.GetClinicalUser, concatenated directly in front of some table
    ''' names such as pharmacysettings, IPPATIENTINVGST and IPPATIENTCONSULT. Every method that puts
    ''' it into SQL reloads it right after opening its connection, so it holds whatever the latest
    ''' call on this instance fetched.
    ''' </summary>
    Private sClinicalUser As String = ""
    ''' <summary>
    ''' Its ConvertToDate parses the RequestedDate text of future requests in LoadIpInvestigations.
    ''' The other date parsing in that method goes through a local ClassDbFunctions instance.
    ''' </summary>
    Private _genFun As New ClassDbFunctions
    ''' <summary>
    ''' Returns one row per ordered investigation, either for one consultation (OpnKey) or, when
    ''' IPNo is given, for that admission number within FromDate..ToDate. It runs one base query and
    ''' copies each result into a table with fixed column names. It then issues two or three lookups
    ''' per item against the request tables to fill ApprovalStatus, Billed, Priority and PRSlno. One
    ''' OleDbCommand is reused throughout, so its parameters are cleared before each lookup. Errors
    ''' are logged and rethrown wrapped in an exception with the message 'Failed to Load
    ''' Investigations'.
    ''' </summary>
    Public Function LoadIpInvestigations(ByVal OpnKey As Long, Optional ByVal InvType As InvestigationDto.InvestigationType = InvestigationDto.InvestigationType.All, Optional ByVal IPNo As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing, Optional ByVal DoCode As String = "")
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim dtInvestigations As New DataTable
        Dim dtResultTable As New DataTable
        Dim _funlib As New ClassDbFunctions
        Dim strSql = ""
        Dim dtFromDate As DateTime
        Dim dtToDate As DateTime
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            ' Must be loaded before any SQL text is built, because table names below are
            ' concatenated with it.
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            strSql = "SELECT G.OPN_KEY,G.PT_NO, "
            strSql = strSql & " G.OU_CODE, G.RATE,G.PDC_DESC,"
            strSql = strSql & " G.VSD_DATE, G.DO_CODE, G.PD_CODE, G.OUCODE1, G.SC_CODE,"
            strSql = strSql & " G.INS_SLNO, G.VSN_ORDER, G.CPT_CODE, G.REMARKS,G.VSC_SLNO,"
            strSql = strSql & " G.SC_APPROVALREQ, G.PGC_DESC, "
            strSql = strSql & " G.PROCNAME,G.TYPE,G.ISFUTUREREQUEST,G.futuredate,G.RequestedDate, "
            ' This scalar subquery yields 'Y' when a SCHEMEIP row matches the item's PD_CODE,
            ' SC_CODE and RC_CODE for the session HOCODE, and null when none does. The mapping
            ' loop treats only 'Y' as covered.
            strSql = strSql & "  (SELECT DECODE (H.PD_CODE, NULL, 'N', 'Y') FROM SCHEMEIP H"
            strSql = strSql & " WHERE G.PD_CODE = H.PD_CODE AND H.SC_CODE(+) = G.SC_CODE AND H.RC_CODE=G.RC_CODE " _
            & " AND H.SCC_mhCODE=?) IPCovered, "
            ' Bound here, before any parameter of the inner view, because the IPCovered marker
            ' comes earlier in the final text. OleDb matches parameters by position, not by name.
            AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))

            strSql = strSql & " G.DOC_NAME as DocName, "
            strSql = strSql & " G.USC_NAME as UserName ,G.PRIORITY,G.US_CODE UserCode,G.REPORTTYPE, "
            strSql = strSql & " G.Plain,G.IVContrast,G.RectalContrast,G.OralContrast,G.Mannitol,G.pgc_OrderChecklist,G.pgc_checklistmandat,G.testGroup "
            strSql = strSql & " FROM (SELECT A.VSC_SLNO,A.OPN_KEY ,"
            strSql = strSql & "         A.PT_NO, "
            ' VB compares a String with Nothing as if it were the empty string, so this branch
            ' runs only for a non-empty DoCode. An empty or missing code keeps the plain
            ' description.
            If DoCode <> Nothing Then
                ' When the doctor's pharmacysettings row for the session HOCODE has
                ' PSC_SHOWCPTDESC 'Y', pdc_cptdesc is shown, falling back to PDC_DESC when it is
                ' null. A missing settings row makes the subquery null, which DECODE sends to the
                ' PDC_DESC default.
                strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParameter(sqlCommand, DoCode)

                strSql = strSql & "    AND PHC_MHCODE   =?" _
                    & "),'Y',decode(B.pdc_cptdesc,Null,B.PDC_DESC,B.pdc_cptdesc),PDC_DESC) PDC_DESC,"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
            Else
                strSql = strSql & "         B.PDC_DESC, "
            End If

            strSql = strSql & "         A.OU_CODE, "
            strSql = strSql & "         A.RATE, "
            ' This is 12-hour text with AM/PM, where 'mi' is minutes in the database mask. The
            ' per-row loop parses this exact shape back with 'dd/MM/yyyy hh:mm:ss tt', so the two
            ' masks must change together.
            strSql = strSql & "         to_char(A.VSD_DATE,'dd/mm/yyyy hh:mi:ss AM') VSD_DATE, "
            strSql = strSql & "         A.DO_CODE, "
            strSql = strSql & "         A.PD_CODE, "
            strSql = strSql & "         A.OUCODE1, "
            strSql = strSql & "         A.RC_CODE, "
            strSql = strSql & " A.SC_CODE,A.INS_SLNO,"
            strSql = strSql & " A.VSN_ORDER,   B.CPT_CODE,A.REMARKS,"
            strSql = strSql & " NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ,"
            ' TYPE codes are LAB 1, RADIOLOGY 2, PROCEDURE 3 and TREATMENT 4; any other PROCNAME
            ' yields null.
            strSql = strSql & "        C.PGC_DESC,  DECODE (A.PROCNAME,'LAB', 1,  'RADIOLOGY', 2, 'TREATMENT', 4,    'PROCEDURE', 3)   TYPE,A.PROCNAME,"
            ' ISFUTUREREQUEST is the text 'true' when FUTURE_DATE is set and 'false' otherwise.
            ' The loop compares it as a string, so these literals and the checks below must stay
            ' in step.
            strSql = strSql & " decode(nvl(to_char(FUTURE_DATE,'dd/mm/yyyy'),'N'),'N','false','true') ISFUTUREREQUEST,to_char(A.FUTURE_DATE,'dd/MM/yyyy') futuredate,"
            strSql = strSql & " to_char(A.VSD_DATE,'dd/MM/yyyy') RequestedDate,"
            strSql = strSql & " A.US_CODE,"
            strSql = strSql & " initcap(NVL(U.USC_REALNAME,U.USC_NAME)) USC_NAME,"
            ' PRIORITY becomes 'L' when IPC_PRIORITY is null. It ends up in PROCD_PRIORITY,
            ' separate from the Priority column that the request lookups fill.
            strSql = strSql & " initcap(F.DOC_NAME) DOC_NAME ,nvl(A.IPC_PRIORITY,'L') PRIORITY,B.pdc_cptdesc "
            strSql = strSql & " ,B.PDC_REPTYPE REPORTTYPE, "
            strSql = strSql & " RCC_PLAIN Plain,RCC_IVContrast IVContrast,RCC_RectalContrast RectalContrast,RCC_OralContrast OralContrast,RCC_Mannitol Mannitol,nvl(C.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(C.pgc_checklistmandat,'N') pgc_checklistmandat,"
            ' testGroup is 'Y' when at least one TESTGROUP row has this procedure as its pd_code;
            ' GetTestGroupProcedures lists those members.
            strSql = strSql & " (SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=B.pd_code) testGroup "
            strSql = strSql & "    FROM " & sClinicalUser & "IPPATIENTINVGST A, "
            strSql = strSql & "         PRODESCRIPTION B, "
            strSql = strSql & "         PROGROUP C, "
            strSql = strSql & "         PROCATEGORY D, "
            strSql = strSql & "  " & sClinicalUser & "IPPATIENTCONSULT E,"
            strSql = strSql & " doctor F, "
            strSql = strSql & " Users U," & sClinicalUser & "radiologyinvgstchecklist  "
            ' These are inner joins. An item whose procedure, group, category, consultation,
            ' doctor or user row is missing does not appear at all.
            strSql = strSql & "   WHERE A.PD_CODE = B.PD_CODE "
            strSql = strSql & "         AND B.PG_CODE = C.pg_code "
            strSql = strSql & "         AND C.PC_CODE = D.PC_CODE "
            strSql = strSql & "         AND A.OPN_KEY = E.OPN_KEY "
            strSql = strSql & " AND A.DO_CODE=F.DO_CODE "
            strSql = strSql & " AND A.US_CODE=U.US_CODE "
            ' The (+) makes radiologyinvgstchecklist the optional side of an outer join on six
            ' keys. Items without a checklist row still appear, with null values in the columns
            ' that come only from it; the loop turns those nulls into empty strings.
            strSql = strSql & " AND radiologyinvgstchecklist.pt_no(+)     =A.pt_no"
            strSql = strSql & " AND radiologyinvgstchecklist.IP_NO(+)=A.VSC_SLNO"
            strSql = strSql & " AND radiologyinvgstchecklist.do_code (+)  =A.do_code"
            strSql = strSql & " AND radiologyinvgstchecklist.opn_KEY(+)=A.opn_KEY"
            strSql = strSql & " AND radiologyinvgstchecklist.PD_CODE(+)=A.PD_CODE"
            strSql = strSql & " AND radiologyinvgstchecklist.RCN_ORDER(+)=A.VSN_ORDER"

            ' In IPNo mode, the admission number and an inclusive day range replace the OpnKey
            ' filter. OpnKey is then not used and no ORDER BY is added. Both range ends are parsed
            ' as dd/MM/yyyy.
            If IPNo <> Nothing Then
                ' If a conversion leaves its variable untouched, it keeps DateTime.MinValue, and
                ' that end of the range becomes the first day of year 1.
                _funlib.ConvertToDate(FromDate, dtFromDate, "dd/MM/yyyy")
                _funlib.ConvertToDate(ToDate, dtToDate, "dd/MM/yyyy")
                strSql = strSql & " AND A.VSC_SLNO=?   "
                AddParameter(sqlCommand, IPNo)
                ' The range covers whole days, from 00:00:00 on the start day to 23:59:59 on the
                ' end day; an item requested at 18:30 on the end day is included. InvariantCulture
                ' keeps the '/' separators that the TO_DATE mask expects, whatever the thread
                ' culture.
                strSql = strSql & " AND A.VSD_DATE between TO_DATE('" & dtFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                ' ')G' closes the inline view in this branch, and the other branch closes it after
                ' its ORDER BY. Any new filter on A must therefore be added before these lines.
                strSql = strSql & " TO_DATE('" & dtToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss'))G"
            Else
                ' OpnKey is a Long, so concatenating it yields digits only. The view is ordered by
                ' VSN_ORDER, then newest request first.
                strSql = strSql & "         AND A.opn_key = '" & OpnKey & "' order by A.VSN_ORDER,A.VSD_DATE desc)G"
            End If


            sqlCommand.CommandText = strSql
            ' The base reader is fully loaded and disposed before the loop, because the same
            ' connection and command run further readers for every row.
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(dr)
            End Using
            ' Output schema: Columns.Add without a type creates String columns, so every copied
            ' value except Rate (Double) is stored as text. Callers read these names, not the
            ' query's column names.
            dtInvestigations.Columns.Add("PdCode")
            dtInvestigations.Columns.Add("Description")
            dtInvestigations.Columns.Add("CPT")
            dtInvestigations.Columns.Add("Rate", GetType(Double))
            dtInvestigations.Columns.Add("DocName")
            dtInvestigations.Columns.Add("UserName")
            dtInvestigations.Columns.Add("Reqdate")
            dtInvestigations.Columns.Add("Remarks")
            dtInvestigations.Columns.Add("Scheme")
            dtInvestigations.Columns.Add("ApprovalRequired")
            dtInvestigations.Columns.Add("OutletCode")
            dtInvestigations.Columns.Add("ApprovalStatus")
            dtInvestigations.Columns.Add("Billed")
            dtInvestigations.Columns.Add("Group")
            dtInvestigations.Columns.Add("Type")
            dtInvestigations.Columns.Add("Priority")
            dtInvestigations.Columns.Add("ItemSlno")
            dtInvestigations.Columns.Add("PROCNAME")
            dtInvestigations.Columns.Add("LabStatus")
            dtInvestigations.Columns.Add("IpNo")
            ' ItemSlno is 1 for the first base row and rises by one per row, so the numbers follow
            ' the base query's order.
            Dim itemSl As Integer = 1
            Dim count As Integer = 0
            Dim dtBilled As New DataTable
            dtBilled.Columns.Add("Billed")
            dtBilled.Columns.Add("Priority")
            dtBilled.Columns.Add("PD_CODE")
            dtBilled.Columns.Add("LabStatus")
            ' Columns appear in the result in the order of these Add calls, including the ones
            ' added after the billing scratch table.
            dtInvestigations.Columns.Add("IsFutureRequest")
            dtInvestigations.Columns.Add("FutureDate")
            dtInvestigations.Columns.Add("RequestedDate")
            dtInvestigations.Columns.Add("PRSlno")
            dtInvestigations.Columns.Add("PROCD_PRIORITY")
            dtInvestigations.Columns.Add("UserCode")
            dtInvestigations.Columns.Add("REPORTTYPE")

            dtInvestigations.Columns.Add("Plain")
            dtInvestigations.Columns.Add("IVContrast")
            dtInvestigations.Columns.Add("RectalContrast")
            dtInvestigations.Columns.Add("OralContrast")
            dtInvestigations.Columns.Add("Mannitol")
            dtInvestigations.Columns.Add("pgc_OrderChecklist")
            dtInvestigations.Columns.Add("pgc_checklistmandat")
            dtInvestigations.Columns.Add("testGroup")
            ' For each item: copy the base fields, set defaults and derive Scheme. Up to three
            ' lookups then overwrite ApprovalStatus, Priority, PRSlno and Billed.
            For Each dr As DataRow In dtTable.Rows
                Dim drNew As DataRow = dtInvestigations.NewRow()
                Dim dtFrom As DateTime
                Dim dtFuture As DateTime
                Dim dtFutureOrder As DateTime
                Dim dtFutureIns As DateTime
                drNew("PdCode") = dr("PD_CODE")
                drNew("Description") = dr("PDC_DESC")
                drNew("CPT") = dr("CPT_CODE")
                drNew("Rate") = dr("Rate")
                drNew("DocName") = dr("DocName")
                drNew("UserName") = dr("UserName")
                drNew("ApprovalRequired") = dr("SC_APPROVALREQ")
                drNew("OutletCode") = dr("OUCODE1")
                drNew("Remarks") = dr("REMARKS")
                drNew("Group") = dr("PGC_DESC")
                drNew("Type") = dr("Type")
                drNew("PROCNAME") = dr("PROCNAME")
                drNew("Reqdate") = dr("VSD_DATE")
                ' These defaults stand when no request row is found; Priority and Billed are
                ' overwritten by the lookups below.
                drNew("Priority") = "L"
                drNew("ItemSlno") = itemSl
                drNew("Billed") = "N"
                drNew("LabStatus") = "N"
                drNew("IpNo") = dr("VSC_SLNO")
                ' With both INS_SLNO and SC_CODE set, Scheme becomes 'I' only when IPCovered is
                ' 'Y'; otherwise the column stays DBNull. With only SC_CODE it is 'Y', and with no
                ' SC_CODE it is 'N'. Example: INS_SLNO 5 with an SC_CODE and a null IPCovered
                ' leaves DBNull, not 'N'.
                If Not IsDBNull(dr("INS_SLNO")) And Not IsDBNull(dr("SC_CODE")) Then
                    If Not IsDBNull(dr("IPCovered")) AndAlso dr("IPCovered") = "Y" Then
                        drNew("Scheme") = "I"
                    End If
                ElseIf Not IsDBNull(dr("SC_CODE")) Then
                    drNew("Scheme") = "Y"
                Else
                    drNew("Scheme") = "N"
                End If
                ' Copied first so the string test below reads the value already stored in the new
                ' row.
                drNew("IsFutureRequest") = dr("ISFUTUREREQUEST")
                drNew("FutureDate") = dr("futuredate")
                ' RequestedDate is filled only for future requests. For the others it is an empty
                ' string, and the lookups use the parsed VSD_DATE instead.
                If drNew("IsFutureRequest") = "true" Then
                    drNew("RequestedDate") = dr("RequestedDate")
                Else
                    drNew("RequestedDate") = ""
                End If
                drNew("ReqDate") = dr("VSD_DATE")
                drNew("PROCD_PRIORITY") = dr("PRIORITY")
                ' DataRow lookups by column name fall back to a case-insensitive match, which is
                ' why names such as "usercode", "plain" and "Rate" resolve against differently
                ' cased columns.
                drNew("UserCode") = dr("usercode")
                drNew("REPORTTYPE") = dr("REPORTTYPE")
                ' ToString turns DBNull from the optional checklist join into an empty string.
                drNew("plain") = dr("plain").ToString
                drNew("IVContrast") = dr("IVContrast").ToString
                drNew("RectalContrast") = dr("RectalContrast").ToString
                drNew("OralContrast") = dr("OralContrast").ToString
                drNew("Mannitol") = dr("Mannitol").ToString
                drNew("pgc_OrderChecklist") = dr("pgc_OrderChecklist").ToString
                drNew("pgc_checklistmandat") = dr("pgc_checklistmandat").ToString
                drNew("testGroup") = dr("testGroup").ToString
                If (Not dr("VSD_DATE") Is Nothing) Then
                    ' dtFrom holds the full request timestamp parsed from the 12-hour text. The
                    ' non-future lookups match request tables against it, either by whole day or
                    ' to the second.
                    _funlib.ConvertToDate(dr("VSD_DATE"), dtFrom, "dd/MM/yyyy hh:mm:ss tt")
                End If
                ' The command is shared, so parameters from the previous query or row must be
                ' cleared. Otherwise the new markers would bind to stale values by position.
                sqlCommand.Parameters.Clear()
                ' Future requests are matched on two dates, INS_DATE equal to the future date and
                ' IND_ORDERED_DATE equal to the day the order was placed, plus the ordering
                ' DO_CODE.
                If drNew("IsFutureRequest") = "true" Then
                    _genFun.ConvertToDate(dr("RequestedDate"), dtFuture, "dd/MM/yyyy")

                    ' In this approval lookup, INS_MARK is forced to 'N' when null and PRIORITY to
                    ' 'L'. PT_NO and PD_CODE are bound first, then DO_CODE, matching the marker
                    ' order.
                    strSql = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY from INSPROCREQMST,INSPROCREQDETL  "
                    strSql = strSql & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=? and INSPROCREQDETL.PD_CODE=?    "
                    AddParameter(sqlCommand, dr("PT_NO"))
                    AddParameter(sqlCommand, dr("PD_CODE"))
                    strSql = strSql & " AND INSPROCREQMST.INS_DATE = TO_DATE('" & dr("futuredate") & " ','dd/mm/yyyy')   "

                    strSql = strSql & " AND INSPROCREQMST.IND_ORDERED_DATE=TO_DATE('" & dtFuture.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') and DO_CODE=? "
                    AddParameter(sqlCommand, dr("DO_CODE"))
                    sqlCommand.CommandText = strSql
                Else
                    ' Non-future requests match any INS_DATE within the request day (00:00:00 to
                    ' 23:59:59 of dtFrom) for the same ordering doctor.
                    strSql = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY from INSPROCREQMST,INSPROCREQDETL  "
                    strSql = strSql & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=? and INSPROCREQDETL.PD_CODE=?  AND  "
                    AddParameter(sqlCommand, dr("PT_NO"))
                    AddParameter(sqlCommand, dr("PD_CODE"))
                    strSql = strSql & " INSPROCREQMST.INS_DATE between TO_DATE('" & dtFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    strSql = strSql & " TO_DATE('" & dtFrom.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE=? "
                    AddParameter(sqlCommand, dr("DO_CODE"))
                    sqlCommand.CommandText = strSql
                End If

                ' Every matching row is read, and each one overwrites the previous one, so with
                ' several matches the last row decides ApprovalStatus, Priority and PRSlno. The
                ' mark maps as 'Y' Approved, 'R' Rejected, and anything else NotApproved.
                Using dtReader As OleDbDataReader = sqlCommand.ExecuteReader
                    While dtReader.Read()
                        If Not dtReader.IsDBNull(1) Then
                            If dtReader.GetValue(1) = "Y" Then
                                drNew("ApprovalStatus") = "Approved"
                            ElseIf dtReader.GetValue(1) = "R" Then
                                drNew("ApprovalStatus") = "Rejected"
                            Else
                                drNew("ApprovalStatus") = "NotApproved"
                            End If
                        End If
                        drNew("Priority") = dtReader.GetValue(4)
                        drNew("PRSlno") = dtReader.GetValue(0)
                    End While
                End Using
                ' Second lookup, against the PATPROCDREQ tables. A hit here supplies Billed and
                ' takes precedence over the approval lookup for Priority and PRSlno.
                Dim dtReqItems As New DataTable
                sqlCommand.Parameters.Clear()
                ' The future branch mirrors the approval lookup: PRD_DATE equals the future date,
                ' PRD_ORDERED_DATE equals the order day, and DO_CODE must match.
                If drNew("IsFutureRequest") = "true" Then
                    _genFun.ConvertToDate(dr("RequestedDate"), dtFutureOrder, "dd/MM/yyyy")
                    strSql = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
                    strSql = strSql & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
                    strSql = strSql & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE "
                    strSql = strSql & " From PATPROCDREQMST,PATPROCDREQDET  "
                    strSql = strSql & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
                    strSql = strSql & " and PATPROCDREQMST.PT_NO=? "
                    AddParameter(sqlCommand, dr("PT_NO"))
                    strSql = strSql & " and PATPROCDREQDET.PD_CODE=?"
                    AddParameter(sqlCommand, dr("PD_CODE"))
                    strSql = strSql & " and  PATPROCDREQMST.PRD_DATE = TO_DATE('" & dr("futuredate") & "' ,'dd/mm/yyyy')   "
                    strSql = strSql & "  and PATPROCDREQMST.PRD_ORDERED_DATE= TO_DATE('" & dtFutureOrder.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and DO_CODE=? "
                    AddParameter(sqlCommand, dr("DO_CODE"))
                Else
                    strSql = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
                    strSql = strSql & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
                    strSql = strSql & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE "
                    strSql = strSql & " From PATPROCDREQMST,PATPROCDREQDET  "
                    strSql = strSql & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
                    strSql = strSql & " and PATPROCDREQMST.PT_NO=? "
                    AddParameter(sqlCommand, dr("PT_NO"))
                    strSql = strSql & " and PATPROCDREQDET.PD_CODE=?"
                    AddParameter(sqlCommand, dr("PD_CODE"))
                    ' The non-future branch matches PRD_DATE to the exact second of the request
                    ' time, using 24-hour 'HH' to fit 'hh24'. No doctor filter is applied here.
                    strSql = strSql & " and PATPROCDREQMST.PRD_DATE = TO_DATE('" & dtFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
                End If
                sqlCommand.CommandText = strSql
                Using dr1 As OleDbDataReader = sqlCommand.ExecuteReader()
                    dtReqItems.Load(dr1)
                End Using
                ' Only the first returned row is used. If two PATPROCDREQ rows exist for the same
                ' patient and procedure, the MARK, Priority and pr_slno come from whichever the
                ' database returns first.
                If (Not dtReqItems Is Nothing) AndAlso dtReqItems.Rows.Count > 0 Then
                    drNew("Billed") = dtReqItems.Rows(0)("MARK")
                    drNew("Priority") = dtReqItems.Rows(0)("Priority")
                    drNew("PRSlno") = dtReqItems.Rows(0)("pr_slno")
                Else
                    ' Fallback when no PATPROCDREQ row exists: Billed comes from INS_MARK of the
                    ' first INSPROCREQ row. With no row at all, Billed stays 'N' and Priority
                    ' keeps its earlier value.
                    sqlCommand.Parameters.Clear()
                    If drNew("IsFutureRequest") = "true" Then
                        _genFun.ConvertToDate(dr("RequestedDate"), dtFutureIns, "dd/MM/yyyy")
                        strSql = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N'),"
                        strSql = strSql & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                        strSql = strSql & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                        strSql = strSql & "  INSPROCREQDETL.PD_CODE"
                        strSql = strSql & "   FROM INSPROCREQMST, INSPROCREQDETL"
                        strSql = strSql & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                        strSql = strSql & " AND INSPROCREQMST.PT_NO = ?"
                        AddParameter(sqlCommand, dr("PT_NO"))
                        strSql = strSql & " AND INSPROCREQDETL.PD_CODE = ?"
                        AddParameter(sqlCommand, dr("PD_CODE"))
                        strSql = strSql & " AND INSPROCREQMST.INS_DATE = TO_DATE('" & dr("futuredate") & " ','dd/mm/yyyy') and  "
                        strSql = strSql & "  INSPROCREQMST.IND_ORDERED_DATE=TO_DATE('" & dtFutureIns.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') and DO_CODE=? "
                        AddParameter(sqlCommand, dr("DO_CODE"))
                        sqlCommand.CommandText = strSql
                    Else
                        strSql = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N'),"
                        strSql = strSql & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                        strSql = strSql & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                        strSql = strSql & "  INSPROCREQDETL.PD_CODE"
                        strSql = strSql & "   FROM INSPROCREQMST, INSPROCREQDETL"
                        strSql = strSql & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                        strSql = strSql & "  AND INSPROCREQMST.PT_NO = ?"
                        AddParameter(sqlCommand, dr("PT_NO"))
                        strSql = strSql & "    AND INSPROCREQDETL.PD_CODE = ?"
                        AddParameter(sqlCommand, dr("PD_CODE"))
                        strSql = strSql & "    AND INSPROCREQMST.INS_DATE ="
                        ' This is an exact-second match on INS_DATE with no DO_CODE filter, unlike
                        ' the approval lookup, which accepted the whole day.
                        strSql = strSql & "      TO_DATE('" & dtFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                        sqlCommand.CommandText = strSql
                    End If
                    Using dr2 As OleDbDataReader = sqlCommand.ExecuteReader()
                        If dr2.Read Then
                            drNew("Billed") = dr2.GetValue(1)
                            drNew("Priority") = dr2.GetValue(2)
                            drNew("PRSlno") = dr2.GetValue(0)
                        End If
                    End Using
                End If
                ' LabStatus is set to 'N' once more just before the row is added; nothing in this
                ' method sets another value.
                drNew("LabStatus") = "N"
                dtInvestigations.Rows.Add(drNew)
                ' AcceptChanges marks the new row Unchanged, so the returned table carries no
                ' pending Added state.
                dtInvestigations.AcceptChanges()
                itemSl += 1
            Next
            ' The connection is closed explicitly before returning, and Finally disposes the
            ' command and connection on both the success and failure paths.
            sqlConnection.Close()
            Return dtInvestigations
        Catch oEx As Exception
            ' Logs the method name, message and request URL through AppSettings, then rethrows
            ' with the original exception as InnerException. These handlers read
            ' HttpContext.Current.Request, so they expect to run inside a web request.
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Throw New Exception("Failed to Load Investigations", oEx)
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lighter listing for display that returns the raw query table for one consultation, with no
    ''' per-row lookups or reshaping. Columns are procedure name, request date under two names,
    ''' remarks, the INVGST text and the description. Failures are logged and rethrown wrapped.
    ''' </summary>
    Public Function LoadInvestigationsDisplay(ByVal OpnKey As Long, Optional ByVal InvType As InvestigationDto.InvestigationType = InvestigationDto.InvestigationType.All, Optional ByVal IPNo As String = Nothing, Optional ByVal FromDate As String = Nothing, Optional ByVal ToDate As String = Nothing, Optional ByVal DoCode As String = "")
        Dim appSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim dtInvestigations As New DataTable
        Dim dtResultTable As New DataTable
        Dim _funlib As New ClassDbFunctions
        Dim strSql = ""
        Try
            sqlConnection.ConnectionString = appSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = appSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            strSql = "Select PROCNAME,ippatientinvgst.vsd_date REQDATE,ippatientinvgst.vsd_date,ippatientinvgst.Remarks,INVGST OTHRINVESTIGATION,"

            ' A non-empty DoCode switches to pdc_cptdesc when the doctor's setting is 'Y'. Unlike
            ' LoadIpInvestigations there is no null fallback here, so Description can be null when
            ' pdc_cptdesc is.
            If DoCode <> Nothing Then
                strSql = strSql & " DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?" _
                & "  AND PHC_MHCODE=?),'Y',prodescription.pdc_cptdesc,prodescription.pdc_desc) Description"
                AddParameter(sqlCommand, DoCode)
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
            Else
                strSql = strSql & "prodescription.pdc_desc Description"
            End If
            strSql = strSql & " from " & sClinicalUser & "ippatientinvgst,prodescription," & sClinicalUser & "ippatientconsult"
            ' OpnKey is concatenated as a number. Any bound markers come earlier in the text, so
            ' the parameter order is DoCode, then HoCode.
            strSql = strSql & " where  ippatientinvgst.opn_key =ippatientconsult.opn_key and ippatientinvgst.pd_code=prodescription.pd_code and ippatientinvgst.opn_key=" & OpnKey
            sqlCommand.CommandText = strSql

            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(dr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")

            Throw New Exception("Failed to Load LoadInvestigationsDisplay", oEx)
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a status code for one procedure during an admission. 1 means no result or awaited
    ''' scan was found, 2 means something is still unchecked or awaited, and 3 means lab results
    ''' exist and all are checked. 0 means an error was logged. The code is held as a String and
    ''' converted to Integer on return.
    ''' </summary>
    Function CheckedResultEnteredItem(ByVal pdcode As String, ByVal patientNo As String, ByVal IpNo As String) As Integer
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New Data.DataTable
        Dim strSql = ""
        Dim iCheckedResultAvail As String = "1"
        Dim resultcount As Integer = 0, resultscancount As Integer = 0, iresultcheck As Integer = 0, iresultscancheck As Integer = 0
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            ' Step 1 counts lab results for the patient and admission collected on or after the
            ' admission day, where the procedure appears as pd_Code or as either sub-code column.
            ' pdcode is bound three times, once per marker.
            strSql = "select count(*) from testresult where pt_no=? "
            AddParameter(sqlCommand, patientNo)
            strSql = strSql & "and trunc(bmd_coll)>=(select trunc(ipd_date) from   ipadmiss where ip_no=?)"
            AddParameter(sqlCommand, IpNo)
            strSql = strSql & "and ( pd_Code=?  or tsc_main_pdcodesub=? or  tsc_pdcodesub=?)"
            AddParameter(sqlCommand, pdcode)
            AddParameter(sqlCommand, pdcode)
            AddParameter(sqlCommand, pdcode)
            strSql = strSql & " and ip_no=?"
            AddParameter(sqlCommand, IpNo)
            sqlCommand.CommandText = strSql
            resultcount = CInt(sqlCommand.ExecuteScalar())
            ' When any lab result exists, the method counts those whose tsc_checked is not 'Y';
            ' null counts as unchecked. Example: 3 results with 1 unchecked give 2, and 3 results
            ' all 'Y' give 3.
            If resultcount > 0 Then
                sqlCommand.Parameters.Clear()
                strSql = "select count(*) from testresult where pt_no=? "
                AddParameter(sqlCommand, patientNo)
                strSql = strSql & "and trunc(bmd_coll)>=(select trunc(ipd_date) from   ipadmiss where ip_no=?)"
                AddParameter(sqlCommand, IpNo)
                strSql = strSql & "and nvl(tsc_checked,'N')<>'Y'"
                strSql = strSql & "and ( pd_Code=?  or tsc_main_pdcodesub=? or  tsc_pdcodesub=?)"
                AddParameter(sqlCommand, pdcode)
                AddParameter(sqlCommand, pdcode)
                AddParameter(sqlCommand, pdcode)
                strSql = strSql & " and ip_no=?"
                AddParameter(sqlCommand, IpNo)
                sqlCommand.CommandText = strSql
                iresultcheck = CInt(sqlCommand.ExecuteScalar())

                If iresultcheck > 0 Then
                    iCheckedResultAvail = "2"
                Else
                    iCheckedResultAvail = "3"
                End If
            Else
                sqlCommand.Parameters.Clear()
                ' When there is no lab result, the method counts request details for this
                ' procedure, in the patient's requests for the admission, whose bmc_slno has no
                ' scanresult row for the patient and procedure. Any such detail means a scan is
                ' still awaited, giving code 2.
                strSql = " select count(*) from patprocdreqdet where bmc_slno not in"
                strSql = strSql & "    (select bmc_slno  from scanresult where PT_NO = ? "
                AddParameter(sqlCommand, patientNo)
                strSql = strSql & "   AND PD_CODE = ? ) and PD_CODE =? and "
                AddParameter(sqlCommand, pdcode)
                AddParameter(sqlCommand, pdcode)
                strSql = strSql & "   pr_slno in (select pr_slno from patprocdreqmst where PT_NO = ?   and  ip_no = ?)"
                AddParameter(sqlCommand, patientNo)
                AddParameter(sqlCommand, IpNo)

                sqlCommand.CommandText = strSql
                resultscancount = CInt(sqlCommand.ExecuteScalar())
                If resultscancount > 0 Then
                    iCheckedResultAvail = "2"
                Else
                    ' When every requested detail has a scan row, the method fetches details dated
                    ' on or after admission and checks each one's scan for
                    ' NVL(SCAN_CHECKED,'N')='N'. Any unchecked scan sets 2. If all scans are
                    ' checked the code stays 1, not 3.
                    sqlCommand.Parameters.Clear()
                    strSql = "  select BMC_SLNO from patprocdreqdet where pr_slno  in"
                    strSql = strSql & "   (select pr_slno from patprocdreqmst where PT_NO = ?   and  ip_no = ?"
                    AddParameter(sqlCommand, patientNo)
                    AddParameter(sqlCommand, IpNo)
                    strSql = strSql & " and trunc(prd_date)>= (SELECT TRUNC (ipd_date)"
                    strSql = strSql & "   FROM(ipadmiss)"
                    strSql = strSql & "  WHERE ip_no = ?) )"
                    AddParameter(sqlCommand, IpNo)
                    strSql = strSql & "  and PD_CODE = ? "
                    AddParameter(sqlCommand, pdcode)
                    sqlCommand.CommandText = strSql
                    Dim dtscanTable As New Data.DataTable
                    Using dr1 As OleDbDataReader = sqlCommand.ExecuteReader()
                        dtscanTable.Load(dr1)
                    End Using
                    ' One count query runs per BMC_SLNO, reusing the command with cleared
                    ' parameters. The loop does not stop at the first hit, but further hits only
                    ' set 2 again.
                    If dtscanTable.Rows.Count > 0 Then
                        For Each drpat As DataRow In dtscanTable.Rows
                            sqlCommand.Parameters.Clear()
                            strSql = "SELECT count(*) FROM SCANRESULT WHERE "
                            strSql = strSql & " trunc(SCAN_DATE)>=(select trunc(ipd_date) from   ipadmiss where ip_no=?)"
                            AddParameter(sqlCommand, IpNo)
                            strSql = strSql & " AND PT_NO=?"
                            AddParameter(sqlCommand, patientNo)
                            strSql = strSql & " and NVL(SCAN_CHECKED,'N')='N'"
                            strSql = strSql & " AND PD_CODE=? and BMC_SLNO=?"
                            AddParameter(sqlCommand, pdcode)
                            AddParameter(sqlCommand, drpat("BMC_SLNO"))
                            sqlCommand.CommandText = strSql
                            iresultscancheck = CInt(sqlCommand.ExecuteScalar())
                            If iresultscancheck > 0 Then
                                iCheckedResultAvail = "2"
                            End If
                        Next
                    End If
                End If

            End If
            sqlConnection.Close()
            Return iCheckedResultAvail
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            ' The error path returns 0, which lies outside the 1..3 status codes.
            Return 0
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists orderable procedures for selection. With a doctor code it returns the doctor's view:
    ''' favourites, favourite names, ranking, and IP scheme and room rates from scalar subqueries.
    ''' For type All or Nothing it also appends order templates through UNION ALL. Without a doctor
    ''' code it returns a simpler list with optional scheme pricing. The function is declared
    ''' without a return type, so callers get an Object holding a DataTable, or Nothing after a
    ''' logged error.
    ''' </summary>
    Function GetItems(ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", Optional ByVal Insured As Boolean = False, Optional sFilter As String = "", Optional ByVal MHCode As String = "", Optional ByVal _FilterSearchType As String = "", Optional ByVal ConsultType As String = "I", Optional ByVal LoadDeptWisePrcd As Boolean = False)
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = "", PDCType As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            ' Maps the enum to the CLINICALPROCCODE text. 'ALL' skips the type filter, while ''
            ' binds as NULL, so CLINICALPROCCODE = ? matches no procedure.
            PDCType = GetInvestTypeString(InvType)

            ' DoCode, sFilter and MHCode are dereferenced (.Length, .Trim), so passing Nothing for
            ' any of them raises an exception that the Catch turns into a Nothing result.
            If DoCode.Length > 0 Then
                ' NVL2 prefers the doctor's favourite name (DPC_FAVNAME) over the description
                ' whenever one is set.
                strSql = "SELECT a.PDCode,NVL2(a.DPC_FAVNAME,a.DPC_FAVNAME,a.Description) Description, a.Alias, a.COUCODE, a.ProcRate, a.Outlet,a.PROCNAME,"
                strSql = strSql & "  a.OutletCode, a.DefSelect, a.CPT, a.favourite,"
                ' iprate is the scheme IP rate less its percentage discount, with a missing rate
                ' counted as 0. Example: SCN_IPRATE 1000 and SCN_DISCOUNTPER 10 give 1000 - (10 *
                ' 1000) / 100 = 900.
                strSql = strSql & " (SELECT (nvl(SCN_IPRATE,0) - ( ( nvl(SCN_DISCOUNTPER,0) * NVL (SCN_IPRATE, 0)) / 100)) "
                ' Each scheme subquery binds SchemeCode, RoomCode, MHCode and MHCode, in that
                ' order, and only rows with sc_status 'Y' count. NVL(scc_MHCODE,?)=? lets a row
                ' with a null scc_MHCODE match any MHCode, while a set value must equal it. An
                ' empty MHCode binds NULL, and then no row matches.
                strSql = strSql & " FROM schemeip  WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode AND nvl(sc_status,'N')='Y' AND NVL(scc_MHCODE,?)=?)iprate,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)
                ' ipApproved is the scheme's SC_APPROVALREQ, 'N' when null, and null when no
                ' active scheme row exists.
                strSql = strSql & " (SELECT NVL (SC_APPROVALREQ, 'N') FROM schemeip WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode AND nvl(sc_status,'N')='Y' AND NVL(scc_MHCODE,?)=?)ipApproved,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)
                ' IpSchemeCovered holds the procedure's own code when an active scheme row exists
                ' and null otherwise, so callers can test it for presence.
                strSql = strSql & " (SELECT pd_code   FROM schemeip WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode and nvl(schemeip.sc_status,'N')='Y' AND NVL(scc_MHCODE,?)=?) IpSchemeCovered,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)
                ' PDNRATE is the room rate net of its flat discount amount. Example: PDN_AMOUNT
                ' 500 and PDN_DISCAMOUNT 50 give 450.
                strSql = strSql & "    (Select (nvl(PDN_AMOUNT, 0)-(NVL(PDN_DISCAMOUNT,0)))"

                strSql = strSql & " FROM PRDESCDETL  WHERE RC_CODE = ?  AND PD_CODE= a.pdcode AND nvl(PDC_MHCODE,?)=?) PDNRATE,DRRank,clinicalproccode"
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)

                ' These constant columns give this select the same shape as the template half of
                ' the UNION ALL below; SchemeCode and RoomCode are echoed back through two
                ' markers. Both selects must list the same columns in the same order.
                strSql = strSql & " ,a.REPORTTYPE,a.duration,'N' Template,'' CoCode,? SchemeCode,'N' ApprovalRequired,'N' Scheme,0 Rate,? RCCode" _
                & ",a.pgc_OrderChecklist,a.pgc_checklistmandat,a.testGroup "
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)

                strSql = strSql & " from "

                ' Inline view a holds procedure rows joined to billcounter and PROGROUP, with the
                ' doctor's drprocedure row outer-joined.
                strSql = strSql & " (SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias,"
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',decode(pdc_cptdesc,Null,PDC_DESC,pdc_cptdesc),PDC_DESC) Description,"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))

                Else
                    strSql = strSql & "     PDC_DESC Description,"
                End If

                strSql = strSql & " PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, "
                strSql = strSql & "b.ou_code OutletCode,PDESC.CLINICALPROCCODE PROCNAME, "
                strSql = strSql & " nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT ,"
                strSql = strSql & " decode(drprocedure.do_code,null,'N','Y') favourite,drprocedure.DPC_FAVNAME, "
                ' Unranked entries (rank null or 0) get 9999 so they sort after ranked ones.
                ' Example: ranks 2, null and 1 sort as 1, 2, 9999.
                strSql = strSql & " DECODE(NVL (DRPROCEDURE.Dr_RANK, 0),0,9999,DRPROCEDURE.Dr_RANK) as DRRank, "
                strSql = strSql & " PDESC.clinicalproccode as clinicalproccode,PDESC.PDC_REPTYPE REPORTTYPE,nvl(PDN_REPEATDURATION,0) Duration,'N' Template, "
                strSql = strSql & " '' CoCode , nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat  "
                strSql = strSql & " ,(SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=PDESC.pd_code) testGroup "
                strSql = strSql & " FROM VW_PRODESCRIPTION PDESC,drprocedure,billcounter b,PROGROUP PGRP    "
                ' Department mode (not favourites, LoadDeptWisePrcd set) adds the department,
                ' speciality and doctor tables. Their join conditions are appended further down
                ' under the same test.
                If bFavourites = False And LoadDeptWisePrcd = True Then
                    strSql = strSql & "        ,  deptprocedure,SPECIALITY,DOCTOR "
                End If
                strSql = strSql & " WHERE     b.ou_code = PDESC.ou_code "
                ' drprocedure is outer-joined on procedure and this doctor, and below also on
                ' consult type. Every procedure stays in the list, and favourite is 'Y' only where
                ' the doctor has a matching row.
                strSql = strSql & " AND drprocedure.pd_code(+)= PDESC.pd_code "
                strSql = strSql & " AND drprocedure.do_code (+)= ? "
                AddParameter(sqlCommand, DoCode)
                strSql = strSql & " AND PDESC.pg_code = PGRP.pg_Code "
                ' The type filter is skipped for 'ALL'. For '', the NULL binding leaves no
                ' procedure rows, only the templates from the UNION ALL.
                If PDCType <> "ALL" Then
                    strSql = strSql & " AND PDESC.CLINICALPROCCODE = ? "
                    AddParameter(sqlCommand, PDCType)
                End If
                strSql = strSql & " AND pdc_status = 'Y' "
                strSql = strSql & " AND PDESC.PDC_REQINBILLSCRN = 'Y' "
                ' Favourites mode keeps only procedures that have a drprocedure row for this
                ' doctor.
                If bFavourites = True Then
                    strSql = strSql & " AND decode(drprocedure.do_code,null,'N','Y')='Y'"
                End If
                ' Search type 'S' is a prefix match (LIKE 'X%') and anything else a contains match
                ' (LIKE '%X%'). It runs over the upper-cased description, CPT code, favourite name
                ' and alias. Single quotes are doubled before embedding: a prefix search for o'n
                ' becomes 'O''N%'.
                If sFilter.Length > 0 Then
                    If _FilterSearchType = "S" Then
                        strSql = strSql & "AND upper(  "
                        strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                        AddParameter(sqlCommand, DoCode)
                        strSql = strSql & "    AND PHC_MHCODE   =?" _
                            & "),'Y',decode(pdc_cptdesc,Null,PDC_DESC,pdc_cptdesc),PDC_DESC) " _
                            & " || ' ' || CPT_CODE || ' ' || drprocedure.DPC_FAVNAME || ' ' || PDC_ALIAS) LIKE '" & sFilter.Replace("'", "''").ToUpper & "%' "
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                    Else
                        strSql = strSql & "AND upper(  "

                        strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                        AddParameter(sqlCommand, DoCode)
                        strSql = strSql & "    AND PHC_MHCODE   =?" _
                            & "),'Y',decode(pdc_cptdesc,Null,PDC_DESC,pdc_cptdesc),PDC_DESC) " _
                            & "  || ' ' || CPT_CODE || ' ' || drprocedure.DPC_FAVNAME || ' ' ||PDC_ALIAS) LIKE '%" & sFilter.Replace("'", "''").ToUpper & "%' "
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                    End If
                End If
                ' Consult type is part of the outer join on drprocedure, so favourites of another
                ' consult type count as absent.
                strSql = strSql & " and drprocedure.DPC_CONSULTTYPE(+)=?"
                AddParameter(sqlCommand, ConsultType)

                ' The hospital filter is added only when MHCode is non-blank after trimming.
                If Not String.IsNullOrEmpty(MHCode.Trim) Then
                    strSql = strSql & " AND PDESC.MH_CODE=? "
                    AddParameter(sqlCommand, MHCode)
                End If
                ' Department mode restricts procedures to those listed in deptprocedure for the
                ' department of the doctor's speciality, under the same consult type.
                If bFavourites = False And LoadDeptWisePrcd = True Then
                    strSql = strSql & " AND DECODE(deptprocedure.DP_CODE,NULL,'N','Y')='Y'"
                    strSql = strSql & " AND DEPTPROCEDURE.DPC_CONSULTTYPE(+)=?"
                    AddParameter(sqlCommand, ConsultType)
                    strSql = strSql & " AND DEPTPROCEDURE.pd_code(+) = PDESC.pd_code"
                    strSql = strSql & " AND DOCTOR.DO_CODE(+)=?"
                    AddParameter(sqlCommand, DoCode)
                    strSql = strSql & " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
                    strSql = strSql & " AND SPECIALITY.DP_CODE=DEPTPROCEDURE.DP_CODE"
                End If
                ' Sorting is by department rank (null as 0) in department mode and by DRRank
                ' otherwise. When all types are listed it then sorts by procedure type, and
                ' finally by the displayed description. These sorts sit inside view a.
                If bFavourites = False And LoadDeptWisePrcd = True Then
                    strSql = strSql & " ORDER BY nvl(deptprocedure.RANK,0)"
                Else
                    strSql = strSql & " ORDER BY DRRank"
                End If
                If PDCType = "ALL" Then
                    strSql = strSql & ",clinicalproccode"
                End If
                strSql = strSql & " , DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParameter(sqlCommand, DoCode)

                strSql = strSql & "    AND PHC_MHCODE   =?" _
                    & "),'Y',pdc_cptdesc,PDC_DESC) "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                ' Closes view a; for 'ALL' or '' the template rows follow.
                strSql = strSql & ")a"
                If PDCType = "ALL" Or PDCType = "" Then
                    strSql = strSql & " union all "
                    ' In the template half, each selected COMMONPROCEDUREMAST row becomes one
                    ' item, with Template 'Y' and its code in both PDCode and CoCode.
                    strSql = strSql & " SELECT COMMONPROCEDUREMAST.co_code PDCode,"
                    strSql = strSql & " COC_DESC Description,"
                    strSql = strSql & " '' ALIAS,"
                    strSql = strSql & " '' COUCODE ,"
                    ' ProcRate, ipRate and PDNRATE are the same sum over the template's
                    ' procedures: the scheme IP rate less its discount where a scheme row exists,
                    ' otherwise PDN_RATE. Each sum binds SchemeCode, RoomCode and HoCode. Example:
                    ' one item at scheme rate 200 with 10% and one unschemed item at 100 give 180
                    ' + 100 = 280.
                    strSql = strSql & "   (select sum(decode(Scheme.sc_CODE,null, PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate"
                    strSql = strSql & "  from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme where "
                    strSql = strSql & "    COMMONPROCEDUREdetl.pd_code = prodescription.pd_code"
                    strSql = strSql & "   AND COMMONPROCEDUREdetl.pd_code            =Scheme.pd_code(+)"
                    strSql = strSql & "  AND Scheme.sc_CODE(+)                       =? and Scheme.rc_CODE(+)             =?"
                    AddParameter(sqlCommand, SchemeCode)
                    AddParameter(sqlCommand, RoomCode)
                    strSql = strSql & "  AND scheme.SCC_MHCODE(+)                    = ? "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    strSql = strSql & "  AND Scheme.SC_STATUS(+)                     ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) ProcRate,"
                    strSql = strSql & " '' Outlet,"
                    strSql = strSql & "'TEMPLATE' PROCNAME,"
                    strSql = strSql & " '' OutletCode,"
                    strSql = strSql & " 'N' DefSelect,"
                    strSql = strSql & " '' CPT ,"
                    ' The template favourite flag is 'Y' when the template is linked to this
                    ' doctor, or in department mode to the doctor's department, for the session
                    ' HoCode; otherwise it is 'N'. The first and last branches build the same
                    ' text.
                    If bFavourites = True Then
                        strSql = strSql & " decode((select PROCDTEMPLATEDOCWISE.co_code from PROCDTEMPLATEDOCWISE where "
                        strSql = strSql & "    PDC_STATUS='Y' and PROCDTEMPLATEDOCWISE.co_code=COMMONPROCEDUREMAST.co_code and PROCDTEMPLATEDOCWISE.do_code = ? and PROCDTEMPLATEDOCWISE.MH_CODE=?), "
                        AddParameter(sqlCommand, DoCode)
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                        strSql = strSql & " null,'N','Y') favourite, "
                    ElseIf bFavourites = False And LoadDeptWisePrcd = True Then
                        strSql = strSql & " decode((select Commonproceduremast_Dept.co_code from Commonproceduremast_Dept,doctor,speciality where "
                        strSql = strSql & "  Commonproceduremast_Dept.co_code=COMMONPROCEDUREMAST.co_code and "
                        strSql = strSql & "    COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code"
                        strSql = strSql & "   AND doctor.do_code = ? and Commonproceduremast_Dept.MH_CODE=? "
                        AddParameter(sqlCommand, DoCode)
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                        strSql = strSql & "     AND speciality.sp_code(+) = doctor.sp_code),null,'N','Y') favourite, "
                    Else
                        strSql = strSql & " decode((select PROCDTEMPLATEDOCWISE.co_code from PROCDTEMPLATEDOCWISE where "
                        strSql = strSql & "    PDC_STATUS='Y' and PROCDTEMPLATEDOCWISE.co_code=COMMONPROCEDUREMAST.co_code and  PROCDTEMPLATEDOCWISE.do_code = ? and PROCDTEMPLATEDOCWISE.MH_CODE=?), "
                        AddParameter(sqlCommand, DoCode)
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                        strSql = strSql & " null,'N','Y') favourite, "
                    End If

                    strSql = strSql & "   (select sum(decode(Scheme.sc_CODE,null, PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate"
                    strSql = strSql & "  from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme where "
                    strSql = strSql & "    COMMONPROCEDUREdetl.pd_code = prodescription.pd_code"
                    strSql = strSql & "   AND COMMONPROCEDUREdetl.pd_code            =Scheme.pd_code(+)"
                    strSql = strSql & "  AND Scheme.sc_CODE(+)                       =? and Scheme.rc_CODE(+)=? "
                    AddParameter(sqlCommand, SchemeCode)
                    AddParameter(sqlCommand, RoomCode)
                    strSql = strSql & "  AND scheme.SCC_MHCODE(+)                    = ? "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    strSql = strSql & "  AND Scheme.SC_STATUS(+)                     ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) ipRate,"
                    strSql = strSql & " 'N' ipApproved,"
                    strSql = strSql & " '' IpSchemeCovered,"
                    strSql = strSql & "   (select sum(decode(Scheme.sc_CODE,null, PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100))) Rate"
                    strSql = strSql & "  from prodescription,COMMONPROCEDUREdetl  ,  schemeip scheme where "
                    strSql = strSql & "    COMMONPROCEDUREdetl.pd_code = prodescription.pd_code"
                    strSql = strSql & "   AND COMMONPROCEDUREdetl.pd_code            =Scheme.pd_code(+)"
                    strSql = strSql & "  AND Scheme.sc_CODE(+)                       =? and Scheme.rc_CODE(+)             =?"
                    AddParameter(sqlCommand, SchemeCode)
                    AddParameter(sqlCommand, RoomCode)
                    strSql = strSql & "  AND scheme.SCC_MHCODE(+)                    = ? "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    strSql = strSql & "  AND Scheme.SC_STATUS(+)                     ='Y' and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) PDNRATE,"
                    ' Fixed values fill the columns that have no template counterpart, keeping the
                    ' column count equal to the first select.
                    strSql = strSql & "   0 DRRank,'' clinicalproccode"
                    strSql = strSql & " ,'' REPORTTYPE, 0 duration, "
                    strSql = strSql & "  'Y' Template,COMMONPROCEDUREMAST.co_code CoCode,? SchemeCode,'N' ApprovalRequired,'N' Scheme,0 Rate,? RCCode "
                    AddParameter(sqlCommand, SchemeCode)
                    AddParameter(sqlCommand, RoomCode)
                    strSql = strSql & ", 'N' pgc_OrderChecklist,'N' pgc_checklistmandat,'N' testGroup "
                    ' Favourites mode takes only templates linked to this doctor. Department mode
                    ' takes templates of the doctor's speciality department that are not private
                    ' or are private to this doctor. Otherwise every active template is taken.
                    If bFavourites = True Then
                        strSql = strSql & " FROM COMMONPROCEDUREMAST,PROCDTEMPLATEDOCWISE "
                        strSql = strSql & " WHERE COC_STATUS='Y' and PROCDTEMPLATEDOCWISE.PDC_STATUS='Y'"
                        strSql = strSql & " AND PROCDTEMPLATEDOCWISE.do_code = ?"
                        AddParameter(sqlCommand, DoCode)
                        strSql = strSql & " AND COMMONPROCEDUREMAST.co_code = PROCDTEMPLATEDOCWISE.co_code "
                        strSql = strSql & " AND PROCDTEMPLATEDOCWISE.MH_CODE=?"
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                    ElseIf bFavourites = False And LoadDeptWisePrcd = True Then
                        strSql = strSql & " FROM COMMONPROCEDUREMAST,Commonproceduremast_Dept, "
                        strSql = strSql & "  doctor,"
                        strSql = strSql & "  speciality"
                        strSql = strSql & "    WHERE COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code(+)"
                        strSql = strSql & "   AND doctor.do_code = ?"
                        AddParameter(sqlCommand, DoCode)
                        strSql = strSql & "     AND speciality.sp_code(+) = doctor.sp_code"
                        strSql = strSql & "  AND COMMONPROCEDUREMAST.co_code = Commonproceduremast_Dept.co_code "
                        strSql = strSql & " AND Commonproceduremast_Dept.MH_CODE=? and (COMMONPROCEDUREMAST.COC_PRIVATEDOCODE is null or COMMONPROCEDUREMAST.COC_PRIVATEDOCODE=?)"
                        AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                        AddParameter(sqlCommand, DoCode)
                    Else
                        strSql = strSql & " FROM COMMONPROCEDUREMAST WHERE COC_STATUS='Y'"
                    End If

                    ' The template search uses only COC_DESC, with the same prefix or contains
                    ' rule and quote doubling as the procedure filter.
                    If sFilter.Length > 0 Then
                        If _FilterSearchType = "S" Then
                            strSql = strSql & "AND upper( COC_DESC) LIKE '" & sFilter.Replace("'", "''").ToUpper & "%' "
                        Else
                            strSql = strSql & "AND upper(COC_DESC) LIKE '%" & sFilter.Replace("'", "''").ToUpper & "%' "
                        End If
                    End If
                End If
            Else
                ' Without a DoCode there are no favourites or templates. The type is matched
                ' exactly ("ALL" keeps every type), and the filter is always applied.
                strSql = " SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode,  "
                strSql = strSql & " PDC_DESC Description,"
                strSql = strSql & "         'N' DefSelect,PDESC.CPT_CODE CPT,'N' favourite,   "
                ' With a scheme code, the scheme columns come from an outer-joined active SCHEMEIP
                ' row. Scheme is 'I' for insured and 'Y' otherwise, and Rate is the discounted IP
                ' rate, falling back to PDN_RATE when no row matched. Without a scheme code, fixed
                ' 'N' values and PDN_RATE are returned.
                If SchemeCode.Length > 0 Then
                    strSql = strSql & " ipscheme.sc_CODE SchemeCode, "
                    strSql = strSql & " nvl(ipscheme.SC_APPROVALREQ,'N') ApprovalRequired, "
                    strSql = strSql & " decode(ipscheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme, "
                    strSql = strSql & " decode(ipscheme.sc_CODE,null, PDESC.PDN_RATE ,ipscheme.SCN_IPRATE -((( ipscheme.SCN_DISCOUNTPER )*nvl(ipscheme.SCN_IPRATE,0))/100)) Rate,nvl(ipscheme.sc_status,'N') as SchemeStatus "
                Else
                    strSql = strSql & " '' SchemeCode, "
                    strSql = strSql & " 'N' ApprovalRequired, "
                    strSql = strSql & " 'N' Scheme,       "
                    strSql = strSql & " PDESC.PDN_RATE Rate,'N' as SchemeStatus "
                End If
                strSql = strSql & " ,PDESC.PDC_REPTYPE REPORTTYPE,nvl(PDN_REPEATDURATION,0) Duration "
                strSql = strSql & ", nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat "
                strSql = strSql & " ,(SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=PDESC.pd_code) testGroup "
                strSql = strSql & " FROM VW_PRODESCRIPTION PDESC,   PROGROUP PGRP,  "
                strSql = strSql & "  PROCATEGORY PCAT,  billcounter b"

                If SchemeCode.Length > 0 Then
                    strSql = strSql & "   , schemeip ipscheme  "
                End If
                strSql = strSql & "   WHERE     b.ou_code = PDESC.ou_code           "
                strSql = strSql & " AND PDESC.pg_code = PGRP.pg_Code  "
                strSql = strSql & " AND PGRP.pc_Code = PCAT.pc_Code  "
                If SchemeCode.Length > 0 Then
                    strSql = strSql & "     AND Pdesc.pd_code=ipscheme.pd_code(+)  "
                    ' Binds SchemeCode, then MHCode twice, in marker order. The NVL test lets a
                    ' null scc_MHCODE match.
                    strSql = strSql & "      AND ipscheme.sc_CODE(+)=? "
                    AddParameter(sqlCommand, SchemeCode)
                    strSql = strSql & "      AND NVL(ipscheme.scc_MHCODE(+),?)=?"
                    AddParameter(sqlCommand, MHCode)
                    AddParameter(sqlCommand, MHCode)
                    strSql = strSql & " AND nvl(ipscheme.sc_status(+),'N')='Y' "
                End If
                If PDCType <> "ALL" Then
                    strSql = strSql & " AND PDESC.CLINICALPROCCODE = ?  "
                    AddParameter(sqlCommand, PDCType)
                End If
                strSql = strSql & " AND pdc_status = 'Y'  "
                strSql = strSql & "  AND PDESC.PDC_REQINBILLSCRN = 'Y'  "
                ' An empty sFilter makes the pattern '%' or '%%', which matches any non-null
                ' concatenated text.
                If _FilterSearchType = "S" Then
                    strSql = strSql & "  AND upper(PDC_DESC || ' ' || CPT_CODE || ' ' ||  PDC_ALIAS) LIKE '" & sFilter.Replace("'", "''").ToUpper & "%'  "
                Else
                    strSql = strSql & "  AND upper(PDC_DESC || ' ' || CPT_CODE || ' ' ||  PDC_ALIAS) LIKE '%" & sFilter.Replace("'", "''").ToUpper & "%'  "
                End If
                If Not String.IsNullOrEmpty(MHCode.Trim) Then
                    strSql = strSql & " AND PDESC.MH_CODE=? "
                    AddParameter(sqlCommand, MHCode)
                End If
                ' This branch sorts by the plain description and has no template rows.
                strSql = strSql & "ORDER BY pdc_desc "

            End If
            sqlCommand.CommandText = strSql
            ' Runs once for whichever branch built the text. The reader is disposed before the
            ' connection is closed.
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the scheme pricing row for one procedure. It first tries the SCHEMEIP row for
    ''' scheme, procedure and room; if that gives no row or a null Rate, it tries the SCHEMEOP row
    ''' for scheme and procedure. Nothing means neither produced a Rate, or an error was logged.
    ''' </summary>
    Function GetSchemeRate(ByVal schemecode As String, ByVal roomcode As String, ByVal ProcCode As String, ByVal PDCRate As String, Optional ByVal Insured As Boolean = False) As DataTable

        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String
        Dim strInsureCoverType As String = ""
        Dim strIPDesc As String = ""
        Try
            strSql = ""
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            ' PDCRate is parsed and re-rendered with InvariantCulture, so the SQL literal always
            ' uses '.' as the decimal mark; '1250.5' stays 1250.5. Text that does not parse
            ' throws, which the Catch turns into Nothing.
            Dim sRate As String = Decimal.Parse(PDCRate, System.Globalization.NumberStyles.Float, System.Globalization.CultureInfo.InvariantCulture).ToString(System.Globalization.CultureInfo.InvariantCulture)
            strSql = "SELECT "
            If schemecode.Length > 0 Then
                strSql = strSql & "     sc_CODE SchemeCode,"
                strSql = strSql & "      nvl(SC_APPROVALREQ,'N') ApprovalRequired,"
                ' Scheme is 'I' for insured callers and 'Y' otherwise. IIf evaluates both
                ' arguments, which are plain literals here.
                strSql = strSql & "      decode(sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                ' Rate is the IP rate less its percentage discount. Example: SCN_IPRATE 800 with
                ' SCN_DISCOUNTPER 25 gives 800 - (25 * 800) / 100 = 600.
                strSql = strSql & "      decode(sc_CODE,null, " & sRate & " ,SCN_IPRATE -((( SCN_DISCOUNTPER )*nvl(SCN_IPRATE,0))/100)) Rate "
            Else
                strSql = strSql & "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme," & sRate & " Rate "
            End If
            ' With an empty schemecode, the bound NULL makes SC_CODE = ? match no row in either
            ' table, so the result is Nothing.
            strSql = strSql & " FROM SCHEMEIP WHERE SC_CODE=? AND PD_CODE=? and RC_CODE=?"
            AddParameter(sqlCommand, schemecode)
            AddParameter(sqlCommand, ProcCode)
            AddParameter(sqlCommand, roomcode)
            sqlCommand.CommandText = strSql
            Using strreader As OleDbDataReader = sqlCommand.ExecuteReader
                dtTable.Load(strreader)
            End Using
            ' A row with a null Rate is treated like no row, so the OP table is tried next.
            If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                If Not IsDBNull(dtTable.Rows(0)("Rate")) Then
                    Return dtTable
                End If
            End If

            sqlCommand.Parameters.Clear()
            strSql = ""
            strSql = "SELECT "
            If schemecode.Length > 0 Then
                strSql = strSql & "     sc_CODE SchemeCode,"
                strSql = strSql & "      nvl(SC_APPROVALREQ,'N') ApprovalRequired,"
                strSql = strSql & "      decode(sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                ' The OP fallback uses SCN_OPRATE with the same percentage formula and does not
                ' filter by room.
                strSql = strSql & "      decode(sc_CODE,null, " & sRate & " ,SCN_OPRATE -((( SCN_DISCOUNTPER )*nvl(SCN_OPRATE,0))/100)) Rate "
            Else
                strSql = strSql & "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme," & sRate & " Rate "
            End If
            strSql = strSql & " FROM SCHEMEOP WHERE SC_CODE=? AND PD_CODE=?"
            AddParameter(sqlCommand, schemecode)
            AddParameter(sqlCommand, ProcCode)
            sqlCommand.CommandText = strSql
            ' Clear removes the rows but keeps the columns from the first load, and the second
            ' load fills the same column names.
            dtTable.Clear()
            Using reader As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(reader)
            End Using
            If dtTable IsNot Nothing AndAlso dtTable.Rows.Count > 0 Then
                If Not IsDBNull(dtTable.Rows(0)("Rate")) Then
                    Return dtTable
                End If
            End If

            Return Nothing
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the billing mark of one requested item: MARK from the first matching PATPROCDREQ
    ''' row, else INS_MARK from the first INSPROCREQ row, else an empty string. It returns Nothing
    ''' after a logged error. Matching is by PrSlno when given and otherwise by the exact request
    ''' time; ItemSlno above 0 also restricts the match to that item number.
    ''' </summary>
    Public Function CheckItemBilling(ByVal pdcode As String, ByVal visitdate As String, ByRef DocCode As String, ByVal PatientNo As String, Optional ByVal PrSlno As String = "", Optional ByVal ItemSlno As Integer = 0) As String
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim Datable As New Data.DataTable
        Dim _funlib As New ClassDbFunctions
        Dim dtVisitDate As DateTime
        Dim _Marked As String = ""
        Dim strSql As String = ""

        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser
            sqlCommand.Connection = sqlConnection
            ' visitdate is parsed from the 12-hour form 'dd/MM/yyyy hh:mm:ss tt'. If it is empty
            ' and no PrSlno is given, dtVisitDate stays DateTime.MinValue, and the date match
            ' finds only rows at that instant.
            If visitdate <> "" Then
                _funlib.ConvertToDate(visitdate, dtVisitDate, "dd/MM/yyyy hh:mm:ss tt")
            End If
            Dim dtReqItems As New Data.DataTable

            _Marked = ""

            strSql = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
            strSql = strSql & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
            strSql = strSql & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE From PATPROCDREQMST,PATPROCDREQDET  "
            strSql = strSql & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
            strSql = strSql & " and PATPROCDREQMST.PT_NO=? "
            AddParameter(sqlCommand, PatientNo)
            strSql = strSql & " and PATPROCDREQDET.PD_CODE=?"
            AddParameter(sqlCommand, pdcode)
            ' ItemSlno is an Integer, so embedding it yields digits only; the quotes make it a
            ' text literal in the comparison.
            If ItemSlno > 0 Then
                strSql = strSql & " and PATPROCDREQDET.PRN_ITEMSLNO='" & ItemSlno & "' "
            End If
            If PrSlno <> "" Then
                strSql = strSql & " and PATPROCDREQMST.PR_SLNO=? "
                AddParameter(sqlCommand, PrSlno)
            Else
                ' This is an exact-second match using 24-hour 'HH' against 'hh24', so the parsed
                ' 12-hour time must be right to the second.
                strSql = strSql & " and PATPROCDREQMST.PRD_DATE = TO_DATE('" & dtVisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') "
            End If
            sqlCommand.CommandText = strSql


            Using dr1 As OleDbDataReader = sqlCommand.ExecuteReader()
                dtReqItems.Load(dr1)
            End Using

            If (Not dtReqItems Is Nothing) AndAlso dtReqItems.Rows.Count > 0 Then
                _Marked = dtReqItems.Rows(0)("MARK")
            Else

                sqlCommand.Parameters.Clear()
                strSql = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N'),"
                strSql = strSql & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                strSql = strSql & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                strSql = strSql & "  INSPROCREQDETL.PD_CODE"
                strSql = strSql & "   FROM INSPROCREQMST, INSPROCREQDETL"
                strSql = strSql & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                strSql = strSql & "  AND INSPROCREQMST.PT_NO = ?"
                AddParameter(sqlCommand, PatientNo)
                strSql = strSql & "    AND INSPROCREQDETL.PD_CODE = ?"
                AddParameter(sqlCommand, pdcode)
                If ItemSlno > 0 Then
                    strSql = strSql & " and INSPROCREQDETL.PRN_ITEMSLNO='" & ItemSlno & "' "
                End If
                ' In the INSPROCREQ fallback, PrSlno is compared with INC_SLNO, the serial column
                ' of that table.
                If PrSlno <> "" Then
                    strSql = strSql & " AND INSPROCREQMST.INC_SLNO=?"
                    AddParameter(sqlCommand, PrSlno)
                Else
                    strSql = strSql & "   AND INSPROCREQMST.INS_DATE =  TO_DATE('" & dtVisitDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"
                End If

                sqlCommand.CommandText = strSql
                Using dr2 As OleDbDataReader = sqlCommand.ExecuteReader()
                    If dr2.Read Then
                        _Marked = dr2.GetValue(1)
                    End If
                End Using
            End If

            Return _Marked

        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the procedures of one template (TemplateCode) for the session HoCode, with the same
    ''' scheme and room rate columns as GetItems. The query is built only when DoCode is non-empty.
    ''' Otherwise the command text stays empty, execution throws, and the logged result is Nothing.
    ''' </summary>
    Function GetTemplateItems(ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal TemplateCode As String = "", Optional ByVal MHCode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = "", PDCType As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            PDCType = GetInvestTypeString(InvType)
            If DoCode.Length > 0 Then
                strSql = "SELECT a.PDCode, a.Description, a.Alias, a.COUCODE, a.ProcRate, a.Outlet,a.PROCNAME,"
                strSql = strSql & "  a.OutletCode,  a.CPT,a.REPORTTYPE,a.pgc_OrderChecklist,a.pgc_checklistmandat,"
                strSql = strSql & " (SELECT (nvl(SCN_IPRATE,0) - ( ( nvl(SCN_DISCOUNTPER,0) * NVL (SCN_IPRATE, 0)) / 100)) "
                ' These scheme subqueries require SCC_MHCODE to equal the procedure's own MH_CODE,
                ' so each binds only SchemeCode and RoomCode.
                strSql = strSql & " FROM(schemeip) WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode  and SCC_MHCODE=a.mh_code)iprate,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & " (SELECT NVL (SC_APPROVALREQ, 'N')FROM(schemeip) WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode  and SCC_MHCODE=a.mh_code)ipApproved,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & " (SELECT pd_code   FROM(schemeip)WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode  and SCC_MHCODE=a.mh_code) IpSchemeCovered,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & "    (Select (nvl(PDN_AMOUNT, 0)-(NVL(PDN_DISCAMOUNT,0)))"
                ' PDNRATE binds RoomCode, MHCode and MHCode. The room row must belong to the
                ' procedure's hospital and also pass the NVL test against MHCode.
                strSql = strSql & " FROM(PRDESCDETL) WHERE RC_CODE = ?  AND PD_CODE= a.pdcode  and PDC_MHCODE=a.mh_code AND nvl(PDC_MHCODE,?)=?) PDNRATE"
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)
                strSql = strSql & " from "
                strSql = strSql & " (SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias,"
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',decode(PDESC.pdc_cptdesc,Null,PDESC.PDC_DESC,PDESC.pdc_cptdesc),PDESC.PDC_DESC) Description,"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))

                Else
                    strSql = strSql & " PDESC.PDC_DESC Description,"
                End If
                strSql = strSql & " PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, "
                strSql = strSql & " b.ou_code OutletCode,PDESC.CLINICALPROCCODE PROCNAME, "
                strSql = strSql & " PDESC.CPT_CODE CPT,PDESC.PDC_REPTYPE REPORTTYPE,PDESC.MH_CODE, "
                strSql = strSql & " nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat "
                strSql = strSql & " FROM VW_PRODESCRIPTION PDESC,billcounter b,PROGROUP PGRP    "
                strSql = strSql & " WHERE     b.ou_code = PDESC.ou_code "
                strSql = strSql & " AND pdc_status = 'Y' "
                strSql = strSql & " AND PDESC.PDC_REQINBILLSCRN = 'Y' "
                strSql = strSql & " AND PDESC.pg_code = PGRP.pg_Code "
                ' Keeps only procedures that appear in the template's detail list.
                strSql = strSql & "  AND PDESC.pd_code in   (select commonproceduredetl. pd_code from commonproceduremast ,"
                strSql = strSql & "commonproceduredetl where commonproceduremast.co_code=commonproceduredetl.co_code "
                strSql = strSql & "    and COMMONPROCEDUREMAST.co_code =?  )"
                AddParameter(sqlCommand, TemplateCode)
                strSql = strSql & "    and PDESC.mh_code =?"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                ' Sorts by the displayed description inside view a. DoCode is non-empty in this
                ' branch, so the DECODE form is the one built, binding DoCode and HOCODE last.
                If DoCode <> Nothing Then
                    strSql = strSql & "  ORDER BY DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',PDESC.pdc_cptdesc,PDESC.PDC_DESC))a"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & " ORDER BY pdc_desc)a"
                End If
            End If
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the procedures of one template, with per-item rates, for the session HoCode. RcCode
    ''' picks the pricing source: with a room code, SCHEMEIP rates for scheme and room; without one,
    ''' SCHEMEOP rates for the scheme alone. Each row carries pd_code, the template description
    ''' COC_DESC, oprate, pdn_rate, SchemeRate and Description.
    ''' </summary>
    Function GetTemplateProcedures(ByVal TemplateCode As String, Optional ByVal DoCode As String = "", Optional ByVal schemeCode As String = "", Optional ByVal RcCode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = "", PDCType As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            If RcCode <> "" Then
                strSql = "select PDESC.pd_code,COMMONPROCEDUREMAST.COC_DESC, "
                ' oprate is the discounted scheme IP rate where the scheme row has a code,
                ' otherwise the procedure's PDN_RATE; status is not checked here. It binds
                ' SchemeCode, RcCode and HoCode.
                strSql = strSql & "   (select decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100)) Rate"
                strSql = strSql & "  from  schemeip scheme where "
                strSql = strSql & "  commonproceduredetl.pd_code            =Scheme.pd_code(+)"
                strSql = strSql & "  AND Scheme.sc_CODE(+)  =? AND Scheme.Rc_CODE(+)=? "
                AddParameter(sqlCommand, schemeCode)
                AddParameter(sqlCommand, RcCode)
                strSql = strSql & "  AND scheme.SCC_MHCODE(+)                    = ? "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                strSql = strSql & "  ) oprate,"
                strSql = strSql & " PDESC.pdn_rate ,"
                ' SchemeRate is the discounted IP rate, taken only from an active ('Y') scheme row
                ' for this room; with no such row it is null.
                strSql = strSql & "   (select Scheme.SCN_IPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_IPRATE,0))/100) Rate"
                strSql = strSql & "  from  schemeip scheme where "
                strSql = strSql & "  commonproceduredetl.pd_code            =Scheme.pd_code"
                strSql = strSql & "  AND Scheme.sc_CODE  =? AND Scheme.Rc_CODE=? "
                AddParameter(sqlCommand, schemeCode)
                AddParameter(sqlCommand, RcCode)
                strSql = strSql & "  AND scheme.SCC_MHCODE                   = ? "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                strSql = strSql & "  AND Scheme.SC_STATUS                     ='Y' ) SchemeRate,"

                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',decode(PDESC.pdc_cptdesc,null,PDESC.PDC_DESC,PDESC.pdc_cptdesc),PDESC.PDC_DESC) Description"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & "     PDESC.PDC_DESC Description"
                End If
                strSql = strSql & " from VW_PRODESCRIPTION PDESC,commonproceduremast,commonproceduredetl where"
                strSql = strSql & "   commonproceduremast.co_code=commonproceduredetl.co_code "
                strSql = strSql & "  and commonproceduredetl.pd_code=PDESC.pd_code  "
                strSql = strSql & "   and COMMONPROCEDUREMAST.co_code =? "
                AddParameter(sqlCommand, TemplateCode)
                strSql = strSql & " AND PDESC.MH_CODE=?"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                ' Sorts by description. With DoCode, the DECODE picks pdc_cptdesc or PDC_DESC from
                ' the doctor's setting, binding DoCode and HOCODE after TemplateCode and HoCode.
                strSql = strSql & " order by "
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',PDESC.pdc_cptdesc,PDESC.PDC_DESC) "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & "     PDESC.PDC_DESC "
                End If
            Else
                strSql = "select PDESC.pd_code,COMMONPROCEDUREMAST.COC_DESC, "
                ' OP-path oprate is PDN_RATE when the scheme row has no code. For an active scheme
                ' it is the OP rate less its percentage, and for an inactive one the raw OP rate
                ' (null as 0). An empty result falls back to PDN_RATE through the outer nvl.
                ' Example: SCN_OPRATE 500 at 20% gives 400 when active and 500 when not.
                strSql = strSql & "   nvl((select decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,decode(Scheme.SC_STATUS,'Y',Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100),nvl(Scheme.SCN_OPRATE,0))) Rate"
                strSql = strSql & "  from  schemeop scheme where "
                strSql = strSql & "  commonproceduredetl.pd_code            =Scheme.pd_code(+)"
                strSql = strSql & "  AND Scheme.sc_CODE(+)                       =? "
                AddParameter(sqlCommand, schemeCode)
                strSql = strSql & "  AND scheme.SCC_MHCODE(+)                    = ? "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                strSql = strSql & "  ),PDESC.pdn_rate) oprate,"
                strSql = strSql & " PDESC.pdn_rate ,"
                ' OP SchemeRate is the discounted OP rate from an active scheme row, 0 when that
                ' rate is null, and null when no such row exists.
                strSql = strSql & "  (SELECT nvl(Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*NVL(Scheme.SCN_OPRATE,0))/100),0) SchemeRate"
                strSql = strSql & "  FROM schemeop scheme"
                strSql = strSql & "  WHERE(commonproceduredetl.pd_code = Scheme.pd_code)"
                strSql = strSql & "  AND Scheme.sc_CODE             =?"
                AddParameter(sqlCommand, schemeCode)
                strSql = strSql & "  AND scheme.SCC_MHCODE          = ? "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                strSql = strSql & "  AND Scheme.SC_STATUS           ='Y'"
                strSql = strSql & "  ) SchemeRate,"
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',decode(PDESC.pdc_cptdesc,null,PDESC.PDC_DESC,PDESC.pdc_cptdesc),PDESC.PDC_DESC) Description"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & "     PDESC.PDC_DESC Description"
                End If
                strSql = strSql & " from VW_PRODESCRIPTION PDESC,commonproceduremast,commonproceduredetl where"
                strSql = strSql & "   commonproceduremast.co_code=commonproceduredetl.co_code "
                strSql = strSql & "  and commonproceduredetl.pd_code=PDESC.pd_code  "
                strSql = strSql & "   and COMMONPROCEDUREMAST.co_code =? "
                AddParameter(sqlCommand, TemplateCode)
                strSql = strSql & " AND PDESC.MH_CODE=?"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HoCode"))
                strSql = strSql & " order by "
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',PDESC.pdc_cptdesc,PDESC.PDC_DESC) "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & "     PDESC.PDC_DESC "
                End If
            End If
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the free-text other-investigation entries (INVGST) of all consultations for one
    ''' admission number and patient, skipping null entries, newest OPN_KEY first.
    ''' </summary>
    Function GetAllOtherInvestigations(ByVal IPNo As String, ByVal PatientNo As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            strSql = " SELECT INVGST FROM " & sClinicalUser & " IPPATIENTCONSULT "
            strSql = strSql & " WHERE VSC_SLNO=? AND PT_NO=?"
            AddParameter(sqlCommand, IPNo)
            AddParameter(sqlCommand, PatientNo)
            strSql = strSql & " AND INVGST IS NOT NULL"
            strSql = strSql & " ORDER BY OPN_KEY DESC"
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Verbal-order counterpart of LoadIpInvestigations. It reads IPPATIENTINVGST_VERBALORDER for
    ''' one verbal order serial (Voslno) and admission, and reshapes the rows into a fixed-column
    ''' table. It fills ApprovalStatus, Billed, Priority and PRSlno from request rows keyed by
    ''' VON_SLNO. Errors are logged and rethrown wrapped.
    ''' </summary>
    Public Function LoadInvestigationsForVerbalOrder(ByVal Voslno As String, ByVal IpNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable, dtTable1 As New DataTable, dtTable2 As New DataTable
        Dim _funlib As New ClassDbFunctions
        Dim strSql = ""

        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection
            strSql = "SELECT  G.PT_NO, G.PDC_DESC, G.OU_CODE, G.RATE,"
            strSql = strSql & " G.VSD_DATE, G.DO_CODE, G.PD_CODE, G.OUCODE1, G.SC_CODE,"
            strSql = strSql & " G.INS_SLNO, G.VSN_ORDER, G.CPT_CODE, G.REMARKS,"
            strSql = strSql & " G.SC_APPROVALREQ, G.PGC_DESC, "
            strSql = strSql & " G.PROCNAME,G.TYPE,G.ISFUTUREREQUEST,G.futuredate,G.RequestedDate,G.PriorityChk,G.UserCode,"
            strSql = strSql & " G.USC_NAME, G.DOC_NAME,G.pdc_cptdesc,G.REPORTTYPE,G.PRIORITY,"
            strSql = strSql & "  (SELECT DECODE (H.PD_CODE, NULL, 'N', 'Y') FROM SCHEMEIP H"
            ' IPCovered here matches SCHEMEIP on procedure, scheme and room without a hospital
            ' code, so no parameter precedes the inner view's markers.
            strSql = strSql & " WHERE G.PD_CODE = H.PD_CODE AND H.SC_CODE(+) = G.SC_CODE AND H.RC_CODE=G.RC_CODE) IPCovered "
            strSql = strSql & " FROM (SELECT A.VON_SLNO,"
            strSql = strSql & "         A.PT_NO, "
            If DoCode <> Nothing Then
                strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParameter(sqlCommand, DoCode)
                strSql = strSql & "    AND PHC_MHCODE   =?" _
                & "),'Y',B.pdc_cptdesc,B.PDC_DESC) PDC_DESC,"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
            Else
                strSql = strSql & " B.PDC_DESC,"
            End If
            strSql = strSql & "         A.OU_CODE, "
            strSql = strSql & "         A.RATE, "
            strSql = strSql & "         to_char(A.VSD_DATE,'dd/mm/yyyy hh:mi:ss AM') VSD_DATE, "
            strSql = strSql & "         A.DO_CODE, "
            strSql = strSql & "         A.PD_CODE, "
            strSql = strSql & "         A.OUCODE1, "
            strSql = strSql & "         A.RC_CODE, "
            strSql = strSql & " A.SC_CODE,A.INS_SLNO,"
            strSql = strSql & " A.VSN_ORDER,   B.CPT_CODE,A.REMARKS,"
            strSql = strSql & " NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ,"
            strSql = strSql & "        C.PGC_DESC,  DECODE (A.PROCNAME,'LAB', 1,  'RADIOLOGY', 2, 'TREATMENT', 4,    'PROCEDURE', 3)   TYPE,A.PROCNAME,"
            strSql = strSql & " decode(nvl(to_char(A.FUTURE_DATE,'dd/mm/yyyy'),'N'),'N','false','true') ISFUTUREREQUEST,to_char(A.FUTURE_DATE,'dd/MM/yyyy') futuredate,"
            strSql = strSql & " to_char(A.VSD_DATE,'dd/MM/yyyy') RequestedDate,"
            strSql = strSql & "  nvl(A.IPC_PRIORITY,'L') as PriorityChk , "
            strSql = strSql & " A.US_CODE as UserCode,"
            ' User and doctor names are returned as empty constants; this query does not join the
            ' user or doctor tables.
            strSql = strSql & " '' USC_NAME,"
            strSql = strSql & " '' DOC_NAME ,nvl(A.IPC_PRIORITY,'L') PRIORITY,B.pdc_cptdesc "
            strSql = strSql & " ,B.PDC_REPTYPE REPORTTYPE "
            strSql = strSql & "    FROM IPPATIENTINVGST_VERBALORDER A, "
            strSql = strSql & "         PRODESCRIPTION B, "
            strSql = strSql & "         PROGROUP C, "
            strSql = strSql & "         PROCATEGORY D "
            strSql = strSql & "   WHERE     A.PD_CODE = B.PD_CODE "
            strSql = strSql & "         AND B.PG_CODE = C.pg_code "
            strSql = strSql & "         AND C.PC_CODE = D.PC_CODE "
            ' IpNo is required. The IP_NO and VON_SLNO filters and the closing of view G are added
            ' only here; without them the statement is incomplete and the method throws.
            If IpNo <> Nothing Then
                strSql = strSql & " AND A.IP_NO=?   "
                AddParameter(sqlCommand, IpNo)
                strSql = strSql & " AND A.VON_SLNO=? order by A.VSD_DATE desc)G"
                AddParameter(sqlCommand, Voslno)

            End If


            sqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(dr)
            End Using
            ' This output schema differs from LoadIpInvestigations: it has no DocName, UserName,
            ' IpNo or checklist columns.
            dtTable1.Columns.Add("PdCode")
            dtTable1.Columns.Add("Description")
            dtTable1.Columns.Add("CPT")
            dtTable1.Columns.Add("Rate", GetType(Double))
            dtTable1.Columns.Add("Reqdate")
            dtTable1.Columns.Add("Remarks")
            dtTable1.Columns.Add("Scheme")
            dtTable1.Columns.Add("ApprovalRequired")
            dtTable1.Columns.Add("OutletCode")
            dtTable1.Columns.Add("ApprovalStatus")
            dtTable1.Columns.Add("Billed")
            dtTable1.Columns.Add("Group")
            dtTable1.Columns.Add("Type")
            dtTable1.Columns.Add("Priority")
            dtTable1.Columns.Add("PROCD_PRIORITY")
            dtTable1.Columns.Add("ItemSlno")
            dtTable1.Columns.Add("PROCNAME")
            dtTable1.Columns.Add("LabStatus")
            dtTable1.Columns.Add("IsFutureRequest")
            dtTable1.Columns.Add("FutureDate")
            dtTable1.Columns.Add("RequestedDate")
            dtTable1.Columns.Add("PRSlno")
            dtTable1.Columns.Add("UserCode")
            dtTable1.Columns.Add("REPORTTYPE")
            Dim itemSl As Integer = 1
            Dim count As Integer = 0
            Dim dtBilled As New DataTable
            dtBilled.Columns.Add("Billed")
            dtBilled.Columns.Add("Priority")
            dtBilled.Columns.Add("PD_CODE")
            For Each dr As DataRow In dtTable.Rows
                Dim drNew As DataRow = dtTable1.NewRow()
                drNew("PdCode") = dr("PD_CODE")
                drNew("Description") = dr("PDC_DESC")
                drNew("CPT") = dr("CPT_CODE")
                drNew("Rate") = dr("Rate")
                drNew("ReqDate") = dr("VSD_DATE")
                drNew("ApprovalRequired") = dr("SC_APPROVALREQ")
                drNew("OutletCode") = dr("OUCODE1")
                drNew("Remarks") = dr("REMARKS")
                drNew("Group") = dr("PGC_DESC")
                drNew("Type") = dr("Type")
                drNew("PROCNAME") = dr("PROCNAME")
                drNew("Reqdate") = dr("VSD_DATE")
                ' PriorityChk (IPC_PRIORITY, 'L' when null) goes to PROCD_PRIORITY. Unlike
                ' LoadIpInvestigations, Priority gets no 'L' default, so it stays DBNull when no
                ' lookup matches.
                drNew("PROCD_PRIORITY") = dr("PriorityChk")
                drNew("ItemSlno") = itemSl
                drNew("Billed") = "N"
                drNew("LabStatus") = "N"
                drNew("REPORTTYPE") = dr("REPORTTYPE")
                drNew("UserCode") = dr("UserCode")
                ' Same Scheme rule as LoadIpInvestigations: 'I' only when covered, and DBNull when
                ' INS_SLNO and SC_CODE are both set but IPCovered is not 'Y'.
                If Not IsDBNull(dr("INS_SLNO")) And Not IsDBNull(dr("SC_CODE")) Then
                    If Not IsDBNull(dr("IPCovered")) AndAlso dr("IPCovered") = "Y" Then
                        drNew("Scheme") = "I"
                    End If
                ElseIf Not IsDBNull(dr("SC_CODE")) Then
                    drNew("Scheme") = "Y"
                Else
                    drNew("Scheme") = "N"
                End If
                Dim dtFrom As DateTime
                If (Not dr("VSD_DATE") Is Nothing) Then
                    _funlib.ConvertToDate(dr("VSD_DATE"), dtFrom, "dd/MM/yyyy hh:mm:ss tt")
                End If
                drNew("IsFutureRequest") = dr("ISFUTUREREQUEST")
                drNew("FutureDate") = dr("futuredate")
                If drNew("IsFutureRequest") = "true" Then
                    drNew("RequestedDate") = dr("RequestedDate")
                Else
                    drNew("RequestedDate") = ""
                End If
                ' The approval lookup matches by verbal order serial, patient and procedure, with
                ' no date. The last returned row sets ApprovalStatus and Priority; PRSlno is not
                ' taken from it.
                sqlCommand.Parameters.Clear()
                strSql = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY from INSPROCREQMST,INSPROCREQDETL  "
                strSql = strSql & " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.VON_SLNO=? and INSPROCREQMST.PT_NO=? and INSPROCREQDETL.PD_CODE=?"
                AddParameter(sqlCommand, Voslno)
                AddParameter(sqlCommand, dr("PT_NO"))
                AddParameter(sqlCommand, dr("PD_CODE"))

                sqlCommand.CommandText = strSql

                Using dr2 As OleDbDataReader = sqlCommand.ExecuteReader()
                    While dr2.Read

                        If Not dr2.IsDBNull(1) Then
                            If dr2.GetValue(1) = "Y" Then
                                drNew("ApprovalStatus") = "Approved"
                            ElseIf dr2.GetValue(1) = "R" Then
                                drNew("ApprovalStatus") = "Rejected"
                            Else
                                drNew("ApprovalStatus") = "NotApproved"
                            End If
                        End If
                        drNew("Priority") = dr2.GetValue(4)
                    End While
                End Using
                Dim dtReqItems As New DataTable

                sqlCommand.Parameters.Clear()
                ' The billing lookup matches by verbal order serial, patient, procedure and
                ' DO_CODE. The first row supplies Billed, Priority and PRSlno.
                strSql = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
                strSql = strSql & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
                strSql = strSql & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE From PATPROCDREQMST,PATPROCDREQDET  "
                strSql = strSql & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
                strSql = strSql & " and PATPROCDREQMST.VON_SLNO=?  and PATPROCDREQMST.PT_NO=? "
                AddParameter(sqlCommand, Voslno)
                AddParameter(sqlCommand, dr("PT_NO"))
                strSql = strSql & " and PATPROCDREQDET.PD_CODE=?"
                AddParameter(sqlCommand, dr("PD_CODE"))
                strSql = strSql & " and DO_CODE=? "
                AddParameter(sqlCommand, dr("DO_CODE"))

                sqlCommand.CommandText = strSql
                Using dr1 As OleDbDataReader = sqlCommand.ExecuteReader()
                    dtReqItems.Load(dr1)
                End Using


                If (Not dtReqItems Is Nothing) AndAlso dtReqItems.Rows.Count > 0 Then
                    drNew("Billed") = dtReqItems.Rows(0)("MARK")
                    drNew("Priority") = dtReqItems.Rows(0)("Priority")
                    drNew("PRSlno") = dtReqItems.Rows(0)("pr_slno")
                Else

                    ' Falls back to INSPROCREQ by verbal order serial, patient, procedure and
                    ' doctor, with INS_DATE equal to the request time to the second. dtFrom comes
                    ' from the 12-hour VSD_DATE text.
                    sqlCommand.Parameters.Clear()
                    strSql = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N'),"
                    strSql = strSql & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                    strSql = strSql & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                    strSql = strSql & "  INSPROCREQDETL.PD_CODE"
                    strSql = strSql & "   FROM INSPROCREQMST, INSPROCREQDETL"
                    strSql = strSql & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                    strSql = strSql & "  AND INSPROCREQMST.VON_SLNO=? AND INSPROCREQMST.PT_NO = ?"
                    AddParameter(sqlCommand, Voslno)
                    AddParameter(sqlCommand, dr("PT_NO"))
                    strSql = strSql & "    AND INSPROCREQDETL.PD_CODE = ?"
                    AddParameter(sqlCommand, dr("PD_CODE"))
                    strSql = strSql & "          AND INSPROCREQMST.DO_CODE = ? "
                    AddParameter(sqlCommand, dr("DO_CODE"))
                    strSql = strSql & "    AND INSPROCREQMST.INS_DATE ="
                    strSql = strSql & "    TO_DATE('" & dtFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss')"

                    sqlCommand.CommandText = strSql
                    Using dr2 As OleDbDataReader = sqlCommand.ExecuteReader()
                        If dr2.Read Then
                            drNew("Billed") = dr2.GetValue(1)
                            drNew("Priority") = dr2.GetValue(2)
                            drNew("PRSlno") = dr2.GetValue(0)
                        End If
                    End Using
                End If

                dtTable1.Rows.Add(drNew)
                dtTable1.AcceptChanges()
                itemSl += 1
            Next
            sqlConnection.Close()
            Return dtTable1
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Throw New Exception("Failed to Load Investigations", oEx)
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the latest checked results for a procedure together with its PDN_REPEATDURATION.
    ''' Checked lab results come first, newest TSD_CHECKDATE first; only when none exist does it
    ''' return checked scan results, newest SCAN_DATE first. BillDate is the check time as 12-hour
    ''' text.
    ''' </summary>
    Public Function CheckRepeatDurationofItem(ByVal PdCode As String, ByVal PatientNo As String, Optional ByVal DoCode As String = "") As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim _funlib As New ClassDbFunctions
        Dim strSql = ""
        Dim bDone As Boolean = False
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            strSql = " SELECT to_char( TSD_CHECKDATE ,'dd/MM/yyyy hh:mi:ss AM') BillDate , PDN_REPEATDURATION, "
            If DoCode.Length > 0 Then
                strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                AddParameter(sqlCommand, DoCode)
                strSql = strSql & "    AND PHC_MHCODE   =?" _
                    & "),'Y',pdc_cptdesc,PDC_DESC) PDC_DESC "
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
            Else
                strSql = strSql & " PDC_DESC "
            End If
            strSql = strSql & "  FROM testresult, PRODESCRIPTION"
            strSql = strSql & "  WHERE pt_no = ?"
            AddParameter(sqlCommand, PatientNo)
            ' Although the OR admits sub-code matches, the join on testresult.pd_code and the
            ' final PRODESCRIPTION.pd_code = ? leave only rows whose own pd_code equals PdCode.
            ' PdCode is bound four times.
            strSql = strSql & " and (testresult.pd_code=? or  tsc_main_pdcodesub=? or testresult.tsc_pdcodesub =?)"
            AddParameter(sqlCommand, PdCode)
            AddParameter(sqlCommand, PdCode)
            AddParameter(sqlCommand, PdCode)
            strSql = strSql & " and  nvl(testresult.tsc_checked,'N')='Y'"
            strSql = strSql & " and testresult.pd_code=prodescription.pd_code"
            strSql = strSql & " and PRODESCRIPTION.pd_code=? order by TSD_CHECKDATE desc"
            AddParameter(sqlCommand, PdCode)
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
                sdr.Close()
            End Using
            ' The scan query loads into the same table. Its column names (BillDate,
            ' PDN_REPEATDURATION, PDC_DESC) match the first query's, so its rows fill the existing
            ' columns.
            If dtTable.Rows.Count = 0 Then
                sqlCommand.Parameters.Clear()
                strSql = "select to_char( SCAN_CHECKEDDATE  ,'dd/MM/yyyy hh:mi:ss AM') BillDate,PDN_REPEATDURATION,"
                If DoCode.Length > 0 Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)
                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',pdc_cptdesc,PDC_DESC) PDC_DESC"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & " PDC_DESC "
                End If
                strSql = strSql & " from scanresult,PRODESCRIPTION where pt_no=?"
                AddParameter(sqlCommand, PatientNo)
                strSql = strSql & " and scanresult.pd_code=?"
                AddParameter(sqlCommand, PdCode)
                strSql = strSql & " and nvl(SCAN_CHECKED,'N')='Y'"
                strSql = strSql & " AND PRODESCRIPTION.pd_code = scanresult.pd_code ORDER BY SCAN_DATE DESC"
                sqlCommand.CommandText = strSql
                Using srdr As OleDbDataReader = sqlCommand.ExecuteReader()
                    dtTable.Load(srdr)
                    srdr.Close()
                End Using
            End If
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns request rows for a procedure during an admission. It reads PATPROCDREQ rows dated
    ''' from the admission day up to today, or, when there are none, INSPROCREQ rows from the
    ''' admission day on with no upper bound. MARK holds the billing mark in both cases. The table
    ''' is empty when neither source has rows, and Nothing after a logged error.
    ''' </summary>
    Public Function CheckItemBilled(ByVal PdCode As String, ByVal PatientNo As String, ByVal IPNo As String) As DataTable
        Dim AppSettings As New AppSettings()
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim _funlib As New ClassDbFunctions
        Dim strSql As String = ""
        Dim bDone As Boolean = False
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            Dim dtReqItems As New DataTable


            strSql = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
            strSql = strSql & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
            strSql = strSql & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE, "
            strSql = strSql & " to_char( PATPROCDREQMST.PRD_DATE,'dd/MM/yyyy hh:mi:ss AM') REQDATE"
            strSql = strSql & " From PATPROCDREQMST,PATPROCDREQDET  "
            strSql = strSql & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
            strSql = strSql & " and PATPROCDREQMST.PT_NO=? "
            AddParameter(sqlCommand, PatientNo)
            strSql = strSql & " and PATPROCDREQDET.PD_CODE=?"
            AddParameter(sqlCommand, PdCode)
            ' Both day bounds use trunc, so any time on the admission day or on today counts.
            strSql = strSql & " and trunc(PATPROCDREQMST.PRD_DATE)>=(select trunc(ipd_date) from   ipadmiss where ip_no=?)"
            AddParameter(sqlCommand, IPNo)
            strSql = strSql & "  and TRUNC (PATPROCDREQMST.PRD_DATE) <=(SELECT TRUNC (sysdate) from dual)"
            sqlCommand.CommandText = strSql

            Using dr1 As OleDbDataReader = sqlCommand.ExecuteReader()
                dtReqItems.Load(dr1)
            End Using
            If (dtReqItems Is Nothing) Or dtReqItems.Rows.Count = 0 Then
                sqlCommand.Parameters.Clear()
                strSql = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N') MARK,"
                strSql = strSql & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                strSql = strSql & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                ' REQDATE here is the raw INS_DATE rather than formatted text as in the first
                ' query. Both loads go into the same table, matched by column name.
                strSql = strSql & "  INSPROCREQDETL.PD_CODE,INSPROCREQMST.INS_DATE REQDATE"
                strSql = strSql & "   FROM INSPROCREQMST, INSPROCREQDETL"
                strSql = strSql & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                strSql = strSql & "  AND INSPROCREQMST.PT_NO = ?"
                AddParameter(sqlCommand, PatientNo)
                strSql = strSql & "    AND INSPROCREQDETL.PD_CODE = ?"
                AddParameter(sqlCommand, PdCode)
                strSql = strSql & " AND trunc(INSPROCREQMST.INS_DATE)>=(select trunc(ipd_date) from   ipadmiss where ip_no=?)"
                AddParameter(sqlCommand, IPNo)
                sqlCommand.CommandText = strSql

                Using dr2 As OleDbDataReader = sqlCommand.ExecuteReader()
                    dtReqItems.Load(dr2)
                End Using
            End If
            sqlConnection.Close()
            Return dtReqItems
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Like GetItems, but limited to procedures mapped in icdproc to any of the given codes. With a
    ''' doctor code it adds favourites and ranking but no type filter and no templates. Without one,
    ''' it applies the type, scheme and search filters for the session HOCODE. An item mapped to
    ''' several listed codes appears once per matching icdproc row.
    ''' </summary>
    Function GetItemsByICDMapping(ByVal ICDList As List(Of String), ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal RoomCode As String = "", Optional ByVal Insured As Boolean = False, Optional sFilter As String = "", Optional ByVal MHCode As String = "", Optional ByVal _FilterSearchType As String = "", Optional ByVal ConsultType As String = "I", Optional ByVal ShowDesc As String = "")
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = "", PDCType As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sClinicalUser = AppSettings.GetClinicalUser()
            sqlCommand.Connection = sqlConnection

            PDCType = GetInvestTypeString(InvType)

            If DoCode.Length > 0 Then
                strSql = "SELECT a.PDCode,NVL2(a.DPC_FAVNAME,a.DPC_FAVNAME,a.Description) Description, a.Alias, a.COUCODE, a.ProcRate, a.Outlet,a.PROCNAME,"
                strSql = strSql & "  a.OutletCode, a.DefSelect, a.CPT, a.favourite,"
                strSql = strSql & " (SELECT (nvl(SCN_IPRATE,0) - ( ( nvl(SCN_DISCOUNTPER,0) * NVL (SCN_IPRATE, 0)) / 100)) "
                ' Unlike GetItems, these scheme subqueries take no hospital code, and only
                ' IpSchemeCovered requires an active scheme status.
                strSql = strSql & " FROM(schemeip) WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode)iprate,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & " (SELECT NVL (SC_APPROVALREQ, 'N')FROM(schemeip) WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode )ipApproved,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & " (SELECT pd_code   FROM(schemeip)WHERE sc_code = ? AND rc_code = ? AND pd_code = a.pdcode and nvl(schemeip.sc_status,'N')='Y') IpSchemeCovered,"
                AddParameter(sqlCommand, SchemeCode)
                AddParameter(sqlCommand, RoomCode)
                strSql = strSql & "    (Select (nvl(PDN_AMOUNT, 0)-(NVL(PDN_DISCAMOUNT,0)))"
                strSql = strSql & " FROM(PRDESCDETL) WHERE RC_CODE = ?  AND PD_CODE= a.pdcode AND nvl(PDC_MHCODE,?)=?) PDNRATE,DRRank,clinicalproccode"
                AddParameter(sqlCommand, RoomCode)
                AddParameter(sqlCommand, MHCode)
                AddParameter(sqlCommand, MHCode)
                strSql = strSql & " from "


                strSql = strSql & " (SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias,"
                If DoCode <> Nothing Then
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',pdc_cptdesc,PDC_DESC) Description,"
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))

                Else
                    strSql = strSql & "     PDC_DESC Description,"
                End If
                strSql = strSql & " PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, "
                strSql = strSql & " b.ou_code OutletCode,PDESC.CLINICALPROCCODE PROCNAME, "
                strSql = strSql & " nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT ,"
                strSql = strSql & " decode(drprocedure.do_code,null,'N','Y') favourite,DPC_FAVNAME, "
                strSql = strSql & " DECODE(NVL (DRPROCEDURE.Dr_RANK, 0),0,9999,DRPROCEDURE.Dr_RANK) as DRRank, "
                strSql = strSql & " PDESC.clinicalproccode as clinicalproccode,nvl(PDN_REPEATDURATION,0) Duration "
                strSql = strSql & " FROM VW_PRODESCRIPTION PDESC,drprocedure,billcounter b    "
                strSql = strSql & " WHERE     b.ou_code = PDESC.ou_code "
                strSql = strSql & " AND drprocedure.pd_code(+)= PDESC.pd_code "
                strSql = strSql & " AND drprocedure.do_code (+)= ? "
                AddParameter(sqlCommand, DoCode)
                strSql = strSql & " AND pdc_status = 'Y' "
                strSql = strSql & " AND PDESC.PDC_REQINBILLSCRN = 'Y' "
                If bFavourites = True Then
                    strSql = strSql & " AND decode(drprocedure.do_code,null,'N','Y')='Y'"
                End If
                ' In this branch the filter is always a contains match; _FilterSearchType is not
                ' consulted.
                If sFilter.Length > 0 Then
                    strSql = strSql & " AND upper("
                    strSql = strSql & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',pdc_cptdesc,PDC_DESC) "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                    strSql = strSql & "|| ' ' || CPT_CODE || ' ' || DPC_FAVNAME || ' ' ||PDC_ALIAS) LIKE '%" & sFilter.Replace("'", "''").ToUpper & "%' "
                End If


                strSql = strSql & " and drprocedure.DPC_CONSULTTYPE(+)=?"
                AddParameter(sqlCommand, ConsultType)

                strSql = strSql & " ORDER BY DRRank"
                strSql = strSql & ",clinicalproccode"
                If DoCode.Length > 0 Then
                    strSql = strSql & " , DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    AddParameter(sqlCommand, DoCode)

                    strSql = strSql & "    AND PHC_MHCODE   =?" _
                        & "),'Y',pdc_cptdesc,PDC_DESC) "
                    AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                Else
                    strSql = strSql & ",pdc_desc "
                End If

                strSql = strSql & ")a,icdproc where icdproc.pd_code=a.PDCode "
                strSql = strSql & " and icdproc.ic_code  in ("

                Dim iCount As Integer = 0
                ' Emits one marker per list entry, with each value trimmed; iCount only separates
                ' the first entry (no comma) from the rest. Example: {" K1 ", "K2"} gives 'in
                ' (?,?)' bound to 'K1' and 'K2'. The list must not be empty, because 'in ( )' is
                ' not valid SQL and the method then returns Nothing after logging.
                For Each item In ICDList
                    If iCount = 0 Then
                        strSql = strSql & "?"
                        AddParameter(sqlCommand, item.Trim)
                        iCount = 1
                    Else
                        strSql = strSql & ",?"
                        AddParameter(sqlCommand, item.Trim)
                    End If
                Next
                strSql = strSql & " )"
            Else
                ' Without a doctor code, this is GetItems' plain list wrapped in select * and
                ' joined with icdproc, so icdproc's columns are returned too. MH_CODE comes from
                ' the session HOCODE, not from MHCode.
                strSql = "select * from (SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode,  "
                strSql = strSql & " PDC_DESC Description, "
                strSql = strSql & "         'N' DefSelect,PDESC.CPT_CODE CPT,'N' favourite,   "
                If SchemeCode.Length > 0 Then
                    strSql = strSql & " ipscheme.sc_CODE SchemeCode, "
                    strSql = strSql & " nvl(ipscheme.SC_APPROVALREQ,'N') ApprovalRequired, "
                    strSql = strSql & " decode(ipscheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme, "
                    strSql = strSql & " decode(ipscheme.sc_CODE,null, PDESC.PDN_RATE ,ipscheme.SCN_IPRATE -((( ipscheme.SCN_DISCOUNTPER )*nvl(ipscheme.SCN_IPRATE,0))/100)) Rate,nvl(ipscheme.sc_status,'N') as SchemeStatus "
                Else
                    strSql = strSql & " '' SchemeCode, "
                    strSql = strSql & " 'N' ApprovalRequired, "
                    strSql = strSql & " 'N' Scheme,       "
                    strSql = strSql & " PDESC.PDN_RATE Rate,'N' as SchemeStatus "
                End If
                strSql = strSql & " ,nvl(PDN_REPEATDURATION,0) Duration "
                strSql = strSql & " FROM VW_PRODESCRIPTION PDESC,   PROGROUP PGRP,  "
                strSql = strSql & "  PROCATEGORY PCAT,  billcounter b"

                If SchemeCode.Length > 0 Then
                    strSql = strSql & "   , schemeip ipscheme  "
                End If
                strSql = strSql & "   WHERE     b.ou_code = PDESC.ou_code           "
                strSql = strSql & " AND PDESC.pg_code = PGRP.pg_Code  "
                strSql = strSql & " AND PGRP.pc_Code = PCAT.pc_Code  "
                If SchemeCode.Length > 0 Then
                    strSql = strSql & "     AND Pdesc.pd_code=ipscheme.pd_code(+)  "
                    ' Only the scheme code restricts this outer join; status and hospital code are
                    ' not checked, so SchemeStatus reports the row's own sc_status.
                    strSql = strSql & "      AND ipscheme.sc_CODE(+)=? "
                    AddParameter(sqlCommand, SchemeCode)
                End If
                If PDCType <> "ALL" Then
                    strSql = strSql & " AND PDESC.CLINICALPROCCODE = ?  "
                    AddParameter(sqlCommand, PDCType)
                End If
                strSql = strSql & " AND pdc_status = 'Y'  "
                strSql = strSql & "  AND PDESC.PDC_REQINBILLSCRN = 'Y'  "
                If _FilterSearchType = "S" Then
                    strSql = strSql & "  AND upper(PDC_DESC || ' ' || CPT_CODE || ' ' ||  PDC_ALIAS) LIKE '" & sFilter.Replace("'", "''").ToUpper & "%'  "
                Else
                    strSql = strSql & "  AND upper(PDC_DESC || ' ' || CPT_CODE || ' ' ||  PDC_ALIAS) LIKE '%" & sFilter.Replace("'", "''").ToUpper & "%'  "
                End If
                strSql = strSql & " AND PDESC.MH_CODE=?"
                AddParameter(sqlCommand, System.Web.HttpContext.Current.Session("HOCODE"))
                strSql = strSql & "ORDER BY pdc_desc),icdproc where icdproc.pd_code=PDCode "
                strSql = strSql & " and icdproc.ic_code  in ("
                Dim iCount As Integer = 0
                For Each item In ICDList
                    If iCount = 0 Then
                        strSql = strSql & "?"
                        AddParameter(sqlCommand, item.Trim)
                        iCount = 1
                    Else
                        strSql = strSql & ",?"
                        AddParameter(sqlCommand, item.Trim)
                    End If
                Next
                strSql = strSql & " )"
            End If
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns PATHOLOGY rows for one patient, admission, procedure, doctor and the session HOCODE,
    ''' limited to PAT_TYPE 'I'. When opnkey is non-zero, it also limits them to that consultation.
    ''' On error the Catch logs without a Return, so the function returns Nothing.
    ''' </summary>
    Function getPathologyRequest(ByVal PatientNo As String, ByVal IPNo As String, ByVal PdCode As String, ByVal Docode As String, Optional ByVal opnkey As Integer = 0) As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim strSql As String = "", clinicaluser As String = ""
        Dim dtTable As New DataTable

        Try
            clinicaluser = AppSettings.GetClinicalUser

            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' The prefix is read into a local variable here instead of sClinicalUser, and a space
            ' separates it from PATHOLOGY in the text.
            strSql = "select * from " & clinicaluser & " PATHOLOGY WHERE "
            strSql = strSql & " PT_NO=? AND VSC_SLNO=?"
            AddParameter(sqlCommand, PatientNo)
            AddParameter(sqlCommand, IPNo)
            strSql = strSql & "  AND PD_CODE=? AND PAT_MHCODE=?"
            AddParameter(sqlCommand, PdCode)
            AddParameter(sqlCommand, HttpContext.Current.Session("HOCODE"))

            strSql = strSql & " AND DO_CODE=?"
            AddParameter(sqlCommand, Docode)
            strSql = strSql & " AND PAT_TYPE='I'"
            If Not opnkey = 0 Then
                ' opnkey is an Integer, so concatenating it yields digits only.
                strSql = strSql & " AND OPN_KEY=" & opnkey & ""
            End If

            sqlCommand.CommandText = strSql
            Using dr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(dr)
            End Using
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")

        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists member descriptions of a test group: testgroup.pd_code is the group and TG_PDCODE each
    ''' member, ordered by TGN_NO then description. It pairs with the testGroup 'Y' flag that other
    ''' queries set when a procedure has TESTGROUP rows.
    ''' </summary>
    Function GetTestGroupProcedures(ByVal sPdCode As String) As DataTable
        Dim AppSettings As New AppSettings
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim dtTable As New DataTable
        Dim strSql As String = "", PDCType As String = ""
        Try
            sqlConnection.ConnectionString = AppSettings.GetConnectionString()
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection

            strSql = "select pdc_desc from prodescription,testgroup where prodescription.pd_code=testgroup.TG_PDCODE and testgroup.pd_code=? order by TGN_NO,pdc_desc"
            AddParameter(sqlCommand, sPdCode)
            sqlCommand.CommandText = strSql
            Using sdr As OleDbDataReader = sqlCommand.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            sqlConnection.Close()
            Return dtTable
        Catch oEx As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & oEx.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oEx, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Binds one positional value. OleDb ignores the '?' name, so the call order must equal the
    ''' order of markers in the final SQL text. Nothing, DBNull and the empty string all bind as
    ''' DBNull, so an empty code never satisfies an '=' comparison in SQL. Any other value is
    ''' converted with CStr and bound as VarChar. Example: 42 binds '42', and '' binds NULL.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        Dim text As String = If(value Is Nothing OrElse IsDBNull(value), "", CStr(value))
        If text.Length = 0 Then
            command.Parameters.Add("?", OleDbType.VarChar).Value = DBNull.Value
        Else
            command.Parameters.Add("?", OleDbType.VarChar).Value = text
        End If
    End Sub

End Class

''' <summary>
''' Holds GetInvestTypeString, shared by IpInvestigationDAL and InvestigationDAL.
''' </summary>
Friend Module InvestigationTypeText
    ''' <summary>
    ''' Maps the investigation type to the CLINICALPROCCODE text used in SQL. Lab, Radio, Treatment
    ''' and Procedure map to their codes, and any unlisted value falls back to 'LAB'. All gives
    ''' 'ALL', for which callers skip the type filter. Nothing gives '', which binds as NULL, so no
    ''' procedure rows match.
    ''' </summary>
    Friend Function GetInvestTypeString(ByVal invstType As InvestigationDto.InvestigationType) As String
        Select Case invstType
            Case InvestigationDto.InvestigationType.Lab : Return "LAB"
            Case InvestigationDto.InvestigationType.Radio : Return "RADIOLOGY"
            Case InvestigationDto.InvestigationType.Treatment : Return "TREATMENT"
            Case InvestigationDto.InvestigationType.Procedure : Return "PROCEDURE"
            Case InvestigationDto.InvestigationType.All : Return "ALL"
            Case InvestigationDto.InvestigationType.[Nothing] : Return ""
            Case Else : Return "LAB"
        End Select
    End Function
End Module
