' Reads insurance and visit data for one patient from an Oracle database over OLE DB and returns
' each result as a DataTable. GetInsuranceHistory returns approved insurance requests for
' procedures and surgeries. GetPatientWiseItemAnalysis returns, per visit day, the earliest visit,
' consult and nurse times and the latest hospital and pharmacy bill times. gethispath reads a path
' column from the hospital table. Every method uses the same class-level connection, command and
' settings objects: it sets the connection string, opens the connection, runs one reader, and
' disposes both the command and the connection in Finally, so no state carries over from one call
' to the next.
Imports Config = System.Web.Configuration
Imports IO = System.IO
Imports System.Web
Imports System.Security.Cryptography
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web.Configuration
Imports Cylaza.Sysatro.CAS.CoreLayer

Partial Public Class CrmDAL
#Region "Insurance History By Pt_no"


    ''' <summary>
    ''' Returns closed procedure insurance requests followed by approved surgery bookings and
    ''' surgery requests for the patient PT_NO, as one table with the columns INS_POLICYNO, Company,
    ''' policy, RequestDate, RequestDate1, ApprovedDate, Doctor, Ptno, PROCEDURE and procsurg.
    ''' MHCode selects which claim document type is looked up for the sfilepath columns. An empty
    ''' DataTable comes back when nothing matches.
    ''' </summary>
    Public Function GetInsuranceHistory(ByVal PT_NO As String, ByVal MHCode As String) As DataTable
        Dim sqlcomm As String = ""
        Dim dtTable As New DataTable

        Try
            ' The Finally block disposes the connection and command at the end of every call, so
            ' the connection string is assigned again and the connection opened before each use.
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            ' UNION ALL takes its column names from this first select, so these aliases are the
            ' ones callers read for both procedure and surgery rows. The inline view below selects
            ' more columns than this outer select keeps.
            sqlcomm = sqlcomm + "SELECT INS_POLICYNO, "
            sqlcomm = sqlcomm + "  INC_DESC Company, "
            sqlcomm = sqlcomm + "  POC_NAME policy, "
            sqlcomm = sqlcomm + "  INS_SENDDATE RequestDate, "
            sqlcomm = sqlcomm + "  INS_SENDDATE1 RequestDate1, "
            ' This reads the INS_DATE alias built at the end of the inner column list from the
            ' PATPROCDREQDET approval date as dd/mm/yyyy text. It does not read INS_DATEs, which
            ' the outer select leaves unused.
            sqlcomm = sqlcomm + "  INS_DATE ApprovedDate, "
            sqlcomm = sqlcomm + "  DOC_NAME Doctor, "
            sqlcomm = sqlcomm + "  PATIENTNO Ptno, "
            sqlcomm = sqlcomm + "  PDC_DESC PROCEDURE, "
            ' prosur is the constant 'PROC' in this branch and the constant 'SURG' in the surgery
            ' branch, so procsurg tells callers which branch a row came from.
            sqlcomm = sqlcomm + "  prosur procsurg "
            sqlcomm = sqlcomm + "FROM "
            ' Inner view for procedure requests: one row per request detail line joined to the
            ' patient, doctor, patient insurance, salutation and procedure description. Only
            ' closed requests that have at least one marked detail line priced in the matching
            ' scheme are kept.
            sqlcomm = sqlcomm + "  ( SELECT DISTINCT INSPROCREQMST.INC_SLNO, "
            sqlcomm = sqlcomm + "    INC_APPRFILEPATH apprfilepath, "
            ' Claim document file name: a document linked to the request's visit (matched through
            ' visitmast.vsc_slnouniq) or to its IP number, whose ID_CODE is the claim id code
            ' configured for the MH code. ROWNUM <= 1 with no ORDER BY returns at most one name,
            ' and any matching row may be the one returned.
            sqlcomm = sqlcomm + "    (SELECT PTC_FILENAME "
            sqlcomm = sqlcomm + "    FROM patdocumentdetl "
            sqlcomm = sqlcomm + "    WHERE ((patdocumentdetl.Vsc_slno IN "
            sqlcomm = sqlcomm + "      (SELECT VSC_SLNO FROM visitmast WHERE vsc_slnouniq=INSPROCREQMST.VSC_SLNO "
            sqlcomm = sqlcomm + "      )) "
            sqlcomm = sqlcomm + "    OR patdocumentdetl.IP_NO=INSPROCREQMST.IP_NO) "
            sqlcomm = sqlcomm + "    AND ID_CODE            IN "
            ' First placeholder in the text, bound to MHCode1. OLE DB binds placeholders by
            ' position, so this must stay first.
            sqlcomm = sqlcomm + "      (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? "
            sqlcomm = sqlcomm + "      ) "
            sqlcomm = sqlcomm + "    AND ROWNUM   <= 1 "
            sqlcomm = sqlcomm + "    ) sfilepath, "
            sqlcomm = sqlcomm + "    PATINSURANCE.INS_POLICYNO, "
            sqlcomm = sqlcomm + "    INSPROCREQMST.INC_CLOSE, "
            sqlcomm = sqlcomm + "    INSURANCEMASTER.INC_DESC, "
            sqlcomm = sqlcomm + "    TPAMASTER.TPA_NAME, "
            sqlcomm = sqlcomm + "    POLICYMASTER.POC_NAME, "
            sqlcomm = sqlcomm + "    INSPROCREQMST.INS_SLNO, "
            ' INS_SENDDATE is dd/mm/yyyy text for display. INS_SENDDATE1 is a DATE built from the
            ' same detail row and is used for sorting. Each takes one detail row of the request
            ' through ROWNUM <= 1.
            sqlcomm = sqlcomm + "    (SELECT TO_CHAR (INSPROCREQDETL.INS_SENDDATE, 'dd/mm/yyyy') "
            sqlcomm = sqlcomm + "    FROM INSPROCREQDETL "
            sqlcomm = sqlcomm + "    WHERE inc_slno=INSPROCREQMST.inc_slno "
            sqlcomm = sqlcomm + "    AND ROWNUM   <= 1 "
            sqlcomm = sqlcomm + "    ) INS_SENDDATE, "
            sqlcomm = sqlcomm + "    (SELECT TO_DATE (INSPROCREQDETL.INS_SENDDATE, 'dd/mm/yyyy') "
            sqlcomm = sqlcomm + "    FROM INSPROCREQDETL "
            sqlcomm = sqlcomm + "    WHERE inc_slno=INSPROCREQMST.inc_slno "
            sqlcomm = sqlcomm + "    AND ROWNUM   <= 1 "
            sqlcomm = sqlcomm + "    ) INS_SENDDATE1, "
            ' When IP_NO is null it is replaced by '0', so such a request is labelled 'OP'; any
            ' other value gives 'IP'.
            sqlcomm = sqlcomm + "    DECODE (NVL (INSPROCREQMST.IP_NO, '0'), '0', 'OP', 'IP') ipop, "
            sqlcomm = sqlcomm + "    PTC_PTNAME, "
            sqlcomm = sqlcomm + "    InitCap(DOC_NAME) DOC_NAME, "
            sqlcomm = sqlcomm + "    INSPROCREQMST.PT_NO PatientNo, "
            sqlcomm = sqlcomm + "    TO_DATE (INS_DATE, 'dd/mm/yyyy') INS_DATEs, "
            sqlcomm = sqlcomm + "    INSPROCREQMST.DO_CODE, "
            sqlcomm = sqlcomm + "    INS_PRIORITY , "
            ' Maps the close code to a label, for example 'Q' gives 'Ext. Query Asked'. An
            ' unlisted code gives NULL. Because this branch only keeps INC_CLOSE 'Y', every row it
            ' returns reads 'Closed'.
            sqlcomm = sqlcomm + "    DECODE(NVL(inc_close,'N'),'N','Pending','Y','Closed','S','Sent','Q','Ext. Query Asked','D','Ext. Query Replied','I','Int. Query Asked','E','Int. Query Replied') dstatus , "
            ' ROWNUM <= 1 limits this to a single query row, so a request with several queries
            ' shows just one addressee.
            sqlcomm = sqlcomm + "    (SELECT INS_QUERY.IQC_QUERYASKTO "
            sqlcomm = sqlcomm + "    FROM ins_query "
            sqlcomm = sqlcomm + "    WHERE INSPROCREQMST.INC_SLNO = INS_QUERY.IQC_SLNO "
            sqlcomm = sqlcomm + "    AND ROWNUM                  <= 1 "
            sqlcomm = sqlcomm + "    ) IQC_QUERYASKTO, "
            sqlcomm = sqlcomm + "    patient.PTC_PTNAME PatientName, "
            sqlcomm = sqlcomm + "    patient.PTC_TYPE PatientType, "
            sqlcomm = sqlcomm + "    patient.PTC_SEX Sex, "
            sqlcomm = sqlcomm + "    patient.PTD_DOB Dob, "
            sqlcomm = sqlcomm + "    patient.PTN_DAYAGE DayAge, "
            sqlcomm = sqlcomm + "    patient.PTN_MONTHAGE MonthAge, "
            sqlcomm = sqlcomm + "    patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sqlcomm = sqlcomm + "    patient.PTN_YEARAGE YearAge, "
            sqlcomm = sqlcomm + "    patient.PTC_MOBILE PatientMob, "
            sqlcomm = sqlcomm + "    SALUTATION.SAC_DESC SalDesc, "
            sqlcomm = sqlcomm + "    PRODESCRIPTION.PDC_DESC PDC_DESC, "
            sqlcomm = sqlcomm + "    'PROC' prosur, "
            sqlcomm = sqlcomm + "    (SELECT TO_CHAR (ins_APPDATE, 'dd/mm/yyyy') "
            sqlcomm = sqlcomm + "    FROM PATPROCDREQDET "
            sqlcomm = sqlcomm + "    WHERE PR_SLNO=INSPROCREQDETL.PR_SLNO "
            sqlcomm = sqlcomm + "    AND PD_CODE  =INSPROCREQDETL.PD_CODE "
            sqlcomm = sqlcomm + "    ) INS_DATE "
            sqlcomm = sqlcomm + "  FROM INSPROCREQMST, "
            sqlcomm = sqlcomm + "    patient, "
            sqlcomm = sqlcomm + "    doctor, "
            sqlcomm = sqlcomm + "    PATINSURANCE, "
            sqlcomm = sqlcomm + "    INSURANCEMASTER, "
            sqlcomm = sqlcomm + "    TPAMASTER , "
            sqlcomm = sqlcomm + "    POLICYMASTER, "
            sqlcomm = sqlcomm + "    SALUTATION, "
            sqlcomm = sqlcomm + "    INSPROCREQDETL, "
            sqlcomm = sqlcomm + "    PRODESCRIPTION "
            sqlcomm = sqlcomm + "  WHERE patient.PT_NO           = INSPROCREQMST.PT_NO "
            sqlcomm = sqlcomm + "  AND INSPROCREQMST.inc_slno    = INSPROCREQDETL.inc_slno "
            sqlcomm = sqlcomm + "  AND INSPROCREQDETL.PD_CODE(+) = PRODESCRIPTION.PD_CODE "
            sqlcomm = sqlcomm + "  AND INSPROCREQMST.do_code     = doctor.do_code "
            sqlcomm = sqlcomm + "  AND PATINSURANCE.INS_SLNO     = INSPROCREQMST.INS_SLNO "
            sqlcomm = sqlcomm + "  AND PATINSURANCE.PT_NO        = INSPROCREQMST.PT_NO "
            ' The (+) outer joins let a row stay when the insurer, TPA or policy master entry is
            ' missing; those columns then come back NULL.
            sqlcomm = sqlcomm + "  AND PATINSURANCE.IN_CODE      = INSURANCEMASTER.IN_CODE(+) "
            sqlcomm = sqlcomm + "  AND PATINSURANCE.TP_CODE      = TPAMASTER.TP_CODE(+) "
            sqlcomm = sqlcomm + "  AND POLICYMASTER.PO_CODE(+)   =PATINSURANCE.PO_CODE "
            sqlcomm = sqlcomm + "  AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "
            sqlcomm = sqlcomm + "  AND patient.SA_CODE           =SALUTATION.SA_CODE "
            ' Chooses which count to test. A request with no IP number is counted through its
            ' visit's outpatient scheme, and one with an IP number through the admission's bed,
            ' room type and inpatient scheme. The request is kept when that count is not zero. For
            ' example, an outpatient request with two marked lines priced in its scheme gives a
            ' count of 2 and is kept.
            sqlcomm = sqlcomm + "  AND DECODE (NVL (IP_NO, '0'), '0', "
            sqlcomm = sqlcomm + "    (SELECT COUNT(*) op "
            sqlcomm = sqlcomm + "    FROM INSPROCREQmst A, "
            sqlcomm = sqlcomm + "      INSPROCREQDETL, "
            sqlcomm = sqlcomm + "      PRODESCRIPTION, "
            sqlcomm = sqlcomm + "      PROGROUP, "
            sqlcomm = sqlcomm + "      visitkey, "
            sqlcomm = sqlcomm + "      schemeop "
            sqlcomm = sqlcomm + "    WHERE A.inc_slno           = INSPROCREQDETL.inc_slno "
            sqlcomm = sqlcomm + "    AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
            sqlcomm = sqlcomm + "    AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
            sqlcomm = sqlcomm + "    AND A.VSC_SLNO             = visitkey.VSC_SLNO "
            sqlcomm = sqlcomm + "    AND visitkey.SC_CODE       = SCHEMEop.SC_CODE "
            sqlcomm = sqlcomm + "    AND INSPROCREQDETL.PD_CODE = SCHEMEop.PD_CODE "
            sqlcomm = sqlcomm + "    AND A.INC_SLNO             = INSPROCREQmst.INC_SLNO "
            ' Only detail lines with INS_MARK 'Y' are counted; a null mark counts as 'N'.
            sqlcomm = sqlcomm + "    AND NVL (INS_MARK, 'N')    = 'Y' "
            sqlcomm = sqlcomm + "    ), "
            ' Inpatient path: admission to bed to room type, then the inpatient scheme must match
            ' on scheme code, room category and procedure code.
            sqlcomm = sqlcomm + "    (SELECT COUNT(*) ip "
            sqlcomm = sqlcomm + "    FROM INSPROCREQmst A, "
            sqlcomm = sqlcomm + "      INSPROCREQDETL, "
            sqlcomm = sqlcomm + "      PRODESCRIPTION, "
            sqlcomm = sqlcomm + "      PROGROUP, "
            sqlcomm = sqlcomm + "      IPADMISS, "
            sqlcomm = sqlcomm + "      SCHEMEIP, "
            sqlcomm = sqlcomm + "      BED, "
            sqlcomm = sqlcomm + "      ROOMTYPE "
            sqlcomm = sqlcomm + "    WHERE A.inc_slno           = INSPROCREQDETL.inc_slno "
            sqlcomm = sqlcomm + "    AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
            sqlcomm = sqlcomm + "    AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
            sqlcomm = sqlcomm + "    AND A.IP_NO                = IPADMISS.IP_NO "
            sqlcomm = sqlcomm + "    AND IPADMISS.BD_CODE       = BED.BD_CODE "
            sqlcomm = sqlcomm + "    AND BED.RT_CODE            = ROOMTYPE.RT_CODE "
            sqlcomm = sqlcomm + "    AND IPADMISS.SC_CODE       = SCHEMEIP.SC_CODE "
            sqlcomm = sqlcomm + "    AND ROOMTYPE.RC_CODE       = SCHEMEIP.RC_CODE "
            sqlcomm = sqlcomm + "    AND INSPROCREQDETL.PD_CODE = SCHEMEIP.PD_CODE "
            sqlcomm = sqlcomm + "    AND A.INC_SLNO             = INSPROCREQmst.INC_SLNO "
            sqlcomm = sqlcomm + "    AND NVL (INS_MARK, 'N')    = 'Y' "
            sqlcomm = sqlcomm + "    ))                        !='0' "
            ' Second placeholder, bound to PT_NO1.
            sqlcomm = sqlcomm + "  AND patient.PT_NO            =? "
            ' Keeps only closed requests; a null INC_CLOSE is treated as 'N' and dropped.
            sqlcomm = sqlcomm + "  AND NVL(INC_CLOSE,'N')      IN('Y') "
            ' This ordering sits inside the inline view. The outer UNION ALL has no ORDER BY of
            ' its own.
            sqlcomm = sqlcomm + "  ORDER BY INSPROCREQMST.INC_SLNO DESC, "
            sqlcomm = sqlcomm + "    INS_SENDDATE1 DESC "
            sqlcomm = sqlcomm + "  ) "
            ' UNION ALL keeps duplicate rows. Each branch must list the same number of columns, in
            ' the same order, with compatible types.
            sqlcomm = sqlcomm + "UNION ALL "
            ' Surgery branch: the columns map booking or request date to RequestDate, planned
            ' surgery date to ApprovedDate, and the surgery description to the procedure column.
            ' The alias Procdure is ignored because names come from the first branch.
            sqlcomm = sqlcomm + "SELECT policyno INS_POLICYNO, "
            sqlcomm = sqlcomm + "  INC_DESC Company, "
            sqlcomm = sqlcomm + "  POC_NAME policy, "
            sqlcomm = sqlcomm + "  BKD_DATE RequestDate, "
            sqlcomm = sqlcomm + "  BKD_DATE1 RequestDate1, "
            sqlcomm = sqlcomm + "  TBD_DATE ApprovedDate, "
            sqlcomm = sqlcomm + "  DOC_NAME Doctor, "
            sqlcomm = sqlcomm + "  PATIENTNO Ptno, "
            sqlcomm = sqlcomm + "  SRC_DESC Procdure, "
            sqlcomm = sqlcomm + "  'SURG' procsurg "
            sqlcomm = sqlcomm + "FROM "
            ' Inline view that formats the dates of the combined surgery rows and exposes
            ' BKD_DATE1 as a DATE for sorting.
            sqlcomm = sqlcomm + "  (SELECT reqtype, "
            sqlcomm = sqlcomm + "    TB_SLNO, "
            sqlcomm = sqlcomm + "    INC_DESC, "
            sqlcomm = sqlcomm + "    policyno, "
            sqlcomm = sqlcomm + "    TPA_NAME, "
            sqlcomm = sqlcomm + "    POC_NAME, "
            sqlcomm = sqlcomm + "    ip_no, "
            sqlcomm = sqlcomm + "    DOC_NAME, "
            sqlcomm = sqlcomm + "    PatientNo, "
            sqlcomm = sqlcomm + "    NSC_DESC, "
            sqlcomm = sqlcomm + "    PTC_PTNAME, "
            sqlcomm = sqlcomm + "    SRC_DESC, "
            ' BKD_DATE and TBD_DATE become dd/MM/yyyy text. BKD_DATE1 keeps a DATE form so the
            ' ORDER BY below sorts chronologically rather than as text.
            sqlcomm = sqlcomm + "    TO_CHAR (BKD_DATE, 'dd/MM/yyyy') BKD_DATE, "
            sqlcomm = sqlcomm + "    TO_DATE (BKD_DATE, 'dd/MM/yyyy') BKD_DATE1, "
            sqlcomm = sqlcomm + "    TO_CHAR (TBD_DATE, 'dd/MM/yyyy') TBD_DATE, "
            sqlcomm = sqlcomm + "    PatientName, "
            sqlcomm = sqlcomm + "    PatientType, "
            sqlcomm = sqlcomm + "    Sex, "
            sqlcomm = sqlcomm + "    Dob, "
            sqlcomm = sqlcomm + "    DayAge, "
            sqlcomm = sqlcomm + "    MonthAge, "
            sqlcomm = sqlcomm + "    PatientPhoto, "
            sqlcomm = sqlcomm + "    YearAge, "
            sqlcomm = sqlcomm + "    PatientMob, "
            sqlcomm = sqlcomm + "    SalDesc, "
            sqlcomm = sqlcomm + "    DOC_ALIAS, "
            sqlcomm = sqlcomm + "    INS_STATUS, "
            sqlcomm = sqlcomm + "    IQC_QUERYASKTO, "
            sqlcomm = sqlcomm + "    sfilepath, "
            sqlcomm = sqlcomm + "    IC_CODE, "
            sqlcomm = sqlcomm + "    apprfilepath, "
            sqlcomm = sqlcomm + "    DO_CODE "
            sqlcomm = sqlcomm + "  FROM "
            ' 'S' rows come from theatre bookings. TB_SLNO is the booking number, and the doctor
            ' is the one in src_1sdocode.
            sqlcomm = sqlcomm + "    (SELECT 'S' reqtype, "
            sqlcomm = sqlcomm + "      THEATBOOK.TB_SLNO, "
            sqlcomm = sqlcomm + "      INSURANCEMASTER.INC_DESC, "
            sqlcomm = sqlcomm + "      PATINSURANCE.INS_POLICYNO policyno, "
            sqlcomm = sqlcomm + "      TPAMASTER.TPA_NAME, "
            sqlcomm = sqlcomm + "      POLICYMASTER.POC_NAME, "
            sqlcomm = sqlcomm + "      THEATBOOK.ip_no, "
            sqlcomm = sqlcomm + "      DOCTOR.DOC_NAME, "
            sqlcomm = sqlcomm + "      THEATBOOK.pt_no PatientNo, "
            sqlcomm = sqlcomm + "      NSC_DESC, "
            sqlcomm = sqlcomm + "      patient.PTC_PTNAME, "
            sqlcomm = sqlcomm + "      SURMAST.SRC_DESC, "
            sqlcomm = sqlcomm + "      THEATBOOK.BKD_DATE BKD_DATE, "
            sqlcomm = sqlcomm + "      THEATBOOK.TBD_DATE TBD_DATE, "
            sqlcomm = sqlcomm + "      patient.PTC_PTNAME PatientName, "
            sqlcomm = sqlcomm + "      patient.PTC_TYPE PatientType, "
            sqlcomm = sqlcomm + "      patient.PTC_SEX Sex, "
            sqlcomm = sqlcomm + "      patient.PTD_DOB Dob, "
            sqlcomm = sqlcomm + "      patient.PTN_DAYAGE DayAge, "
            sqlcomm = sqlcomm + "      patient.PTN_MONTHAGE MonthAge, "
            sqlcomm = sqlcomm + "      patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sqlcomm = sqlcomm + "      patient.PTN_YEARAGE YearAge, "
            sqlcomm = sqlcomm + "      patient.PTC_MOBILE PatientMob, "
            sqlcomm = sqlcomm + "      SALUTATION.SAC_DESC SalDesc, "
            sqlcomm = sqlcomm + "      DOC_ALIAS, "
            ' A null INS_STATUS is reported as 'P'.
            sqlcomm = sqlcomm + "      NVL (INS_STATUS, 'P') INS_STATUS, "
            sqlcomm = sqlcomm + "      (SELECT INS_QUERY.IQC_QUERYASKTO "
            sqlcomm = sqlcomm + "      FROM ins_query "
            sqlcomm = sqlcomm + "      WHERE theatbook.tb_slno=INS_QUERY.IQC_SLNO "
            sqlcomm = sqlcomm + "      AND ROWNUM            <= 1 "
            sqlcomm = sqlcomm + "      ) IQC_QUERYASKTO, "
            ' Surgery rows look up the claim document by IP number only, since these rows always
            ' carry an admission.
            sqlcomm = sqlcomm + "      (SELECT PTC_FILENAME "
            sqlcomm = sqlcomm + "      FROM patdocumentdetl "
            sqlcomm = sqlcomm + "      WHERE patdocumentdetl.IP_NO=THEATBOOK.IP_NO "
            sqlcomm = sqlcomm + "      AND ID_CODE               IN "
            ' Third placeholder, bound to MHCode2.
            sqlcomm = sqlcomm + "        (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? "
            sqlcomm = sqlcomm + "        ) "
            sqlcomm = sqlcomm + "      AND ROWNUM                <= 1 "
            sqlcomm = sqlcomm + "      ) sfilepath, "
            sqlcomm = sqlcomm + "      IC_CODE, "
            sqlcomm = sqlcomm + "      TBC_APPRFILEPATH apprfilepath, "
            sqlcomm = sqlcomm + "      DOCTOR.DO_CODE "
            sqlcomm = sqlcomm + "    FROM THEATBOOK, "
            sqlcomm = sqlcomm + "      SURMAST, "
            sqlcomm = sqlcomm + "      IPADMISS, "
            sqlcomm = sqlcomm + "      BED, "
            sqlcomm = sqlcomm + "      NURSTATION, "
            sqlcomm = sqlcomm + "      patient, "
            sqlcomm = sqlcomm + "      SALUTATION, "
            sqlcomm = sqlcomm + "      DOCTOR, "
            sqlcomm = sqlcomm + "      PATINSURANCE, "
            sqlcomm = sqlcomm + "      INSURANCEMASTER, "
            sqlcomm = sqlcomm + "      TPAMASTER, "
            sqlcomm = sqlcomm + "      POLICYMASTER "
            sqlcomm = sqlcomm + "    WHERE THEATBOOK.SR_CODE              = SURMAST.SR_CODE "
            sqlcomm = sqlcomm + "    AND THEATBOOK.IP_NO                  = IPADMISS.IP_NO "
            sqlcomm = sqlcomm + "    AND THEATBOOK.PT_NO                  = patient.PT_NO "
            sqlcomm = sqlcomm + "    AND patient.SA_CODE                  =SALUTATION.SA_CODE(+) "
            sqlcomm = sqlcomm + "    AND IPADMISS.BD_CODE                 = BED.BD_CODE "
            sqlcomm = sqlcomm + "    AND BED.NS_CODE                      = NURSTATION.NS_CODE "
            sqlcomm = sqlcomm + "    AND THEATBOOK.src_1sdocode           = DOCTOR.DO_CODE "
            ' Insurance is found through the admission's INS_SLNO rather than a request number,
            ' and must belong to the same MH code as the booking.
            sqlcomm = sqlcomm + "    AND PATINSURANCE.INS_SLNO            =IPADMISS.INS_SLNO "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.PT_NO               = THEATBOOK.PT_NO "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.IN_CODE             = INSURANCEMASTER.IN_CODE(+) "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.TP_CODE             = TPAMASTER.TP_CODE(+) "
            sqlcomm = sqlcomm + "    AND POLICYMASTER.PO_CODE(+)          =PATINSURANCE.PO_CODE "
            sqlcomm = sqlcomm + "    AND POLICYMASTER.IN_CODE(+)          = PATINSURANCE.IN_CODE "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.PTC_MHCODE          =THEATBOOK.TBC_MHCODE "
            ' Keeps bookings whose insurance status is 'A' and that are not cancelled. A null
            ' status counts as 'P' and a null cancel flag counts as 'N'.
            sqlcomm = sqlcomm + "    AND NVL (THEATBOOK.INS_STATUS, 'P') IN('A') "
            sqlcomm = sqlcomm + "    AND NVL (THEATBOOK.TB_CANCEL, 'N')   = 'N' "
            sqlcomm = sqlcomm + "    AND IPADMISS.INS_SLNO               IS NOT NULL "
            ' Fourth placeholder, bound to PT_NO2.
            sqlcomm = sqlcomm + "    AND patient.PT_NO                    =? "
            sqlcomm = sqlcomm + "    UNION ALL "
            ' 'R' rows come from surgery requests. SR_SLNO stands in the TB_SLNO position, RQ_DATE
            ' in BKD_DATE, RQ_SURDATE in TBD_DATE, and the requesting doctor in RQ_docode.
            sqlcomm = sqlcomm + "    SELECT 'R' reqtype, "
            sqlcomm = sqlcomm + "      patsurreqmast .SR_SLNO TB_SLNO, "
            sqlcomm = sqlcomm + "      INSURANCEMASTER.INC_DESC INC_DESC, "
            sqlcomm = sqlcomm + "      PATINSURANCE.INS_POLICYNO policyno, "
            sqlcomm = sqlcomm + "      TPAMASTER.TPA_NAME, "
            sqlcomm = sqlcomm + "      POLICYMASTER.POC_NAME, "
            sqlcomm = sqlcomm + "      patsurreqmast.ip_no, "
            sqlcomm = sqlcomm + "      DOCTOR.DOC_NAME, "
            sqlcomm = sqlcomm + "      patsurreqmast.pt_no PatientNo, "
            sqlcomm = sqlcomm + "      NSC_DESC, "
            sqlcomm = sqlcomm + "      patient.PTC_PTNAME, "
            sqlcomm = sqlcomm + "      SURMAST.SRC_DESC, "
            sqlcomm = sqlcomm + "      patsurreqmast.RQ_DATE BKD_DATE, "
            sqlcomm = sqlcomm + "      patsurreqmast.RQ_SURDATE TBD_DATE, "
            sqlcomm = sqlcomm + "      patient.PTC_PTNAME PatientName, "
            sqlcomm = sqlcomm + "      patient.PTC_TYPE PatientType, "
            sqlcomm = sqlcomm + "      patient.PTC_SEX Sex, "
            sqlcomm = sqlcomm + "      patient.PTD_DOB Dob, "
            sqlcomm = sqlcomm + "      patient.PTN_DAYAGE DayAge, "
            sqlcomm = sqlcomm + "      patient.PTN_MONTHAGE MonthAge, "
            sqlcomm = sqlcomm + "      patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sqlcomm = sqlcomm + "      patient.PTN_YEARAGE YearAge, "
            sqlcomm = sqlcomm + "      patient.PTC_MOBILE PatientMob, "
            sqlcomm = sqlcomm + "      SALUTATION.SAC_DESC SalDesc, "
            sqlcomm = sqlcomm + "      DOC_ALIAS, "
            sqlcomm = sqlcomm + "      NVL (patsurreqmast.INS_STATUS, 'P') INS_STATUS, "
            sqlcomm = sqlcomm + "      (SELECT INS_QUERY.IQC_QUERYASKTO "
            sqlcomm = sqlcomm + "      FROM ins_query "
            sqlcomm = sqlcomm + "      WHERE patsurreqmast.sr_slno=INS_QUERY.IQC_SLNO "
            sqlcomm = sqlcomm + "      AND ROWNUM                <= 1 "
            sqlcomm = sqlcomm + "      ) IQC_QUERYASKTO, "
            sqlcomm = sqlcomm + "      (SELECT PTC_FILENAME "
            sqlcomm = sqlcomm + "      FROM patdocumentdetl "
            sqlcomm = sqlcomm + "      WHERE patdocumentdetl.IP_NO=patsurreqmast.IP_NO "
            sqlcomm = sqlcomm + "      AND ID_CODE               IN "
            ' Fifth placeholder, bound to MHCode3.
            sqlcomm = sqlcomm + "        (SELECT INC_CLAIMIDCODE FROM insuranceparam WHERE MH_CODE=? "
            sqlcomm = sqlcomm + "        ) "
            sqlcomm = sqlcomm + "      AND ROWNUM                <= 1 "
            sqlcomm = sqlcomm + "      ) sfilepath, "
            ' Requests have no IC code or approval file, so empty literals fill those positions to
            ' keep both halves of the inner UNION ALL the same width.
            sqlcomm = sqlcomm + "      ''IC_CODE, "
            sqlcomm = sqlcomm + "      '' apprfilepath, "
            sqlcomm = sqlcomm + "      DOCTOR.DO_CODE "
            sqlcomm = sqlcomm + "    FROM patsurreqmast, "
            sqlcomm = sqlcomm + "      SURMAST, "
            sqlcomm = sqlcomm + "      IPADMISS, "
            sqlcomm = sqlcomm + "      BED, "
            sqlcomm = sqlcomm + "      NURSTATION, "
            sqlcomm = sqlcomm + "      patient, "
            sqlcomm = sqlcomm + "      SALUTATION, "
            sqlcomm = sqlcomm + "      DOCTOR, "
            sqlcomm = sqlcomm + "      PATINSURANCE, "
            sqlcomm = sqlcomm + "      INSURANCEMASTER, "
            sqlcomm = sqlcomm + "      TPAMASTER, "
            sqlcomm = sqlcomm + "      POLICYMASTER "
            sqlcomm = sqlcomm + "    WHERE patsurreqmast.SR_CODE              = SURMAST.SR_CODE "
            sqlcomm = sqlcomm + "    AND patsurreqmast.IP_NO                  = IPADMISS.IP_NO "
            sqlcomm = sqlcomm + "    AND patsurreqmast.PT_NO                  = patient.PT_NO "
            sqlcomm = sqlcomm + "    AND patient.SA_CODE                      =SALUTATION.SA_CODE(+) "
            sqlcomm = sqlcomm + "    AND IPADMISS.BD_CODE                     = BED.BD_CODE "
            sqlcomm = sqlcomm + "    AND BED.NS_CODE                          = NURSTATION.NS_CODE "
            sqlcomm = sqlcomm + "    AND patsurreqmast.RQ_docode              = DOCTOR.DO_CODE "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.INS_SLNO                =IPADMISS.INS_SLNO "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.PT_NO                   = patsurreqmast.PT_NO "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.IN_CODE                 = INSURANCEMASTER.IN_CODE(+) "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.TP_CODE                 = TPAMASTER.TP_CODE(+) "
            sqlcomm = sqlcomm + "    AND POLICYMASTER.PO_CODE(+)              =PATINSURANCE.PO_CODE "
            sqlcomm = sqlcomm + "    AND POLICYMASTER.IN_CODE(+)              = PATINSURANCE.IN_CODE "
            sqlcomm = sqlcomm + "    AND PATINSURANCE.PTC_MHCODE              =patsurreqmast.MH_CODE "
            ' Keeps requests with insurance status 'A' whose request status is 'R'; a null request
            ' status counts as 'R'.
            sqlcomm = sqlcomm + "    AND NVL (patsurreqmast.INS_STATUS, 'P') IN('A') "
            sqlcomm = sqlcomm + "    AND NVL (patsurreqmast.RQ_STATUS, 'R')   = 'R' "
            sqlcomm = sqlcomm + "    AND IPADMISS.INS_SLNO                   IS NOT NULL "
            sqlcomm = sqlcomm + "    AND IPADMISS.INS_SLNO                   IS NOT NULL "
            ' Sixth and last placeholder, bound to PT_NO3.
            sqlcomm = sqlcomm + "    AND patient.PT_NO                        =? "
            sqlcomm = sqlcomm + "    ) "
            ' Newest surgery booking or request first, sorted by the DATE column rather than the
            ' text one.
            sqlcomm = sqlcomm + "  ORDER BY BKD_DATE1 DESC "
            sqlcomm = sqlcomm + "  )"

            ' Placeholders are positional in OLE DB, so the six values below must follow the order
            ' in which the ? marks appear in the text (MH, PT, MH, PT, MH, PT). The parameter
            ' names are labels only.
            _OleDbCommand.CommandText = sqlcomm
            _OleDbCommand.Parameters.Clear()
            ' A Nothing argument is sent as an empty string instead of a null parameter value.
            _OleDbCommand.Parameters.AddWithValue("MHCode1", If(MHCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("PT_NO1", If(PT_NO, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("MHCode2", If(MHCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("PT_NO2", If(PT_NO, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("MHCode3", If(MHCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("PT_NO3", If(PT_NO, String.Empty))

            ' DataTable.Load reads every row before the Using block disposes the reader, so the
            ' returned table does not depend on the open reader.
            Using oReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(oReader)
            End Using


            Return dtTable

        Catch ex As Exception
            ' Logs the class name, method name, message and the current request's RawUrl, so these
            ' methods expect to run inside an ASP.NET request. The full exception object is passed
            ' to the log as well.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            ' Callers receive a plain Exception that carries only the message; the original type
            ' and stack trace go only to the log.
            Throw New Exception(ex.Message)
        Finally
            ' Runs on success and on failure, releasing the shared command and connection that
            ' every method in the class reuses.
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region
#Region "GetPatientWiseItemAnalysis"

    ''' <summary>
    ''' Returns one row per visit day for patient PT_NO within the MH code and the Fdate to tdate
    ''' day range. Each row holds the earliest visit, consult and nurse entry times and the latest
    ''' bill times of that day. Only visits with an outpatient consult record are included.
    ''' </summary>
    Public Function GetPatientWiseItemAnalysis(ByVal Fdate As Date, ByVal tdate As Date, ByVal PT_NO As String, ByVal MHCode As String) As DataTable
        Dim sqlcomm As String = ""
        Dim dtTable As New DataTable
        ' Filled from GetClinicalUser and pasted as text in front of the OPPATIENTCONSULT and
        ' Nurse_Assessment table names. It must therefore already contain any separator those
        ' names need.
        Dim VCLN As String = ""

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon

            VCLN = _appSetting.GetClinicalUser()

            ' Outer aggregate over both branches. MIN picks the earliest visit, consult and nurse
            ' entry of the day, and MAX picks the latest bill times. MAX skips NULLs, so billdate
            ' reflects only hospital bills and pharmdate only pharmacy bills. For example, a day
            ' with a hospital bill at 10:00 and a pharmacy bill at 11:00 gives billdate 10:00,
            ' pharmdate 11:00 and bmd_date 11:00.
            sqlcomm = "SELECT vsd_date, "
            sqlcomm = sqlcomm & "  pt_no, "
            sqlcomm = sqlcomm & "  ptc_name, "
            sqlcomm = sqlcomm & "  MIN(VSD_TIME) vsd_time, "
            sqlcomm = sqlcomm & "  MIN(CONSULT_START_DATE) CONSULT_START_DATE, "
            sqlcomm = sqlcomm & "  MAX(bmd_date) bmd_date, "
            sqlcomm = sqlcomm & "  MIN(Ent_Date) Ent_Date, "
            sqlcomm = sqlcomm & "  MAX(billdate) billdate, "
            sqlcomm = sqlcomm & "  MAX(pharmdate) pharmdate "
            sqlcomm = sqlcomm & "FROM "
            ' Hospital-bill branch: bmd_date and billdate both come from billmast, and pharmdate
            ' is NULL.
            sqlcomm = sqlcomm & "  (SELECT TRUNC(visitmast.VSD_DATE) VSD_DATE, "
            sqlcomm = sqlcomm & "    visitmast.PT_NO, "
            sqlcomm = sqlcomm & "    initcap(PTC_PTNAME) PTC_NAME, "
            ' VSD_DATE is truncated to the day for grouping, while VSD_TIME keeps the full
            ' timestamp so MIN can find the first visit of the day.
            sqlcomm = sqlcomm & "    visitmast.VSD_DATE VSD_TIME, "
            sqlcomm = sqlcomm & "    " & VCLN & "OPPATIENTCONSULT.CONSULT_START_DATE, "
            sqlcomm = sqlcomm & "    billmast.BMD_DATE, "
            sqlcomm = sqlcomm & "    " + VCLN + "Nurse_Assessment.Ent_Date, "
            sqlcomm = sqlcomm & "    billmast.bmd_date billdate, "
            sqlcomm = sqlcomm & "    NULL pharmdate "
            sqlcomm = sqlcomm & "  FROM visitmast, "
            sqlcomm = sqlcomm & "    billmast, "
            sqlcomm = sqlcomm & "    " & VCLN & "OPPATIENTCONSULT, "
            sqlcomm = sqlcomm & "    patient, "
            sqlcomm = sqlcomm & "    " + VCLN + "Nurse_Assessment "
            ' Bills and nurse assessments are outer joined, so a visit with neither still appears
            ' with NULL in those columns.
            sqlcomm = sqlcomm & "  WHERE visitmast.VSC_SLNOUNIQ              = billmast.VSC_SLNO(+) "
            sqlcomm = sqlcomm & "  AND " + VCLN + "Nurse_Assessment.Vsc_Slno(+) = Visitmast.Vsc_Slno "
            sqlcomm = sqlcomm & "  AND visitmast.PT_NO                       =patient.PT_NO "
            ' Consult is an inner join, so visits without an OPPATIENTCONSULT row are dropped.
            sqlcomm = sqlcomm & "  AND " & VCLN & "OPPATIENTCONSULT.VSC_SLNO    = visitmast.VSC_SLNO "
            ' Format drops any time of day from Fdate and tdate, and the range covers whole days.
            ' For example, passing the same day for both gives 00:00:00 through 23:59:59 of that
            ' day inclusive.
            sqlcomm = sqlcomm & " and visitmast.VSD_DATE >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sqlcomm = sqlcomm & " and visitmast.VSD_DATE <= To_Date('" & Format(tdate, "dd/MM/yyyy") & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            ' The single placeholder binds one value, so this matches exactly one MH code even
            ' though IN is used. Bound to MHCode1.
            sqlcomm = sqlcomm & "  AND visitmast.MH_CODE                    IN(?) "
            ' Bound to PT_NO1.
            sqlcomm = sqlcomm & "  AND patient.PT_NO                         =? "
            sqlcomm = sqlcomm & "  UNION ALL "
            ' Pharmacy-bill branch: bmd_date and pharmdate come from pbillmast, and billdate is
            ' NULL, so the two bill kinds stay separable after grouping.
            sqlcomm = sqlcomm & "  SELECT TRUNC(visitmast.VSD_DATE) VSD_DATE, "
            sqlcomm = sqlcomm & "    visitmast.PT_NO, "
            sqlcomm = sqlcomm & "    initcap(PTC_PTNAME) HOC_PTNAME, "
            sqlcomm = sqlcomm & "    visitmast.VSD_DATE VSD_TIME, "
            sqlcomm = sqlcomm & "    " & VCLN & "OPPATIENTCONSULT.CONSULT_START_DATE, "
            sqlcomm = sqlcomm & "    pbillmast.bmd_date, "
            sqlcomm = sqlcomm & "    " + VCLN + "Nurse_Assessment.Ent_Date, "
            sqlcomm = sqlcomm & "    NULL billdate, "
            sqlcomm = sqlcomm & "    pbillmast.bmd_date pharmdate "
            sqlcomm = sqlcomm & "  FROM visitmast, "
            sqlcomm = sqlcomm & "    pbillmast, "
            sqlcomm = sqlcomm & "    " & VCLN & "OPPATIENTCONSULT, "
            sqlcomm = sqlcomm & "    patient, "
            sqlcomm = sqlcomm & "    " + VCLN + "Nurse_Assessment "
            sqlcomm = sqlcomm & "  WHERE visitmast.VSC_SLNOUNIQ              = pbillmast.VSC_SLNO(+) "
            sqlcomm = sqlcomm & "  AND " + VCLN + "Nurse_Assessment.Vsc_Slno(+) = Visitmast.Vsc_Slno "
            sqlcomm = sqlcomm & "  AND visitmast.PT_NO                       =patient.PT_NO "
            sqlcomm = sqlcomm & "  AND " & VCLN & "OPPATIENTCONSULT.VSC_SLNO    = visitmast.VSC_SLNO "
            ' In this branch the patient placeholder comes before the MH code placeholder. The
            ' parameter list below follows that order, so moving either condition means reordering
            ' the parameters too.
            sqlcomm = sqlcomm & "  AND patient.PT_NO                         =? "
            sqlcomm = sqlcomm & " and visitmast.VSD_DATE >= To_Date('" & Format(Fdate, "dd/MM/yyyy") & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
            sqlcomm = sqlcomm & " and visitmast.VSD_DATE <= To_Date('" & Format(tdate, "dd/MM/yyyy") & "  23:59:59','dd/MM/yyyy hh24:mi:ss') "
            sqlcomm = sqlcomm & "  AND visitmast.MH_CODE                    IN(?) "
            ' Column 4 is VSD_TIME. This ordering applies inside the inline view only.
            sqlcomm = sqlcomm & "  ORDER BY 4 "
            sqlcomm = sqlcomm & "  ) "
            ' Groups per visit day, patient and name. A patient whose name differs across rows
            ' would be split into separate groups.
            sqlcomm = sqlcomm & "GROUP BY vsd_date, "
            sqlcomm = sqlcomm & "  pt_no, "
            sqlcomm = sqlcomm & "  ptc_name "
            ' Column 4 of the outer select is MIN(VSD_TIME), so days come back in order of their
            ' first visit.
            sqlcomm = sqlcomm & "ORDER BY 4"

            _OleDbCommand.CommandText = sqlcomm
            _OleDbCommand.Parameters.Clear()
            ' Values follow the positional order of the ? marks: MH code, patient, patient, MH
            ' code.
            _OleDbCommand.Parameters.AddWithValue("MHCode1", If(MHCode, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("PT_NO1", If(PT_NO, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("PT_NO2", If(PT_NO, String.Empty))
            _OleDbCommand.Parameters.AddWithValue("MHCode2", If(MHCode, String.Empty))

            Using oReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(oReader)
            End Using

            Return dtTable

        Catch ex As Exception
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

#End Region
    ''' <summary>
    ''' Returns every HOC_HMSSPATH value in the hospital table, one row per hospital row. It takes
    ''' no parameters and applies no filter.
    ''' </summary>
    Public Function gethispath() As DataTable
        Dim sqlcomm As String = ""
        Dim dtTable As New DataTable

        Try
            _sqlCon.ConnectionString = _appSetting.GetConnectionString
            _sqlCon.Open()
            _OleDbCommand.Connection = _sqlCon
            sqlcomm = sqlcomm & " select HOC_HMSSPATH from hospital  "

            _OleDbCommand.CommandText = sqlcomm

            Using oReader As OleDbDataReader = _OleDbCommand.ExecuteReader
                dtTable.Load(oReader)
            End Using


            Return dtTable

        Catch ex As Exception
            ' Same logging and rethrow pattern as the other methods: the details go to the log
            ' file and the caller gets only the message.
            _appSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl() + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name(), ex, "", "")
            Throw New Exception(ex.Message)
        Finally
            _OleDbCommand.Dispose()
            _sqlCon.Dispose()
        End Try

    End Function

End Class
