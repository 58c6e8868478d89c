' Reads pending surgery requests and saves status changes for them, through Oracle SQL sent over
' OleDb. The two read methods build a UNION ALL of two halves. The first half covers requests with
' an admission, joined through IPADMISS, BED and NURSTATION. The second covers requests whose
' IP_NO is null, joined straight to PATIENT. The caller's filter text is appended to each half,
' and the whole result is sorted by requested surgery date, newest first. The save method updates
' each request inside one transaction and, when GetAssessmentEnabled returns "Y", also cancels the
' linked assessment. Each method opens and disposes its own connection; reads return Nothing on
' failure and the save returns False after rolling back.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class TheaterDAL
    ''' <summary>
    ''' _Filter is raw SQL appended after each half's WHERE clause, so it must begin with AND and
    ''' name only columns both halves can resolve; the second half has no IPADMISS, BED or
    ''' NURSTATION. A filter containing "?" would shift the positional parameter binding below.
    ''' </summary>
    Public Function GetSurgeryPendingRequesition(Optional ByVal _Filter As String = "") As DataTable
        Dim ErrorLog As New AppSettings
        Dim DTOList As DataTable
        Dim sqlCmd As OleDbCommand
        Dim sqlConn As OleDbConnection = New OleDbConnection
        sqlCmd = New OleDbCommand
        DTOList = New DataTable
        Dim _Query As String = ""
        Try
            sqlConn.ConnectionString = ErrorLog.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            ' UNION ALL matches columns by position, so the two select lists must stay equal in
            ' count and order; the result takes its column names from this first half.
            _Query = "              SELECT SR_SLNO,"
            _Query += "         PATSURREQMAST.ip_no,NVL(PATSURREQMAST.INS_STATUS,'N') INS_STATUS , "
            _Query += "         IPADMISS.pt_no PT_NO,"
            _Query += "         INITCAP(NSC_ALIAS) NSC_ALIAS,"
            ' The dot is stripped from the salutation and ". " added back, so "Mr." with name
            ' "RAVI" gives "Mr. Ravi" after INITCAP. With no salutation row, the outer join gives
            ' null, which Oracle concatenates as empty, leaving ". Ravi".
            _Query += "         INITCAP(REPLACE(SALUTATION.SAC_ALIAS,'.','')|| '. ' ||IPADMISS.PTC_PTNAME) PTC_PTNAME,"
            _Query += "         PATSURREQMAST.SR_CODE,"
            _Query += "         INITCAP(nvl(SURMAST.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME))SRC_DESC,"
            ' Hours saved on the request win over the surgery master's hours; the second half
            ' reads only the master's hours, with 0 when there are none.
            _Query += "         NVL(PATSURREQMAST.SRN_HOURS,SURMAST.SRN_HOURS) SRN_HOURS,"
            _Query += "         RQ_DATE,"
            _Query += "         RQ_SURDATE,"
            _Query += "         DOC_ALIAS,"
            _Query += "         INITCAP((SELECT REPLACE(SAC_ALIAS,'.','') FROM SALUTATION WHERE SALUTATION.SA_CODE  = DOCTOR.SA_CODE) || '. ' || DOC_NAME ) DOC_NAME ,"
            _Query += "         nvl(PATSURREQMAST.SRC_PRIORITY,'L') SRC_PRIORITY,"
            _Query += "         RQ_STATUS,"
            _Query += "         PATSURREQMAST.PK_CODE,"
            _Query += "         PATSURREQMAST.SR_SLNOUQ,"
            _Query += "         src_srubnsslno,"
            ' This scalar subquery must find at most one package row per PK_CODE, or Oracle raises
            ' an error and the method returns Nothing.
            _Query += "         src_circnsslno, (select INITCAP(PACKAGEMASTER.PKC_DESC) from packagemaster where PACKAGEMASTER.PK_CODE=PATSURREQMAST.PK_CODE) Package,"
            ' A null status reads as 'Requested'; a code outside R, A, C and S gives a null Staus.
            _Query += "         decode(nvl(rq_status,'R'),'R','Requested','A','Acknowledged','C','Cancelled','S','Scheduled') Staus,"
            _Query += "          nvl(IPADMISS.PTC_SEX,'O') PTC_SEX,nvl(IPADMISS.PTN_DAYAGE,0) PTN_DAYAGE,nvl(IPADMISS.PTN_MONTHAGE,0) PTN_MONTHAGE,nvl(IPADMISS.PTN_YEARAGE,0) PTN_YEARAGE,"
            ' In Oracle '' is null, so NVL(x,'') changes nothing and missing parts simply leave
            ' empty slots; four null address lines give ",,,".
            _Query += "          nvl(IPADMISS.PTC_LOADD1,'')||','||nvl(IPADMISS.PTC_LOADD2,'')||','||nvl(IPADMISS.PTC_LOADD3,'')||','||nvl(IPADMISS.PTC_LOADD4,'') Address,"
            _Query += " PATSURREQMAST.RQ_DOCODE,PATSURREQMAST.SR_SLNOUQ,SALUTATION.SAC_ALIAS,nvl(SURTYPE.STC_DESC,'')STC_DESC, PATSURREQMAST.SRC_REMARKS Remarks,NVL(PTC_PTTYPE,'NO')PTC_TYPE"
            ' Either branch yields a column named SRC_ASSESSTATUS, so callers can always read it;
            ' the setting is checked again for the second half.
            If GetAssessmentEnabled() = "Y" Then
                _Query += " ,PATSURREQMAST.SRC_ASSESSTATUS,"
            Else
                _Query += " ,'N' SRC_ASSESSTATUS,"
            End If
            ' XMLAGG joins one "Dr.Name(Role)," piece per surgeon row of type 'SR'. RTRIM drops
            ' the last comma, and REPLACE removes "(None)" for rows with no resource type. Two
            ' surgeons give "Dr.A(Chief Surgeon),Dr.B(Guest Surgeon)"; an unlisted code gives
            ' "Dr.A()".
            _Query += "(SELECT REPLACE(RTRIM (XMLAGG (XMLELEMENT (e, 'Dr.' "
            _Query += "  ||initcap(DOCTOR.DOC_NAME) "
            _Query += "  ||'(' "
            _Query += "  ||DECODE (NVL(patsurreqresourcedetl.SRC_RESOURCETYPE, 'NONE'), "
            _Query += "    'CHEIFSURG', 'Chief Surgeon', "
            _Query += "    'ASTSURG01', 'Assistant Surgeon01', "
            _Query += "    'ASTSURG02', 'Assistant Surgeon02', "
            _Query += "    'ASTSURG03', 'Assistant Surgeon03', "
            _Query += "    'GUSTSURG', 'Guest Surgeon',"
            _Query += "    'NONE', 'None') "
            _Query += "  ||')' "
            _Query += "  || ',')).EXTRACT ('//text()'), ','),'(None)','') DOC_NAME"
            _Query += "      FROM PATSURREQRESOURCEDETL, doctor "
            _Query += "   WHERE     PATSURREQRESOURCEDETL.SR_SLNO =PATSURREQMAST.SR_SLNO "
            _Query += "         AND SRC_TYPE = 'SR' "
            _Query += "         AND DOCTOR.DO_CODE = PATSURREQRESOURCEDETL.DO_CODE "
            _Query += "  GROUP BY SR_SLNO) DocName,NVL(PATSURREQMAST.SRC_RESCHEDULE,'N') SRC_RESCHEDULE,Anc_Desc,PATSURREQMAST.AN_CODE,PRN_PRIORITYSLNO, "
            _Query += " PRN_STOPMEDICINEDAYS, nvl(PRC_ANTICOAGMEDICATION,'N') PRC_ANTICOAGMEDICATION , PRC_MEDICINES,nvl(PATSURREQMAST.PRC_PRIMARY,'Y') PrimarySurgery, "
            ' Counts the requests whose SR_SLNOUQ points at this request's SR_SLNO.
            _Query += " (select count(SR_SLNO) from PATSURREQMAST mast where mast.SR_SLNOUQ=PATSURREQMAST.SR_SLNO) Surgerycnt "
            _Query += "    FROM PATSURREQMAST,"
            _Query += "         SURMAST,"
            _Query += "         IPADMISS,"
            _Query += "         BED,"
            _Query += "         NURSTATION,"
            _Query += "         PATIENT,"
            _Query += "         DOCTOR,"
            _Query += "         SALUTATION,"
            _Query += "         SURTYPE,Anestype"
            ' SURMAST, DOCTOR, SALUTATION, SURTYPE and ANESTYPE are outer joins, so missing master
            ' rows only blank their columns. IPADMISS, PATIENT, BED and NURSTATION are inner
            ' joins, so an admission without a matching bed or station drops the request.
            _Query += "   WHERE     PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+)"
            _Query += "         AND PATSURREQMAST.IP_NO = IPADMISS.IP_NO"
            _Query += "         AND PATSURREQMAST.PT_NO = PATIENT.PT_NO"
            _Query += "         AND IPADMISS.BD_CODE = BED.BD_CODE"
            ' OleDb binds "?" markers by position, so each AddWithValue must come in the same
            ' order as its marker; this is the first of the two.
            _Query += "         AND PATSURREQMAST.MH_CODE     = ? "
            ' A missing HoCode session value makes ToString throw, which the Catch turns into a
            ' Nothing result.
            sqlCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
            _Query += "         AND BED.NS_CODE = NURSTATION.NS_CODE"
            _Query += "         AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE(+)    "
            _Query += "         AND IPADMISS.SA_CODE = SALUTATION.SA_CODE(+)    "
            _Query += "         AND SURMAST.ST_CODE = SURTYPE.ST_CODE(+)    "
            _Query += "         AND PATSURREQMAST.An_Code = Anestype.An_Code(+)    "

            If _Filter.Trim.Length > 0 Then
                _Query += _Filter
            End If

            ' The second half lists requests with no inpatient number. Its '' literals stand in
            ' for ip_no and NSC_ALIAS, which have no source here.
            _Query += "  UNION ALL"
            _Query += "  SELECT SR_SLNO,"
            _Query += "                      '', NVL(PATSURREQMAST.INS_STATUS,'N') INS_STATUS ,"
            _Query += "         PATSURREQMAST.pt_no PT_NO,"
            _Query += "                      '',"
            _Query += "         INITCAP(REPLACE(SALUTATION.SAC_ALIAS,'.','')|| '. ' ||PATIENT.PTC_PTNAME) PTC_PTNAME, "
            _Query += "         PATSURREQMAST.SR_CODE,"
            _Query += "         INITCAP(nvl(SURMAST.SRC_DESC,PATSURREQMAST.PRC_SURGERYNAME))SRC_DESC,"
            _Query += "         NVL(SURMAST.SRN_HOURS,0) SRN_HOURS,"
            _Query += "         RQ_DATE,"
            _Query += "         RQ_SURDATE,"
            _Query += "         DOC_ALIAS,"
            _Query += "         INITCAP((SELECT REPLACE(SAC_ALIAS,'.','') FROM SALUTATION WHERE SALUTATION.SA_CODE  = DOCTOR.SA_CODE) || '. ' || DOC_NAME ) DOC_NAME,"
            _Query += "         nvl(PATSURREQMAST.SRC_PRIORITY,'L') SRC_PRIORITY,"
            _Query += "         RQ_STATUS,"
            _Query += "         PATSURREQMAST.PK_CODE,"
            _Query += "         PATSURREQMAST.SR_SLNOUQ,"
            _Query += "         src_srubnsslno,"
            _Query += "         src_circnsslno, (select INITCAP(PACKAGEMASTER.PKC_DESC) from packagemaster where PACKAGEMASTER.PK_CODE=PATSURREQMAST.PK_CODE) Package,"
            _Query += "   decode(nvl(rq_status,'R'),'R','Requested','A','Acknowledged','C','Cancelled','S','Scheduled') Staus,"
            _Query += "          nvl(PTC_SEX,'O') PTC_SEX,nvl(PTN_DAYAGE,0) PTN_DAYAGE,nvl(PTN_MONTHAGE,0) PTN_MONTHAGE,nvl(PTN_YEARAGE,0) PTN_YEARAGE,"
            _Query += "          nvl(PTC_LOADD1,'')||','||nvl(PTC_LOADD2,'')||','||nvl(PTC_LOADD3,'')||','||nvl(PTC_LOADD4,'') Address,"
            _Query += "  PATSURREQMAST.RQ_DOCODE,PATSURREQMAST.SR_SLNOUQ,SALUTATION.SAC_ALIAS,SURTYPE.STC_DESC, PATSURREQMAST.SRC_REMARKS Remarks,NVL(PTC_PTTYPE,'NO') PTC_TYPE"
            If GetAssessmentEnabled() = "Y" Then
                _Query += " ,PATSURREQMAST.SRC_ASSESSTATUS,"
            Else
                _Query += " ,'N' SRC_ASSESSTATUS,"
            End If
            _Query += "  (SELECT REPLACE(RTRIM (XMLAGG (XMLELEMENT (e, 'Dr.' "
            _Query += "  ||initcap(DOCTOR.DOC_NAME) "
            _Query += "  ||'(' "
            _Query += "  ||DECODE (NVL (PATSURREQRESOURCEDETL.SRC_RESOURCETYPE, 'NONE'), "
            _Query += "    'CHEIFSURG', 'Chief Surgeon', "
            _Query += "    'ASTSURG01', 'Assistant Surgeon01', "
            _Query += "    'ASTSURG02', 'Assistant Surgeon02', "
            _Query += "    'ASTSURG03', 'Assistant Surgeon03', "
            _Query += "    'GUSTSURG', 'Guest Surgeon',"
            _Query += "    'NONE', 'None') "
            _Query += "  ||')' "
            _Query += "  || ',')).EXTRACT ('//text()'), ','),'(None)','') DOC_NAME"
            _Query += "      FROM PATSURREQRESOURCEDETL, doctor "
            _Query += "   WHERE     PATSURREQRESOURCEDETL.SR_SLNO =PATSURREQMAST.SR_SLNO "
            _Query += "         AND SRC_TYPE = 'SR' "
            _Query += "         AND DOCTOR.DO_CODE = PATSURREQRESOURCEDETL.DO_CODE "
            _Query += "  GROUP BY SR_SLNO) DocName,NVL(PATSURREQMAST.SRC_RESCHEDULE,'N') SRC_RESCHEDULE,Anc_Desc,PATSURREQMAST.AN_CODE,PRN_PRIORITYSLNO, "
            _Query += " PRN_STOPMEDICINEDAYS, nvl(PRC_ANTICOAGMEDICATION,'N') PRC_ANTICOAGMEDICATION , PRC_MEDICINES,nvl(PATSURREQMAST.PRC_PRIMARY,'Y') PrimarySurgery, "
            _Query += " (select count(SR_SLNO) from PATSURREQMAST mast where mast.SR_SLNOUQ=PATSURREQMAST.SR_SLNO) Surgerycnt "
            _Query += "    FROM PATSURREQMAST,"
            _Query += "         SURMAST,"
            _Query += "         PATIENT,"
            _Query += "         DOCTOR,"
            _Query += "         SALUTATION,"
            _Query += "         SURTYPE,Anestype"
            _Query += "   WHERE     PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+)"
            _Query += "         AND PATSURREQMAST.PT_NO = PATIENT.PT_NO"
            _Query += "         AND PATSURREQMAST.IP_NO IS NULL"
            _Query += "         AND PATSURREQMAST.MH_CODE     = ? "
            ' Second positional parameter, bound to the MH_CODE marker of this half.
            sqlCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString)
            _Query += "         AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE(+)        "
            _Query += "         AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+)        "
            _Query += "         AND SURMAST.ST_CODE = SURTYPE.ST_CODE(+)        "
            _Query += "         AND PATSURREQMAST.An_Code = Anestype.An_Code(+)    "

            ' The same filter text is applied again so both halves are narrowed alike.
            If _Filter.Trim.Length > 0 Then
                _Query += _Filter
            End If
            ' This ORDER BY sorts the whole union, not just the second half.
            _Query += "  ORDER BY RQ_SURDATE DESC"
            sqlCmd.CommandText = _Query
            Using dr = sqlCmd.ExecuteReader
                DTOList.Load(dr)
            End Using

            ' The Finally block closes again; Close on an already closed OleDbConnection does
            ' nothing.
            sqlConn.Close()
            Return DTOList
        Catch ex As Exception
            ErrorLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Failure returns Nothing while no matching rows returns an empty table, so callers
            ' must test for Nothing first.
            Return Nothing
        Finally
            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()
            ErrorLog = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Same union shape as the requisition list but with no hospital-code restriction, no surgeon
    ''' list and no assessment column, so it sends no parameters. Unless _Filter narrows it, rows
    ''' from every MH_CODE are returned. It adds the nursing station description and bed number, and
    ''' Remarks is always empty.
    ''' </summary>
    Public Function GetSurgeryPendingReportData(Optional ByVal _Filter As String = "") As DataTable
        Dim ErrorLog As New AppSettings
        Dim DTOList As DataTable
        Dim sqlCmd As OleDbCommand
        Dim sqlConn As OleDbConnection = New OleDbConnection
        sqlCmd = New OleDbCommand
        DTOList = New DataTable
        Dim _Query As String = ""
        Try
            sqlConn.ConnectionString = ErrorLog.GetConnectionString()
            sqlConn.Open()
            sqlCmd.Connection = sqlConn
            _Query = "SELECT SR_SLNO, "
            _Query += "      PATSURREQMAST.ip_no, "
            _Query += "      IPADMISS.pt_no PT_NO, "
            _Query += "      NSC_ALIAS, "
            _Query += "      NURSTATION.NSC_DESC, "
            ' The anaesthesia description comes from a scalar subquery instead of a join, so it
            ' must find at most one ANESTYPE row per code.
            _Query += "      (select ANESTYPE.ANC_DESC from ANESTYPE where AN_CODE=PATSURREQMAST.AN_CODE) ANC_DESC, "
            _Query += "      IPADMISS.PTC_PTNAME, "
            _Query += "      PATSURREQMAST.SR_CODE, "
            _Query += "      SURMAST.SRC_DESC, "
            ' Unlike the requisition list, hours here come only from the surgery master, with 0
            ' when absent.
            _Query += "      NVL (SURMAST.SRN_HOURS, 0) SRN_HOURS, "
            _Query += "      RQ_DATE, "
            _Query += "      RQ_SURDATE, "
            _Query += "      DOC_ALIAS, "
            _Query += "      doc_name, "
            _Query += "      NVL (PATSURREQMAST.SRC_PRIORITY, 'L') SRC_PRIORITY, "
            _Query += "      RQ_STATUS, "
            _Query += "      PATSURREQMAST.PK_CODE, "
            _Query += "      PATSURREQMAST.SR_SLNOUQ, "
            _Query += "      src_srubnsslno, "
            _Query += "      src_circnsslno, "
            _Query += "      (SELECT PACKAGEMASTER.PKC_DESC "
            _Query += "         FROM packagemaster "
            _Query += "        WHERE PACKAGEMASTER.PK_CODE = PATSURREQMAST.PK_CODE) "
            _Query += "         Package, "
            _Query += "      DECODE (NVL (rq_status, 'R'), "
            _Query += "              'R', 'Requested', "
            _Query += "              'A', 'Acknowledged', "
            _Query += "              'C', 'Cancelled', "
            _Query += "              'S', 'Scheduled') "
            _Query += "         Staus, "
            _Query += "      NVL (IPADMISS.PTC_SEX, 'O') PTC_SEX, "
            _Query += "      NVL (IPADMISS.PTN_DAYAGE, 0) PTN_DAYAGE, "
            _Query += "      NVL (IPADMISS.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            _Query += "      NVL (IPADMISS.PTN_YEARAGE, 0) PTN_YEARAGE, "
            _Query += "         NVL (IPADMISS.PTC_LOADD1, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (IPADMISS.PTC_LOADD2, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (IPADMISS.PTC_LOADD3, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (IPADMISS.PTC_LOADD4, '') "
            _Query += "         Address, "
            _Query += "      PATSURREQMAST.RQ_DOCODE, "
            _Query += "      PATSURREQMAST.SR_SLNOUQ, "
            _Query += "      SALUTATION.SAC_ALIAS, "
            _Query += "      NVL (SURTYPE.STC_DESC, '') STC_DESC, "
            _Query += "      '' Remarks, "
            _Query += "      NVL (PTC_PTTYPE, 'NO') PTC_TYPE,"
            ' BED.BDC_NO is the last column; the second half supplies '' at this position.
            _Query += "BED.BDC_NO "
            _Query += " FROM PATSURREQMAST, "
            _Query += "      SURMAST, "
            _Query += "      IPADMISS, "
            _Query += "      BED, "
            _Query += "      NURSTATION, "
            _Query += "      PATIENT, "
            _Query += "      DOCTOR, "
            _Query += "      SALUTATION, "
            _Query += "      SURTYPE"
            _Query += " WHERE     PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+) "
            _Query += "      AND PATSURREQMAST.IP_NO = IPADMISS.IP_NO "
            _Query += "      AND PATSURREQMAST.PT_NO = PATIENT.PT_NO "
            _Query += "      AND IPADMISS.BD_CODE = BED.BD_CODE "
            _Query += "      AND BED.NS_CODE = NURSTATION.NS_CODE "
            _Query += "      AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE(+) "
            _Query += "      AND IPADMISS.SA_CODE = SALUTATION.SA_CODE(+) "
            _Query += "      AND SURMAST.ST_CODE = SURTYPE.ST_CODE(+) "
            ' The filter follows the first half's joins directly, so it has to supply its own
            ' leading AND.
            _Query += "     "

            If _Filter.Trim.Length > 0 Then
                _Query += _Filter
            End If

            _Query += "  UNION ALL"
            _Query += " SELECT SR_SLNO, "
            _Query += "      '', "
            _Query += "      PATSURREQMAST.pt_no PT_NO, "
            ' These three empties fill the NSC_ALIAS, NSC_DESC and ANC_DESC positions, which only
            ' the admitted half can fill.
            _Query += "      '','','', "
            _Query += "      PTC_PTNAME, "
            _Query += "      PATSURREQMAST.SR_CODE, "
            _Query += "      SURMAST.SRC_DESC, "
            _Query += "      NVL (SURMAST.SRN_HOURS, 0) SRN_HOURS, "
            _Query += "      RQ_DATE, "
            _Query += "      RQ_SURDATE, "
            _Query += "      DOC_ALIAS, "
            _Query += "      doc_name, "
            _Query += "      NVL (PATSURREQMAST.SRC_PRIORITY, 'L') SRC_PRIORITY, "
            _Query += "      RQ_STATUS, "
            _Query += "      PATSURREQMAST.PK_CODE, "
            _Query += "      PATSURREQMAST.SR_SLNOUQ, "
            _Query += "      src_srubnsslno, "
            _Query += "      src_circnsslno, "
            _Query += "      (SELECT PACKAGEMASTER.PKC_DESC "
            _Query += "         FROM packagemaster "
            _Query += "        WHERE PACKAGEMASTER.PK_CODE = PATSURREQMAST.PK_CODE) "
            _Query += "         Package, "
            _Query += "      DECODE (NVL (rq_status, 'R'), "
            _Query += "              'R', 'Requested', "
            _Query += "              'A', 'Acknowledged', "
            _Query += "              'C', 'Cancelled', "
            _Query += "              'S', 'Scheduled') "
            _Query += "         Staus, "
            _Query += "      NVL (PTC_SEX, 'O') PTC_SEX, "
            _Query += "      NVL (PTN_DAYAGE, 0) PTN_DAYAGE, "
            _Query += "      NVL (PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            _Query += "      NVL (PTN_YEARAGE, 0) PTN_YEARAGE, "
            _Query += "         NVL (PTC_LOADD1, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (PTC_LOADD2, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (PTC_LOADD3, '') "
            _Query += "      || ',' "
            _Query += "      || NVL (PTC_LOADD4, '') "
            _Query += "         Address, "
            _Query += "      PATSURREQMAST.RQ_DOCODE, "
            _Query += "      PATSURREQMAST.SR_SLNOUQ, "
            _Query += "      SALUTATION.SAC_ALIAS, "
            _Query += "      SURTYPE.STC_DESC, "
            _Query += "      '' Remarks, "
            ' The trailing '' keeps the column count equal to the first half's BDC_NO.
            _Query += "      NVL (PTC_PTTYPE, 'NO') PTC_TYPE,'' "
            _Query += " FROM PATSURREQMAST, "
            _Query += "      SURMAST, "
            _Query += "      PATIENT, "
            _Query += "      DOCTOR, "
            _Query += "      SALUTATION, "
            _Query += "      SURTYPE"
            _Query += " WHERE     PATSURREQMAST.SR_CODE = SURMAST.SR_CODE(+) "
            _Query += "      AND PATSURREQMAST.PT_NO = PATIENT.PT_NO "
            _Query += "      AND PATSURREQMAST.IP_NO IS NULL "
            _Query += "      AND PATSURREQMAST.RQ_DOCODE = DOCTOR.DO_CODE(+) "
            _Query += "      AND PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "
            _Query += "      AND SURMAST.ST_CODE = SURTYPE.ST_CODE(+)  "

            If _Filter.Trim.Length > 0 Then
                _Query += _Filter
            End If
            ' Sorts the combined rows by requested surgery date, newest first.
            _Query += " ORDER BY RQ_SURDATE DESC"
            sqlCmd.CommandText = _Query
            Using dr = sqlCmd.ExecuteReader
                DTOList.Load(dr)
            End Using

            sqlConn.Close()
            Return DTOList
        Catch ex As Exception
            ErrorLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlConn.Close()
            sqlCmd.Dispose()
            sqlConn.Dispose()
            ErrorLog = Nothing
        End Try
    End Function
    ''' <summary>
    ''' Applies remarks and status to every listed request in one transaction: either all updates
    ''' commit or none do. Opening the connection and starting the transaction happen before the
    ''' Try, so failures there reach the caller as exceptions rather than False. An empty list
    ''' commits nothing and returns True.
    ''' </summary>
    Public Function SavePendingSurgeryRequestStatus(DTOList As List(Of PendingSurreqDTO)) As Boolean
        Dim ErrorLog As New AppSettings
        Dim sqlCmd As New OleDbCommand
        Dim sqlConn As New OleDbConnection
        Dim sqlTran As OleDbTransaction
        Dim _Query As String = ""
        Dim cnt As Object
        sqlConn.ConnectionString = ErrorLog.GetConnectionString()
        sqlConn.Open()
        sqlCmd.Connection = sqlConn
        'Start a local transaction
        sqlTran = sqlConn.BeginTransaction()
        sqlCmd.Transaction = sqlTran
        Try
            For Each PendingSurreq As PendingSurreqDTO In DTOList
                ' The same command object is reused for every statement, so Parameters.Clear is
                ' needed before each new binding or stale values would be sent.
                _Query = " update PATSURREQMAST SET RQC_CANCELREMARKS=?, rq_status =? WHERE sr_slno =? "
                sqlCmd.CommandText = _Query
                sqlCmd.Parameters.Clear()
                ' Null remarks and status are sent as empty strings.
                sqlCmd.Parameters.AddWithValue("?", If(PendingSurreq.Remarks, ""))
                sqlCmd.Parameters.AddWithValue("?", If(CStr(PendingSurreq.Status), ""))
                ' A null SrSlno makes Trim throw, which rolls back the whole batch.
                sqlCmd.Parameters.AddWithValue("?", PendingSurreq.SrSlno.Trim)
                ' Zero affected rows means no request has this number; throwing here makes the
                ' Catch roll back every earlier update in the batch.
                If sqlCmd.ExecuteNonQuery <= 0 Then
                    Throw New Exception("Failed to update PATSURREQMAST from pending sur resquest Updation")
                End If
                ' The setting is read once per item, inside the loop.
                If GetAssessmentEnabled() = "Y" Then
                    _Query = " SELECT PAN_CODE FROM PATSURREQMAST WHERE sr_slno =? "
                    sqlCmd.CommandText = _Query
                    sqlCmd.Parameters.Clear()
                    sqlCmd.Parameters.AddWithValue("?", PendingSurreq.SrSlno.Trim)
                    ' ExecuteScalar returns Nothing when no row matches and DBNull when PAN_CODE
                    ' is null; both skip the assessment update. The read runs inside the
                    ' transaction, so it sees this batch's uncommitted changes.
                    cnt = sqlCmd.ExecuteScalar
                    If Not IsNothing(cnt) And Not IsDBNull(cnt) Then
                        ' The assessment update's row count is not checked, so a PAN_CODE with no
                        ' assessment row does not abort the batch.
                        _Query = "update  PATIENTASSESSMENT set PAC_CANCEL='Y' ,PAC_CANCELREMARKS=? where PATIENTASSESSMENT.PAN_CODE=?"
                        sqlCmd.CommandText = _Query
                        sqlCmd.Parameters.Clear()
                        sqlCmd.Parameters.AddWithValue("?", If(PendingSurreq.Remarks, ""))
                        sqlCmd.Parameters.AddWithValue("?", CStr(cnt))
                        sqlCmd.ExecuteNonQuery()
                    End If
                End If
            Next
            ' Commit happens only after every item succeeded.
            sqlTran.Commit()
            sqlConn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes all updates made for earlier items in the list, not just the failing
            ' one.
            sqlTran.Rollback()
            ErrorLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCmd.Dispose()
            sqlConn.Dispose()
        End Try

    End Function

End Class
