' Loads every investigation line recorded against one outpatient key into a DataTable for display
' or billing. It runs a single Oracle query that joins current orders, future requests and, for
' the "INS" caller, dental order rows, and outer-joins each line to scheme coverage. Each result
' row is then copied into an output table with its tax, value, scheme flag and item serial worked
' out. For each row, further queries on the same command fill in the approval status, the billing
' state and, for insured lines, the credit-limit exclusion. The method uses the caller's
' connection and transaction when one is given; otherwise it opens its own connection and disposes
' it when done.
Imports System.Data.OracleClient
Imports System.Reflection
Imports System.Web
Partial Public Class InvestigationDAL

#Region "Changes from Client "
   ''' <summary>
   ''' Returns the filled output DataTable. OpnKey selects the lines and InvType narrows current
   ''' orders to one kind. A non-empty DoCode turns on doctor-specific descriptions and favourite
   ''' names. CallFrom "INS" adds dental rows and keeps GRAPHICAL rows. When _sqlCon is supplied,
   ''' the caller keeps ownership of it and of _oleDbTrans. The method reads HttpContext.Current for
   ''' the session and the request URL, so it needs a live web request.
   ''' </summary>
   Public Function LoadInvestigations(ByVal OpnKey As Long, Optional ByVal InvType As Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType = Cylaza.Sysatro.CAS.Core.InvestigationDto.InvestigationType.All, Optional ByVal DoCode As String = "", Optional ByVal _sqlCon As OracleConnection = Nothing, Optional ByVal _oleDbTrans As OracleTransaction = Nothing, Optional ByVal CallFrom As String = "")
       Dim p As New AppSettings
       Dim _sqlComm As New OracleCommand
       ' IsNew records whether this method opened the connection itself. The Close and Dispose
       ' calls at the end depend on it, so a caller's connection is never closed here.
       Dim FDt As New DataTable, IsNew As Boolean = False
       Dim ODt As New DataTable, IDt As New DataTable
       ' DtOrder and FTrDate take the parsed requested date of a future request. Each is rebuilt
       ' for every row, just before the query that filters on it.
       Dim ClsDb As New ClassDbFunctions, DtOrder As DateTime, FTrDate As DateTime
       Dim sQuery As String = ""
       Try
           ' A new connection is opened only when none is passed in. A supplied connection must
           ' already be open, because it is used as is.
           If IsNothing(_sqlCon) Then
               _sqlCon = New OracleConnection
               _sqlCon.ConnectionString = p.GetConnectionStringForFunc
               _sqlCon.Open()
               IsNew = True
           End If
           ' sClinicalUser is put directly in front of several table names, such as
           ' OPPATIENTINVGST and pharmacysettings. Any separator it needs must therefore be part
           ' of its value.
           sClinicalUser = p.GetClinicalUser()
           _sqlComm.Connection = _sqlCon

           ' The transaction is attached only when given, so reads inside a caller's transaction
           ' can see its uncommitted rows.
           If Not IsNothing(_oleDbTrans) Then
               _sqlComm.Transaction = _oleDbTrans
           End If

           ' The outer query wraps the union in G and outer-joins the scheme table F. Covered
           ' becomes 'Y' only when a matching active scheme row exists, and MasterApprReqd falls
           ' back to 'N' when there is none.
           sQuery = " Select G.*,     decode(F.PD_CODE,null,'N','Y') Covered,NVL(F.SC_APPROVALREQ,'N') MasterApprReqd  from "
           sQuery &= "schemeop F , "
           ' The first union branch reads current orders from OPPATIENTINVGST. Every branch must
           ' give the same number of columns in the same order, because UNION ALL matches them by
           ' position.
           sQuery &= " (( SELECT A.VSC_SLNO, "
           sQuery &= "         A.PT_NO, "
           ' In VB, comparing a string with Nothing treats Nothing as an empty string, so this is
           ' true only for a non-empty DoCode. With DoCode "" or Nothing, the first branch shows
           ' the plain B.PDC_DESC.
           If (DoCode <> Nothing) Then
               If (DoCode <> Nothing) Then
                   ' When the doctor's pharmacy settings for this HoCode have PSC_SHOWCPTDESC 'Y',
                   ' the CPT description is shown if it exists. Otherwise the doctor's favourite
                   ' name from drprocedure is used, then PDC_DESC.
                   sQuery &= "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:pDoCode"
                   sQuery &= "    AND PHC_MHCODE   =:pHoCode),'Y',decode(pdc_cptdesc,Null,NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC),pdc_cptdesc),NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC)) PDC_DESC,"
               Else
                   sQuery &= "     NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC) PDC_DESC,"
               End If
           Else
               sQuery &= "         B.PDC_DESC, "
           End If
           sQuery &= "         A.OU_CODE, "
           ' A missing quantity counts as 1. Value is Qty times Rate further down, so a NULL
           ' quantity therefore still yields a value.
           sQuery &= "         NVL (A.OPN_QTY, 1) Qty, "
           sQuery &= "          A.OPC_toothno Tooth, "
           sQuery &= "         A.RATE, "
           sQuery &= "         A.VSD_DATE, "
           sQuery &= "         A.DO_CODE, "
           sQuery &= "         A.PD_CODE, "
           sQuery &= "         nvl(A.VSN_ORDER,0) VSN_ORDER, "
           sQuery &= "         B.CPT_CODE, "
           sQuery &= "         A.OUCODE1, "
           ' GRAPHICAL lines take their remarks from the exam detail row; every other kind keeps
           ' the order's own remarks.
           sQuery &= "         DECODE (A.PROCNAME,'GRAPHICAL', Exam.PE_REMARKS,A.REMARKS) REMARKS,"
           sQuery &= "         E.INS_SLNO, "
           sQuery &= "         E.SC_CODE, "
           sQuery &= "         E.VSC_SLNOUNIQ, "
           sQuery &= "         NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ, "
           sQuery &= "         C.PGC_DESC, "
           ' PROCNAME is mapped to a number: LAB 1, RADIOLOGY 2, PROCEDURE 3, TREATMENT 4 and
           ' GRAPHICAL 5. Dental rows use 6, and any other PROCNAME gives NULL.
           sQuery &= "         DECODE (A.PROCNAME, "
           sQuery &= "                 'LAB', 1, "
           sQuery &= "                 'RADIOLOGY', 2, "
           sQuery &= "                 'TREATMENT', 4, "
           sQuery &= "                 'PROCEDURE', 3, "
           sQuery &= "                 'GRAPHICAL', 5) "
           sQuery &= "            TYPE, "
           ' FUTUREREQUEST is the text 'false' or 'true', not a boolean. The loop compares it with
           ' the string "true" to choose which approval and billing queries to run.
           sQuery &= " 'false' FUTUREREQUEST,NULL  FUTURE_DATE,"
           sQuery &= "  '' RequestedDate,DOCTOR.DOC_NAME,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,B.MH_CODE, "
           ' If the order's own approval request flag is 'N' or NULL, the exam row's flag is used
           ' instead, defaulting to 'N'. 'Y' and 'C' are kept, and any other value becomes NULL.
           sQuery &= " B.PDC_REPTYPE REPORTTYPE,DECODE(NVL(A.OPC_APPReqRequest,'N'),'N',NVL(Exam.PEC_APPReqRequest,'N'),'Y','Y','C','C') OPC_APPReqRequest "
           sQuery &= ", nvl(A.OPC_PRIORITY,'L') PRO_PRIORITY "
           sQuery &= " ,Exam.PE_CODE PECODE,"
           sQuery &= " Exam.po_code POCODE,"
           sQuery &= " B.ou_code OuCode,"
           sQuery &= " Exam.PR_SLNO GPrSlNO,"
           sQuery &= " Exam.INC_SLNO GIncSlNo,"
           sQuery &= " Exam.PRC_CODE GPrcCode,"
           sQuery &= " Exam.PEC_instructions GInstrns,"
           sQuery &= " Exam.PEC_Desc GPecDesc,"
           sQuery &= " Exam.PPC_LEFTRIGHT GDirection,"
           sQuery &= " Exam.PE_REMARKS GClinicalInfo, "
           ' These empty columns only exist to line up with the dental branch, which is the one
           ' that fills the tooth, surface and coordinate fields.
           sQuery &= " '' PO_SLNO,"
           sQuery &= " '' ToothNo,"
           sQuery &= " '' ToothSlno,"
           sQuery &= " '' DETCOORDS,"
           sQuery &= " '' Surface,"
           sQuery &= " '' DPocPdCode,A.LB_CODE,nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_CESSPER,0) TXN_CESSPER, "
           sQuery &= " RCC_PLAIN Plain,RCC_IVContrast IVContrast,RCC_RectalContrast RectalContrast,RCC_OralContrast OralContrast,RCC_Mannitol Mannitol,nvl(C.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(C.pgc_checklistmandat,'N') pgc_checklistmandat,"
           ' testGroup is 'Y' when the procedure has at least one TESTGROUP row and 'N' when it
           ' has none.
           sQuery &= " (SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=B.pd_code) testGroup,nvl(A.OPC_DRAFT,'N') OPC_DRAFT, "
           ' A duration of 0 or NULL gives an empty string. Otherwise the number is joined with
           ' its unit, so 2 with 'H' gives "2 Hours" and an unrecognised unit gives "Days".
           sQuery &= " decode(nvl(B.PDN_DURATION,0),0,'', nvl(B.PDN_DURATION,0) || decode(B.PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
           sQuery &= "    FROM " & sClinicalUser & "OPPATIENTINVGST A, "
           sQuery &= "         VW_PRODESCRIPTION B, "
           sQuery &= "         PROGROUP C, "
           sQuery &= "         PROCATEGORY D,drprocedure, "
           sQuery &= "         VISITMAST E,DOCTOR,USERS,SALUTATION,TAX "
           sQuery &= "   ,PatProcdReqExamdetl Exam," & sClinicalUser & "radiologyinvgstchecklist "
           sQuery &= "   WHERE     A.PD_CODE = B.PD_CODE "
           sQuery &= "         AND B.PG_CODE = C.pg_code "
           sQuery &= "         AND B.PDC_TAXCODE =TAX.TX_CODE(+) "
           sQuery &= "         AND C.PC_CODE = D.PC_CODE "
           sQuery &= "         AND A.VSC_SLNO = E.VSC_SLNO "
           ' The type filter applies to the current-order branch only. Future requests and dental
           ' rows are not narrowed by InvType.
           If InvType <> Core.InvestigationDto.InvestigationType.All Then
               sQuery &= " and A.PROCNAME='" & GetInvestTypeString(InvType) & "' "
           End If
           sQuery &= "         AND A.opn_key = " & OpnKey & ""
           sQuery &= " AND A.DO_CODE=DOCTOR.DO_CODE(+)"
           sQuery &= " AND A.US_CODE=USERS.US_CODE(+)"
           ' drprocedure is outer-joined on the bound doctor code with consult type 'O'. When
           ' there is no favourite entry, DPC_FAVNAME is NULL and the NVL2 falls back to PDC_DESC.
           sQuery &= "         AND drprocedure.pd_code(+)= B.pd_code "
           sQuery &= "         AND drprocedure.do_code (+)= :pDoCode AND drprocedure.DPC_CONSULTTYPE (+)= 'O' "
           sQuery &= " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
           ' GRAPHICAL current orders are dropped for every caller except "INS". The
           ' future-request branch has no such filter.
           If CallFrom <> "INS" Then
               sQuery &= "  and A.PROCNAME<>'GRAPHICAL' "
           End If
           ' The exam detail and radiology checklist rows are optional outer joins. Their columns
           ' come back NULL when there is no match, and the loop turns those NULLs into empty
           ' strings.
           sQuery &= " AND Exam.pt_no(+)     =A.pt_no"
           sQuery &= " AND Exam.vsc_slno(+)=A.VSC_SLNO"
           sQuery &= " AND Exam.do_code (+)  =A.do_code"
           sQuery &= " AND Exam.PEC_MHCODE(+)=A.OPC_MHCODE"
           sQuery &= " AND Exam.PD_CODE(+)=A.PD_CODE"
           sQuery &= " AND radiologyinvgstchecklist.pt_no(+)     =A.pt_no"
           sQuery &= " AND radiologyinvgstchecklist.vsc_slno(+)=A.VSC_SLNO"
           sQuery &= " AND radiologyinvgstchecklist.do_code (+)  =A.do_code"
           sQuery &= " AND radiologyinvgstchecklist.opn_KEY(+)=A.opn_KEY"
           sQuery &= " AND radiologyinvgstchecklist.PD_CODE(+)=A.PD_CODE"
           sQuery &= " AND radiologyinvgstchecklist.RCN_ORDER(+)=A.VSN_ORDER"
           ' The second branch reads future requests from FUTUREINVGSTREQ. It fills FUTURE_DATE
           ' and RequestedDate as dd/MM/yyyy text, which the loop parses back to build its date
           ' windows.
           sQuery &= " )union all (SELECT A.VSC_SLNO,"
           sQuery &= "          A.PT_NO,  "
           If (DoCode <> Nothing) Then
               sQuery &= "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:pDoCode"
               sQuery &= "    AND PHC_MHCODE   =:pHoCode),'Y',decode(pdc_cptdesc,Null,NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC),pdc_cptdesc),NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC)) PDC_DESC,"
           Else
               sQuery &= "     NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,B.PDC_DESC) PDC_DESC,"
           End If
           sQuery &= " A.OU_CODE,   NVL (A.FIN_QTY, 1) Qty,A.FIC_toothno Tooth, A.RATE, A.VSD_DATE,A.DO_CODE,A.PD_CODE,"
           sQuery &= "   nvl(A.FIN_ORDER,0) VSN_ORDER,"
           sQuery &= "          B.CPT_CODE,"
           sQuery &= "  LB_CODE OUCODE1,"
           sQuery &= "   DECODE (A.PROCNAME,'GRAPHICAL', Exam.PE_REMARKS,A.FIC_REMARKS) REMARKS,"
           sQuery &= "          E.INS_SLNO,"
           sQuery &= "          E.SC_CODE,"
           sQuery &= "          E.VSC_SLNOUNIQ, "
           sQuery &= "          NVL (A.SC_APPROVALREQ, 'N') SC_APPROVALREQ,"
           sQuery &= "          C.PGC_DESC,"
           sQuery &= "          DECODE (A.PROCNAME,'LAB', 1,'RADIOLOGY', 2,'TREATMENT', 4, 'PROCEDURE', 3,'GRAPHICAL',5) Type,"
           ' This column has no alias, but a UNION takes its column names from the first branch,
           ' so it is still read as FUTURE_DATE.
           sQuery &= " 'true' FUTUREREQUEST,to_char(A.FUTURE_DATE,'dd/MM/yyyy'),"
           sQuery &= " to_char(requested_date,'dd/MM/yyyy hh:mi:ss AM') RequestedDate"
           sQuery &= " ,DOCTOR.DOC_NAME,NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,nvl(SALUTATION.SAC_ALIAS,'Dr') as DocSalutAlias,B.MH_CODE,"
           sQuery &= " B.PDC_REPTYPE REPORTTYPE,DECODE(NVL(A.FIC_APPReqRequest,'N'),'N',NVL(Exam.PEC_APPReqRequest,'N'),'Y','Y','C','C') OPC_APPReqRequest "
           sQuery &= ", nvl(A.FIC_PRIORITY,'L') PRO_PRIORITY "
           sQuery &= " ,Exam.PE_CODE PECODE,"
           sQuery &= " Exam.po_code POCODE,"
           sQuery &= " B.ou_code OuCode,"
           sQuery &= " Exam.PR_SLNO GPrSlNO,"
           sQuery &= " Exam.INC_SLNO GIncSlNo,"
           sQuery &= " Exam.PRC_CODE GPrcCode,"
           sQuery &= " Exam.PEC_instructions GInstrns,"
           sQuery &= " Exam.PEC_Desc GPecDesc,"
           sQuery &= " Exam.PPC_LEFTRIGHT GDirection,"
           sQuery &= " Exam.PE_REMARKS GClinicalInfo, "
           sQuery &= " '' PO_SLNO,"
           sQuery &= " '' ToothNo,"
           sQuery &= " '' ToothSlno,"
           sQuery &= " '' DETCOORDS,"
           sQuery &= " '' Surface,"
           ' LB_CODE is empty for future requests, while the current-order branch reads it from
           ' the order row.
           sQuery &= " '' DPocPdCode,'' LB_CODE,nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_CESSPER,0) TXN_CESSPER,  "
           sQuery &= " RCC_PLAIN Plain,RCC_IVContrast IVContrast,RCC_RectalContrast RectalContrast,RCC_OralContrast OralContrast, RCC_Mannitol Mannitol,nvl(c.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl( C.pgc_checklistmandat,'N') pgc_checklistmandat,"
           sQuery &= " (SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=B.pd_code) testGroup,'N' OPC_DRAFT, "
           sQuery &= " decode(nvl(B.PDN_DURATION,0),0,'', nvl(B.PDN_DURATION,0) || decode(B.PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
           sQuery &= "            FROM " & sClinicalUser & "FUTUREINVGSTREQ A,"
           sQuery &= "                  VW_PRODESCRIPTION B,drprocedure,"
           sQuery &= "                  PROGROUP C,"
           sQuery &= "                  PROCATEGORY D,"
           sQuery &= "         VISITMAST E,DOCTOR,USERS,SALUTATION,TAX"
           sQuery &= "   ,PatProcdReqExamdetl Exam," & sClinicalUser & "radiologyinvgstchecklist "
           sQuery &= "           WHERE A.PD_CODE = B.PD_CODE"
           sQuery &= "                 AND B.PG_CODE = C.pg_code"
           sQuery &= "                 AND C.PC_CODE = D.PC_CODE"
           sQuery &= "                  AND A.VSC_SLNO = E.VSC_SLNO"
           sQuery &= "    AND A.DO_CODE=DOCTOR.DO_CODE(+)"
           sQuery &= "    AND A.US_CODE=USERS.US_CODE(+)"
           sQuery &= "         AND B.PDC_TAXCODE =TAX.TX_CODE(+) "
           sQuery &= " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
           sQuery &= " AND Exam.pt_no(+)     =A.pt_no"
           sQuery &= " AND Exam.vsc_slno(+)=A.VSC_SLNO"
           sQuery &= " AND Exam.do_code (+)  =A.do_code"
           sQuery &= " AND Exam.PEC_MHCODE(+)=A.FIC_MHCODE"
           sQuery &= "         AND drprocedure.pd_code(+)= B.pd_code "
           sQuery &= "         AND drprocedure.do_code (+)= :pDoCode AND drprocedure.DPC_CONSULTTYPE (+)= 'O' "
           sQuery &= " AND Exam.PD_CODE(+)=A.PD_CODE"
           sQuery &= " AND radiologyinvgstchecklist.pt_no(+)     =A.pt_no"
           sQuery &= " AND radiologyinvgstchecklist.vsc_slno(+)=A.VSC_SLNO"
           sQuery &= " AND radiologyinvgstchecklist.do_code (+)  =A.do_code"
           sQuery &= " AND radiologyinvgstchecklist.opn_KEY(+)=A.opn_KEY"
           sQuery &= " AND radiologyinvgstchecklist.PD_CODE(+)=A.PD_CODE"
           sQuery &= " AND radiologyinvgstchecklist.RCN_ORDER(+)=A.FIN_ORDER"
           ' OpnKey is written into the text as a number. Being a Long, it gives a plain integer
           ' literal such as 12345.
           sQuery &= "                  AND A.opn_key = " & OpnKey & ")"
           ' The dental branch is added only for the "INS" caller. Its VSN_ORDER is the constant
           ' 99, which the loop later uses to hand out item serials.
           If CallFrom = "INS" Then
               sQuery &= "  UNION ALL"
               sQuery &= "(SELECT DENTAL.VSC_SLNO,"
               sQuery &= "DENTAL.PT_NO,"
               sQuery &= "DECODE("
               sQuery &= "(SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=:pDoCode "
               sQuery &= "AND PHC_MHCODE                                                               =:pHoCode"
               ' This branch always uses :pHoCode, which is why pHoCode is bound whenever CallFrom
               ' is "INS", even with an empty DoCode.
               sQuery &= " ),'Y',DECODE(B.pdc_cptdesc,NULL,B.PDC_DESC,B.pdc_cptdesc),PDC_DESC) PDC_DESC,"
               sQuery &= "         '' OU_CODE,"
               sQuery &= " NVL (DENTAL.PON_QTY, 1) Qty,"
               sQuery &= " DENTAL.POC_toothno Tooth,"
               sQuery &= " NVL(DENTAL.PON_RATE,0) Rate,"
               sQuery &= " E.VSD_DATE,"
               sQuery &= " DENTAL.DO_CODE,"
               sQuery &= " DENTAL.PD_CODE,"
               sQuery &= " 99 VSN_ORDER,"
               sQuery &= " B.CPT_CODE,"
               sQuery &= " B.ou_COde OUCODE1,"
               sQuery &= " DENTAL.POC_REMARKS REMARKS,"
               sQuery &= " E.INS_SLNO,"
               sQuery &= " E.SC_CODE,"
               sQuery &= " E.VSC_SLNOUNIQ,"
               sQuery &= " NVL (DENTAL.PDC_APPROVALREQUIRED, 'N') SC_APPROVALREQ,"
               sQuery &= " C.PGC_DESC,"
               sQuery &= " 6 Type,"
               sQuery &= "'false' FUTUREREQUEST,"
               sQuery &= "   '' FUTURE_DATE,"
               sQuery &= "  TO_CHAR(pod_date,'dd/MM/yyyy hh:mi:ss AM') RequestedDate ,"
               sQuery &= "DOCTOR.DOC_NAME,"
               sQuery &= "NVL(USERS.USC_REALNAME,USERS.USC_NAME)USERNAME,"
               sQuery &= " NVL(SALUTATION.SAC_ALIAS,'Dr') AS DocSalutAlias,"
               sQuery &= " B.MH_CODE,"
               sQuery &= " B.PDC_REPTYPE REPORTTYPE,"
               sQuery &= " NVL(poc_appreqrequest,'N') OPC_APPReqRequest ,"
               sQuery &= " 'L' PRO_PRIORITY ,"
               sQuery &= " '' PECODE,"
               sQuery &= " '' POCODE,"
               sQuery &= "  '' OuCode,"
               sQuery &= " DENTAL.pr_slno GPrSlNO,"
               sQuery &= " DENTAL.inc_slno GIncSlNo,"
               sQuery &= "  '' GPrcCode,"
               sQuery &= "  '' GInstrns,"
               sQuery &= "  '' GPecDesc,"
               sQuery &= "  '' GDirection,"
               sQuery &= " '' GClinicalInfo,"
               sQuery &= " PO_SLNO,"
               sQuery &= " DENTAL.poc_toothno ToothNo,"
               ' A dental serial of 0 is shown as empty rather than "0".
               sQuery &= " DECODE(DENTAL.PD_SLNO,0,'',DENTAL.PD_SLNO)ToothSlno,"
               sQuery &= " DENTAL.poc_COORDS DETCOORDS,"
               sQuery &= " DENTAL.poc_surface Surface, "
               sQuery &= " DENTAL.poc_pdcode DPocPdCode,'' LB_CODE,nvl(TAX.TXN_SALPER,0) TXN_SALPER, nvl(TAX.TXN_CESSPER,0) TXN_CESSPER,"
               sQuery &= " '' Plain,'' IVContrast,'' RectalContrast,'' OralContrast,'' Mannitol,nvl(c.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl( C.pgc_checklistmandat,'N') pgc_checklistmandat, "
               sQuery &= " (SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=B.pd_code) testGroup,'N' OPC_DRAFT, "
               sQuery &= " decode(nvl(B.PDN_DURATION,0),0,'', nvl(B.PDN_DURATION,0) || decode(B.PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
               sQuery &= "          FROM"
               sQuery &= " VW_PRODESCRIPTION B,"
               sQuery &= " PROGROUP C,"
               sQuery &= " PROCATEGORY D,"
               sQuery &= " VISITMAST E,"
               sQuery &= " DOCTOR,"
               sQuery &= " USERS,"
               sQuery &= " SALUTATION ,"
               sQuery &= " PATDENTALORDERDETL DENTAL,TAX"
               sQuery &= "       WHERE DENTAL.PD_CODE = B.PD_CODE"
               sQuery &= " AND B.PG_CODE         = C.pg_code"
               sQuery &= " AND C.PC_CODE         = D.PC_CODE"
               sQuery &= " AND DENTAL.VSC_SLNO        = E.VSC_SLNO"
               sQuery &= " AND DENTAL.DO_CODE         =DOCTOR.DO_CODE(+)"
               sQuery &= " AND DENTAL.US_CODE         =USERS.US_CODE(+)"
               sQuery &= " AND DOCTOR.SA_CODE    =SALUTATION.SA_CODE(+)"
               sQuery &= " AND B.PDC_TAXCODE =TAX.TX_CODE(+) "
               sQuery &= " AND DENTAL.opn_key         = " & OpnKey & ""
               sQuery &= " AND  DENTAL.PD_CODE    =B.PD_CODE"
               sQuery &= " AND DENTAL.PDC_MHCODE   = B.MH_CODE"
               sQuery &= ")"
           End If
           ' The union is closed and named G so that the scheme join and the hospital filter apply
           ' to every branch at once.
           sQuery &= ")G "
           sQuery &= " WHERE  F.PD_CODE(+)=G.PD_CODE "
           sQuery &= "         AND F.SC_CODE(+)=  G.SC_CODE "
           sQuery &= "   and F.SC_STATUS(+)='Y' "
           ' G.mh_code = :pMhCode is not an outer join, so rows for other MH codes are dropped.
           ' The final order by VSN_ORDER sets the order in which the loop meets the rows.
           sQuery &= " AND F.SCC_MHCODE(+)  = G.mh_code And G.mh_code=:pMhCode "
           sQuery &= " order by G.VSN_ORDER "
           _sqlComm.CommandText = sQuery
           _sqlComm.Parameters.Clear()
           ' pDoCode is always bound, because the drprocedure joins in both main branches use it
           ' even when DoCode is empty. Named Oracle parameters let one binding serve every place
           ' :pDoCode appears.
           _sqlComm.Parameters.AddWithValue("pDoCode", If(DoCode, ""))
           If DoCode <> Nothing Or CallFrom = "INS" Then
               ' pHoCode is bound only when some branch uses it: the description subquery needs a
               ' non-empty DoCode, and the dental branch needs CallFrom "INS".
               _sqlComm.Parameters.AddWithValue("pHoCode", Convert.ToString(HttpContext.Current.Session("HOCODE")))
           End If
           _sqlComm.Parameters.AddWithValue("pMhCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
           ' The whole result is read into FDt first, so the same command can be reused for the
           ' follow-up queries inside the loop.
           Using dr1 As OracleDataReader = _sqlComm.ExecuteReader
               FDt.Load(dr1)
           End Using

           ' Columns added without a type hold strings, so numbers such as Rate and Qty are stored
           ' as text. Value is the only Double column.
           ODt.Columns.Add("PdCode")
           ODt.Columns.Add("Description")
           ODt.Columns.Add("CPT")
           ODt.Columns.Add("Rate")
           ODt.Columns.Add("TaxAmount")
           ODt.Columns.Add("TaxPer")
           ODt.Columns.Add("CessPer")
           ODt.Columns.Add("Qty")
           ODt.Columns.Add("Tooth")
           ODt.Columns.Add("Value", GetType(Double))
           ODt.Columns.Add("Remarks")
           ODt.Columns.Add("Scheme")
           ODt.Columns.Add("ApprovalRequired")
           ODt.Columns.Add("OutletCode")
           ODt.Columns.Add("ApprovalStatus")
           ODt.Columns.Add("Billed")
           ODt.Columns.Add("Group")
           ODt.Columns.Add("Type")
           ODt.Columns.Add("Priority")
           ODt.Columns.Add("ItemSlno")
           ODt.Columns.Add("IsFutureRequest")
           ODt.Columns.Add("FutureDate")
           ODt.Columns.Add("RequestedDate")
           ODt.Columns.Add("PRSlno")
           ODt.Columns.Add("DOC_NAME")
           ODt.Columns.Add("USERNAME")
           ODt.Columns.Add("OPC_APPReqRequest")
           ODt.Columns.Add("DocSalutAlias")
           ODt.Columns.Add("Reporttype")
           ODt.Columns.Add("ProcedurePriority")
           ODt.Columns.Add("SC_CODE")
           ODt.Columns.Add("ORDER_DATE")
           ODt.Columns.Add("DocRateEdited")
           ODt.Columns.Add("PECODE")
           ODt.Columns.Add("pocode")
           ODt.Columns.Add("OuCode")
           ODt.Columns.Add("GIncSlNo")
           ODt.Columns.Add("GPrSlNO")
           ODt.Columns.Add("INS_SLNO")
           ODt.Columns.Add("GPrcCode")
           ODt.Columns.Add("GInstrns")
           ODt.Columns.Add("GPecDesc")
           ODt.Columns.Add("GDirection")
           ODt.Columns.Add("GClinicalInfo")
           ODt.Columns.Add("PO_SLNO")
           ODt.Columns.Add("ToothNo")
           ODt.Columns.Add("ToothSlno")
           ODt.Columns.Add("DETCOORDS")
           ODt.Columns.Add("Surface")
           ODt.Columns.Add("DPocPdCode")
           ODt.Columns.Add("MasterApprReqd")
           ODt.Columns.Add("ExcludeCreditLimit")
           ODt.Columns.Add("LB_CODE")
           ODt.Columns.Add("Plain")
           ODt.Columns.Add("IVContrast")
           ODt.Columns.Add("RectalContrast")
           ODt.Columns.Add("OralContrast")
           ODt.Columns.Add("Mannitol")
           ODt.Columns.Add("pgc_OrderChecklist")
           ODt.Columns.Add("pgc_checklistmandat")
           ODt.Columns.Add("testGroup")
           ODt.Columns.Add("OPC_DRAFT")
           ODt.Columns.Add("TestDuration")
           ' The tax is worked out for one unit at the row's rate.
           Dim dblTaxAmount As Double = 0
           For Each r As DataRow In FDt.Rows
               Dim CProw As DataRow
               CProw = ODt.NewRow
               CProw("PdCode") = r("PD_CODE")
               CProw("Description") = r("PDC_DESC")
               CProw("CPT") = r("CPT_CODE")
               CProw("Rate") = r("Rate")
               ' With Rate 200, TXN_SALPER 5 and TXN_CESSPER 1, the sales tax is 10 and the cess
               ' adds 2, giving a TaxAmount of 12. This amount is not multiplied by Qty.
               dblTaxAmount = ((r("Rate") * r("TXN_SALPER") / 100))
               dblTaxAmount = (dblTaxAmount + ((r("Rate") * r("TXN_CESSPER") / 100)))
               CProw("TaxAmount") = dblTaxAmount
               CProw("TaxPer") = r("TXN_SALPER")
               CProw("CessPer") = r("TXN_CESSPER")
               CProw("Qty") = r("Qty")
               CProw("Tooth") = r("Tooth")
               ' With Qty 3 and Rate 200, Value is 600.
               CProw("Value") = (r("Qty") * r("Rate"))
               CProw("Remarks") = r("REMARKS")
               CProw("Group") = r("PGC_DESC")
               CProw("Type") = r("Type")
               ' "I" means an insured visit whose scheme covers the line, "Y" means a scheme
               ' without an insurance serial that covers it, and "N" covers everything else. For
               ' example, SC_CODE set, INS_SLNO NULL and Covered 'Y' gives "Y".
               If Not IsDBNull(r("INS_SLNO")) And Not IsDBNull(r("SC_CODE")) And r("Covered") = "Y" Then
                   CProw("Scheme") = "I"
               ElseIf Not IsDBNull(r("SC_CODE")) And r("Covered") = "Y" Then
                   CProw("Scheme") = "Y"
               Else
                   CProw("Scheme") = "N"
               End If

               CProw("ApprovalRequired") = r("SC_APPROVALREQ")
               CProw("OutletCode") = r("OUCODE1")
               ' "NotRequired" stays unless an approval row is found later. It also decides
               ' whether the billing query may set ORDER_DATE.
               CProw("ApprovalStatus") = "NotRequired"

               CProw("Priority") = r("PRO_PRIORITY")
               ' Rows with VSN_ORDER 99 get the next serial after the highest already in ODt. CDbl
               ' gives a numeric sort, because the column holds text and "10" would otherwise sort
               ' below "9". With serials 1, 2 and 4 already present, the new row gets 5; as the
               ' first row, it gets 1.
               If Not IsDBNull(r("VSN_ORDER")) AndAlso r("VSN_ORDER") = 99 Then
                   If ODt.Rows.Count > 0 Then
                       Dim oRows As DataRow()
                       oRows = ODt.Select().OrderByDescending(Function(x) CDbl(x("ItemSlno"))).ToArray()
                       If oRows.Length > 0 Then
                           CProw("ItemSlno") = oRows(0)("ItemSlno") + 1
                       End If
                   Else
                       CProw("ItemSlno") = 1
                   End If
               Else
                   CProw("ItemSlno") = r("VSN_ORDER")
               End If
               ' "N" is the default billing state until the procedure request query finds billed
               ' or cancelled quantities.
               CProw("Billed") = "N"

               CProw("IsFutureRequest") = r("FUTUREREQUEST")
               ' NULL columns are stored as empty strings here, so readers of ODt can treat these
               ' fields as text without checking for DBNull.
               If Not IsDBNull(r("Future_date")) Then
                   CProw("FutureDate") = r("Future_date")
               Else
                   CProw("FutureDate") = ""
               End If
               If Not IsDBNull(r("RequestedDate")) Then
                   CProw("RequestedDate") = r("RequestedDate")
               Else
                   CProw("RequestedDate") = ""
               End If
               If Not IsDBNull(r("DOC_NAME")) Then
                   CProw("DOC_NAME") = r("DOC_NAME")
               Else
                   CProw("DOC_NAME") = ""
               End If
               If Not IsDBNull(r("USERNAME")) Then
                   CProw("USERNAME") = r("USERNAME")
               Else
                   CProw("USERNAME") = ""
               End If

               If Not IsDBNull(r("DocSalutAlias")) Then
                   CProw("DocSalutAlias") = r("DocSalutAlias")
               Else
                   CProw("DocSalutAlias") = ""
               End If
               If Not IsDBNull(r("Reporttype")) Then
                   CProw("Reporttype") = r("Reporttype")
               Else
                   CProw("Reporttype") = ""
               End If
               CProw("OPC_APPReqRequest") = r("OPC_APPReqRequest")


               If Not IsDBNull(r("PECODE")) Then
                   CProw("PECODE") = r("PECODE")
               Else
                   CProw("PECODE") = ""
               End If

               If Not IsDBNull(r("POCODE")) Then
                   CProw("POCODE") = r("POCODE")
               Else
                   CProw("POCODE") = ""
               End If
               If Not IsDBNull(r("OuCode")) Then
                   CProw("OuCode") = r("OuCode")
               Else
                   CProw("OuCode") = ""
               End If

               If Not IsDBNull(r("GIncSlNo")) Then
                   CProw("GIncSlNo") = r("GIncSlNo")
               Else
                   CProw("GIncSlNo") = ""
               End If
               If Not IsDBNull(r("GPrSlNO")) Then
                   CProw("GPrSlNO") = r("GPrSlNO")
               Else
                   CProw("GPrSlNO") = ""
               End If
               If Not IsDBNull(r("INS_SLNO")) Then
                   CProw("INS_SLNO") = r("INS_SLNO")
               Else
                   CProw("INS_SLNO") = ""
               End If


               If Not IsDBNull(r("GPrcCode")) Then
                   CProw("GPrcCode") = r("GPrcCode")
               Else
                   CProw("GPrcCode") = ""
               End If
               If Not IsDBNull(r("GInstrns")) Then
                   CProw("GInstrns") = r("GInstrns")
               Else
                   CProw("GInstrns") = ""
               End If
               If Not IsDBNull(r("GPecDesc")) Then
                   CProw("GPecDesc") = r("GPecDesc")
               Else
                   CProw("GPecDesc") = ""
               End If

               If Not IsDBNull(r("GDirection")) Then
                   CProw("GDirection") = r("GDirection")
               Else
                   CProw("GDirection") = ""
               End If
               If Not IsDBNull(r("GClinicalInfo")) Then
                   CProw("GClinicalInfo") = r("GClinicalInfo")
               Else
                   CProw("GClinicalInfo") = ""
               End If
               If Not IsDBNull(r("PO_SLNO")) Then
                   CProw("PO_SLNO") = r("PO_SLNO")
               Else
                   CProw("PO_SLNO") = ""
               End If

               If Not IsDBNull(r("ToothNo")) Then
                   CProw("ToothNo") = r("ToothNo")
               Else
                   CProw("ToothNo") = ""
               End If
               If Not IsDBNull(r("ToothSlno")) Then
                   CProw("ToothSlno") = r("ToothSlno")
               Else
                   CProw("ToothSlno") = ""
               End If

               If Not IsDBNull(r("DETCOORDS")) Then
                   CProw("DETCOORDS") = r("DETCOORDS")
               Else
                   CProw("DETCOORDS") = ""
               End If
               If Not IsDBNull(r("Surface")) Then
                   CProw("Surface") = r("Surface")
               Else
                   CProw("Surface") = ""
               End If
               If Not IsDBNull(r("DPocPdCode")) Then
                   CProw("DPocPdCode") = r("DPocPdCode")
               Else
                   CProw("DPocPdCode") = ""
               End If
               If Not IsDBNull(r("LB_CODE")) Then
                   CProw("LB_CODE") = r("LB_CODE")
               Else
                   CProw("LB_CODE") = ""
               End If
               If Not IsDBNull(r("MasterApprReqd")) Then
                   CProw("MasterApprReqd") = r("MasterApprReqd")
               Else
                   CProw("MasterApprReqd") = ""
               End If
               ' ToString turns DBNull into an empty string, so this does the same job as the If
               ' blocks above in one line.
               CProw("plain") = r("plain").ToString
               CProw("IVContrast") = r("IVContrast").ToString
               CProw("RectalContrast") = r("RectalContrast").ToString
               CProw("OralContrast") = r("OralContrast").ToString
               CProw("Mannitol") = r("Mannitol").ToString
               CProw("pgc_OrderChecklist") = r("pgc_OrderChecklist").ToString
               CProw("pgc_checklistmandat") = r("pgc_checklistmandat").ToString
               CProw("testGroup") = r("testGroup").ToString
               CProw("OPC_DRAFT") = r("OPC_DRAFT").ToString
               CProw("TestDuration") = r("TestDuration").ToString

               ' Future requests are matched to approval rows by the future date and the day the
               ' request was made. Current orders are matched by the visit's unique serial and an
               ' empty ordered date.
               If CProw("IsFutureRequest") = "true" Then
                   ' The .NET pattern matches the Oracle mask 'dd/MM/yyyy hh:mi:ss AM' used to
                   ' build RequestedDate. DtOrder is then printed with the invariant culture to
                   ' make the ordered-date window.
                   ClsDb.ConvertToDate(r("RequestedDate"), DtOrder, "dd/MM/yyyy hh:mm:ss tt")

                   sQuery = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY,nvl(INC_CLOSE,'N') CLOSE,to_char(INSPROCREQMST.IND_ORDERED_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE from INSPROCREQMST,INSPROCREQDETL  "
                   sQuery &= " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=:pPtNo and INSPROCREQDETL.PD_CODE=:pPdCode  and INSPROCREQDETL.PRN_ITEMSLNO=:pItemSlno  AND  "
                   ' The two TO_DATE bounds cover the whole future day, 00:00:00 to 23:59:59. An
                   ' approval made at any time on that date therefore matches.
                   sQuery &= " INSPROCREQMST.INS_DATE between TO_DATE(:pFutureDate || ' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                   sQuery &= " and TO_DATE(:pFutureDate || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and  "
                   sQuery &= " IND_ORDERED_DATE between TO_DATE('" & DtOrder.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                   sQuery &= " AND TO_DATE('" & DtOrder.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                   sQuery &= " and DO_CODE=:pRowDoCode "
                   _sqlComm.CommandText = sQuery
                   _sqlComm.Parameters.Clear()
                   _sqlComm.Parameters.AddWithValue("pPtNo", r("PT_NO").ToString)
                   _sqlComm.Parameters.AddWithValue("pPdCode", r("PD_CODE").ToString)
                   _sqlComm.Parameters.AddWithValue("pItemSlno", r("VSN_ORDER"))
                   _sqlComm.Parameters.AddWithValue("pFutureDate", r("Future_date").ToString)
                   _sqlComm.Parameters.AddWithValue("pRowDoCode", r("DO_CODE").ToString)
                   ' When several approval rows match, each one overwrites the last, so the final
                   ' row read decides the status. When none match, the status stays "NotRequired".
                   Using dr33 As OracleDataReader = _sqlComm.ExecuteReader
                       While dr33.Read
                           ' An approval mark of 'Y' means Approved and 'R' means Rejected.
                           ' Otherwise a CLOSE value of 'S' means Sent and 'N' NotApproved.
                           ' Priority, the serial and the order date are taken from the approval
                           ' row whatever the mark is.
                           If Not dr33.IsDBNull(1) Then
                               If dr33.GetValue(1) = "Y" Then
                                   CProw("ApprovalStatus") = "Approved"
                               ElseIf dr33.GetValue(1) = "R" Then
                                   CProw("ApprovalStatus") = "Rejected"
                               ElseIf Not dr33.IsDBNull(5) Then
                                   If dr33.GetValue(5) = "S" Then
                                       CProw("ApprovalStatus") = "Sent"
                                   ElseIf dr33.GetValue(5) = "N" Then
                                       CProw("ApprovalStatus") = "NotApproved"
                                   End If
                               Else
                                   CProw("ApprovalStatus") = "NotApproved"
                               End If
                           End If
                           CProw("Priority") = dr33.GetValue(4)
                           CProw("PRSlno") = dr33.GetValue(0)
                           CProw("ORDER_DATE") = dr33.GetValue(6)
                       End While
                   End Using
               Else
                   ' For current orders, ORDER_DATE comes from INS_DATE, and only requests with no
                   ' IND_ORDERED_DATE are read, which keeps future-request approvals out.
                   sQuery = " select INSPROCREQDETL.INC_SLNO,nvl(INSPROCREQDETL.INS_MARK,'N') INS_MARK,INSPROCREQDETL.PR_SLNO,nvl(INSPROCREQDETL.REMARKS,'') REMARKS,nvl(INSPROCREQMST.INS_PRIORITY,'L') PRIORITY,nvl(INC_CLOSE,'N') CLOSE,to_char(INSPROCREQMST.INS_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE from INSPROCREQMST,INSPROCREQDETL  "
                   sQuery &= " where INSPROCREQMST.INC_SLNO=INSPROCREQDETL.INC_SLNO and INSPROCREQMST.PT_NO=:pPtNo and INSPROCREQDETL.PD_CODE=:pPdCode and INSPROCREQDETL.PRN_ITEMSLNO=:pItemSlno "
                   sQuery &= " AND INSPROCREQMST.VSC_SLNO = :pVscSlnoUniq "
                   sQuery &= " and DO_CODE=:pRowDoCode AND IND_ORDERED_DATE is null"
                   _sqlComm.CommandText = sQuery
                   _sqlComm.Parameters.Clear()
                   _sqlComm.Parameters.AddWithValue("pPtNo", r("PT_NO").ToString)
                   _sqlComm.Parameters.AddWithValue("pPdCode", r("PD_CODE").ToString)
                   _sqlComm.Parameters.AddWithValue("pItemSlno", r("VSN_ORDER"))
                   _sqlComm.Parameters.AddWithValue("pVscSlnoUniq", r("VSC_SLNOUNIQ").ToString)
                   _sqlComm.Parameters.AddWithValue("pRowDoCode", r("DO_CODE").ToString)
                   ' Each matching row sets the same fields in the same way as the future-request
                   ' reader above.
                   Using dr3 As OracleDataReader = _sqlComm.ExecuteReader
                       While dr3.Read
                           If Not dr3.IsDBNull(1) Then
                               If dr3.GetValue(1) = "Y" Then
                                   CProw("ApprovalStatus") = "Approved"
                               ElseIf dr3.GetValue(1) = "R" Then
                                   CProw("ApprovalStatus") = "Rejected"
                               ElseIf Not dr3.IsDBNull(5) Then
                                   If dr3.GetValue(5) = "S" Then
                                       CProw("ApprovalStatus") = "Sent"
                                   ElseIf dr3.GetValue(5) = "N" Then
                                       CProw("ApprovalStatus") = "NotApproved"
                                   End If
                               Else
                                   CProw("ApprovalStatus") = "NotApproved"
                               End If
                           End If
                           CProw("Priority") = dr3.GetValue(4)
                           CProw("PRSlno") = dr3.GetValue(0)
                           CProw("ORDER_DATE") = dr3.GetValue(6)
                       End While
                   End Using
               End If


               ' The billing lookup follows the same split as the approval lookup: future requests
               ' match on their dates, and current orders match on the visit serial with
               ' PRD_ORDERED_DATE NULL.
               If CProw("IsFutureRequest") = "true" Then
                   ClsDb.ConvertToDate(r("RequestedDate"), FTrDate, "dd/MM/yyyy hh:mm:ss tt")
                   sQuery = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N') PAC_MARK,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,''),to_char(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE,NVL(PATPROCDREQDET.prc_docrateedited,'N') DocRateEdited,nvl(prn_billqty,0)prn_billqty,nvl(prn_cancelqty,0)prn_cancelqty From PATPROCDREQMST,PATPROCDREQDET  "
                   sQuery &= "                    Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO=:pPtNo and PATPROCDREQDET.PD_CODE=:pPdCode  and PATPROCDREQDET.PRN_ITEMSLNO=:pItemSlno  AND  "
                   sQuery &= " PATPROCDREQMST.PRD_DATE between TO_DATE(:pFutureDate || ' 00:00:00','dd/MM/yyyy hh24:mi:ss')   "
                   sQuery &= " and TO_DATE(:pFutureDate || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')   "
                   sQuery &= " and PATPROCDREQMST.PRD_ORDERED_DATE between TO_DATE('" & FTrDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                   sQuery &= " and TO_DATE('" & FTrDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                   sQuery &= " and DO_CODE=:pRowDoCode "
                   _sqlComm.CommandText = sQuery
                   _sqlComm.Parameters.Clear()
                   _sqlComm.Parameters.AddWithValue("pPtNo", r("PT_NO").ToString)
                   _sqlComm.Parameters.AddWithValue("pPdCode", r("PD_CODE").ToString)
                   _sqlComm.Parameters.AddWithValue("pItemSlno", r("VSN_ORDER"))
                   _sqlComm.Parameters.AddWithValue("pFutureDate", r("Future_date").ToString)
                   _sqlComm.Parameters.AddWithValue("pRowDoCode", r("DO_CODE").ToString)
                   Using dr4 As OracleDataReader = _sqlComm.ExecuteReader
                       While dr4.Read
                           ' Any billed quantity marks the line "Y". Otherwise any cancelled
                           ' quantity marks it "C", so a bill quantity of 0 with a cancel quantity
                           ' of 1 gives "C".
                           If dr4.GetValue(7) > 0 Then
                               CProw("Billed") = "Y"
                           ElseIf dr4.GetValue(8) > 0 Then
                               CProw("Billed") = "C"
                           Else
                               CProw("Billed") = "N"
                           End If

                           CProw("Priority") = dr4.GetValue(3)
                           CProw("PRSlno") = dr4.GetValue(0)
                           ' An order date from an approval row takes precedence. The procedure
                           ' request's date is used only when no approval was found.
                           If CProw("ApprovalStatus") = "NotRequired" Then
                               CProw("ORDER_DATE") = dr4.GetValue(5)
                           End If
                           CProw("DocRateEdited") = dr4.GetValue(6)
                       End While
                   End Using
               Else
                   sQuery = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N') PAC_MARK,nvl(PATPROCDREQDET.BMC_SLNO,'') BMC_SLNO,nvl(PATPROCDREQMST.PRC_PRIORITY,'L'),nvl(PATPROCDREQDET.REMARKS,''),to_char(PATPROCDREQMST.PRD_DATE,'dd/MM/yyyy hh:mi:ss AM') ORDER_DATE,nvl(PATPROCDREQDET.prc_docrateedited,'N') DocRateEdited,nvl(prn_billqty,0)prn_billqty,nvl(prn_cancelqty,0)prn_cancelqty From PATPROCDREQMST,PATPROCDREQDET  "
                   sQuery &= "                    Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO and PATPROCDREQMST.PT_NO=:pPtNo and PATPROCDREQDET.PD_CODE=:pPdCode  and PATPROCDREQDET.PRN_ITEMSLNO=:pItemSlno "
                   ' Current orders are matched on VSC_SLNO here, while the approval query above
                   ' used VSC_SLNOUNIQ.
                   sQuery &= "                    AND PATPROCDREQMST.VISIT_SLNO = :pVscSlno "
                   sQuery &= "                    and DO_CODE=:pRowDoCode AND PRD_ORDERED_DATE IS NULL "
                   _sqlComm.CommandText = sQuery
                   _sqlComm.Parameters.Clear()
                   _sqlComm.Parameters.AddWithValue("pPtNo", r("PT_NO").ToString)
                   _sqlComm.Parameters.AddWithValue("pPdCode", r("PD_CODE").ToString)
                   _sqlComm.Parameters.AddWithValue("pItemSlno", r("VSN_ORDER"))
                   _sqlComm.Parameters.AddWithValue("pVscSlno", r("VSC_SLNO").ToString)
                   _sqlComm.Parameters.AddWithValue("pRowDoCode", r("DO_CODE").ToString)
                   Using dr4 As OracleDataReader = _sqlComm.ExecuteReader
                       While dr4.Read
                           If dr4.GetValue(7) > 0 Then
                               CProw("Billed") = "Y"
                           ElseIf dr4.GetValue(8) > 0 Then
                               CProw("Billed") = "C"
                           Else
                               CProw("Billed") = "N"
                           End If

                           CProw("Priority") = dr4.GetValue(3)
                           CProw("PRSlno") = dr4.GetValue(0)
                           If CProw("ApprovalStatus") = "NotRequired" Then
                               CProw("ORDER_DATE") = dr4.GetValue(5)
                           End If
                           CProw("DocRateEdited") = dr4.GetValue(6)
                       End While
                   End Using
               End If
               ' When neither query set an order date, the requested date is used instead. For
               ' current orders that value is the empty string set earlier.
               If IsDBNull(CProw("ORDER_DATE")) Then
                   CProw("ORDER_DATE") = CProw("RequestedDate")
               End If
               CProw("ProcedurePriority") = r("PRO_PRIORITY")
               CProw("SC_CODE") = r("SC_CODE")
               ' ExcludeCreditLimit is looked up only for insured lines and defaults to "N". It
               ' stays DBNull for every other scheme.
               If CProw("Scheme") = "I" Then
                   CProw("ExcludeCreditLimit") = "N"
                   sQuery = "Select Nvl(INC_EXCLUDELIMIT,'N') INC_EXCLUDELIMIT "
                   sQuery &= "From Ins_Categwisecopay "
                   sQuery &= " Where Ins_Slno = :pInsSlno "
                   ' The copay rule is found through the procedure's group and category, so one
                   ' category setting covers every procedure in it. When several rows match, the
                   ' last one read wins.
                   sQuery &= " And Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = :pPdCode))"
                   _sqlComm.CommandText = sQuery
                   _sqlComm.Parameters.Clear()
                   _sqlComm.Parameters.AddWithValue("pInsSlno", r("INS_SLNO").ToString)
                   _sqlComm.Parameters.AddWithValue("pPdCode", r("PD_CODE").ToString)
                   Using dr5 As OracleDataReader = _sqlComm.ExecuteReader
                       While dr5.Read

                           CProw("ExcludeCreditLimit") = dr5.GetValue(0)
                       End While
                   End Using
               End If

               ' Each row is added before the next one is built, so the ItemSlno lookup for a
               ' later dental row can see it. AcceptChanges marks the row as unchanged.
               ODt.Rows.Add(CProw)
               ODt.AcceptChanges()
           Next
           ' An owned connection is closed on success. The Finally block disposes it, together
           ' with the command, whether or not an error occurred.
           If IsNew = True Then
               _sqlCon.Close()
           End If
           Return ODt
       Catch ex As Exception
           ' The error is logged with this method's class and name and the request URL, then
           ' rethrown wrapped in a generic message that keeps the original as its inner exception.
           Dim appException As New Exception("Failed to Load Investigations", ex)
           p.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message.ToString + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
           Throw appException
       Finally
           ' When the connection was supplied by the caller, neither it nor the command is
           ' disposed here, so the caller's transaction stays usable.
           If IsNew Then
               _sqlComm.Dispose()
               _sqlCon.Dispose()
           End If
       End Try
   End Function

#End Region

End Class
