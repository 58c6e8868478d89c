' Builds and runs one Oracle query over OLE DB that lists a patient's uncancelled procedure
' requests against insurance within a date range, with status text, doctor, insurer, TPA, policy
' and the visit or admission date. Two switches pick the shape of the SQL. The "Multi" app setting
' and the "CentralHospital" session value together select either a union query that also filters
' policies by the session hospital code, or a single query. The IPOP argument selects outpatient
' (visit) or inpatient (admission) joins. Values for "?" placeholders are added in the order the
' placeholders appear, since OLE DB binds them by position.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web



Partial Public Class InsuranceDAL


#Region "APR 2-2016"
    ''' <summary>
    ''' Returns rows numbered in slno from 1, with VSD_DATE as dd/MM/yyyy text and VSD_DATE1 as the
    ''' raw date. An empty docode adds no doctor filter. IPOP must be "OP" or "IP"; any other value
    ''' leaves the inner select empty, so execution fails and Nothing is returned. No matching
    ''' requests gives a DataTable with columns but no rows, which callers must tell apart from
    ''' Nothing.
    ''' </summary>
    Public Function GetProcedureDetailsByVisit(ByVal patNo As String, ByVal pasfrmdate As DateTime, ByVal pastodate As DateTime, Optional ByVal docode As String = "", Optional ByVal SelType As String = "V", Optional ByVal IPOP As String = "OP") As DataTable
        ' AppSettings supplies both the connection string and the error logging used in the Catch.
        Dim config As AppSettings = New AppSettings()
        Dim ocon As OleDbConnection = New OleDbConnection()
        Dim orcomm As OleDbCommand = New    OleDbCommand()
        Dim otable As New DataTable
        Dim odata As DataTable
        Dim stQry As String
        Dim strtxtfile As String = ""
        stQry = ""
        Dim strwhere As String = ""
        Dim strHospital As String
        ' The "Multi" setting defaults to "N" when absent, so the union query is reached only when
        ' the setting is explicitly "Y".
        strHospital = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(strHospital) Then
            strHospital = "N"
        End If

        Try
            ocon.ConnectionString = config.GetConnectionString
            ocon.Open()
            orcomm.Connection = ocon
            ''changes for centraling
            Dim ctsession As Object = HttpContext.Current.Session("CentralHospital")
            otable.Clear()
            ' Both the setting and the session value must be "Y". Otherwise the Else branch runs,
            ' which does not split on TPA and does not filter policies by hospital code.
            If (strHospital = "Y" And ctsession = "Y") Then

                ' slno numbers rows by VSD_DATE1 descending, the same key as the final ORDER BY,
                ' so row 1 is the latest visit or admission.
                stQry = "SELECT row_number () over (order by VSD_DATE1 desc )slno, "

                stQry = stQry & "  INC_SLNO , "
                stQry = stQry & "  STATUS, "
                stQry = stQry & "  TO_CHAR(VSD_DATE,'dd/MM/yyyy') VSD_DATE, "
                ' VSD_DATE1 stays a date because VSD_DATE becomes dd/MM/yyyy text. Sorting that
                ' text would compare day of month first, putting day 31 of any month above day 01
                ' of a later one.
                stQry = stQry & "  VSD_DATE1, "
                stQry = stQry & "  INS_DATE, "
                stQry = stQry & "  initcap(Doc_name)Doc_name, "
                stQry = stQry & "  initcap(INC_DESC) INC_DESC, "
                stQry = stQry & "  initcap(TPA_NAME)TPA_NAME, "
                stQry = stQry & "  initcap(POC_NAME)POC_NAME,VSC_SLNO,do_code "
                stQry = stQry & "FROM "
                stQry = stQry & "  ("

                ' First arm of the union: requests whose patient insurance has a TPA code, joined
                ' to TPAMASTER so TPA_NAME is filled.
                If IPOP = "OP" Then


                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "    INS_DATE, "
                    stQry = stQry & "    INSPROCREQmst.pt_no, "
                    stQry = stQry & "    VISITMAST.vsd_date, "
                    ' The visit date is selected twice so the outer query can format one copy and
                    ' sort on the other.
                    stQry = stQry & "    VISITMAST.vsd_date vsd_date1, "

                    ' Maps the single-letter INC_CLOSE code to a label. A code outside the list
                    ' yields null, since this DECODE has no default.
                    stQry = stQry & "    DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & "    initcap(Doctor.Doc_name) Doc_name, "
                    stQry = stQry & "    initcap(INSURANCEMASTER.INC_DESC) INC_DESC, "
                    stQry = stQry & "  initcap(TPAMASTER.TPA_NAME) TPA_NAME, "
                    stQry = stQry & "    POLICYMASTER.POC_NAME,visitmast.vsc_slno,Doctor.do_code "
                    stQry = stQry & "  FROM INSPROCREQmst, "
                    stQry = stQry & "    visitkey, "
                    stQry = stQry & "    VISITMAST, "
                    stQry = stQry & "    Doctor, "
                    stQry = stQry & "    PATINSURANCE, "
                    stQry = stQry & "    INSURANCEMASTER, "
                    stQry = stQry & "    TPAMASTER , "
                    stQry = stQry & "    POLICYMASTER "
                    stQry = stQry & "  WHERE "
                    ' Outpatient requests link to visitkey by VSC_SLNO and to VISITMAST through
                    ' its VSC_SLNOUNIQ column, so a request without a matching visit drops out.
                    stQry = stQry & "  INSPROCREQmst.VSC_SLNO   = visitkey.VSC_SLNO "
                    stQry = stQry & "  AND VISITMAST.VSC_SLNOUNIQ   =INSPROCREQMST.VSC_SLNO "

                    ' The range bounds are written into the SQL text, not bound. The from-date is
                    ' taken at 00:00:00 and the to-date at 23:59:59, so any time part of the
                    ' arguments is ignored and both end days count whole. InvariantCulture keeps
                    ' '/' as the separator, matching the TO_DATE mask whatever the server locale.
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss') "
                    ' OLE DB binds "?" by position, so each AddWithValue must follow the text it
                    ' belongs to. With docode given, this arm binds four values (patient,
                    ' hospital, doctor, policy hospital) and the whole union binds eight; without
                    ' docode it binds three and six.
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    ' HoCode is read with ToString, so a missing session value raises an exception
                    ' that lands in the Catch and returns Nothing. The policy filter below uses
                    ' Convert.ToString, which yields an empty string instead.
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())


                    stQry = stQry & "  AND Doctor.do_code      =INSPROCREQmst.Do_code "

                    ' An empty docode leaves out both the clause and its parameter, keeping
                    ' placeholders and values in step.
                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If

                    stQry = stQry & "  AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "  AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    ' (+) is Oracle's outer-join marker here. The insurer master is optional, so a
                    ' missing insurer leaves INC_DESC null without dropping the row.
                    stQry = stQry & "  AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    ' The TPA join in this arm is inner, so only insurance records whose TPA code
                    ' exists in TPAMASTER appear here. Records with no TPA code come from the
                    ' second arm.
                    stQry = stQry & "  AND PATINSURANCE.TP_CODE is not null "
                    stQry = stQry & "  AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                    ' The policy is optional and matched on both policy and TPA code, so POC_NAME
                    ' is null when no such policy exists.
                    stQry = stQry & "  AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "
                    stQry = stQry & "AND POLICYMASTER.TP_CODE(+)   = PATINSURANCE.TP_CODE "

                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    ' The (+) on mh_code makes the hospital filter part of the outer join. A
                    ' policy under another hospital code counts as no match (POC_NAME null) rather
                    ' than removing the request.
                    stQry = stQry & "AND POLICYMASTER.mh_code(+)=? "
                    orcomm.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

                ElseIf IPOP = "IP" Then

                    ' Inpatient form of the TPA arm: same filters, but the date and number come
                    ' from the admission.
                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "  INS_DATE, "
                    stQry = stQry & "  INSPROCREQmst.pt_no, "
                    ' The admission date takes the visit date's column names, so the outer select,
                    ' the sort and callers read both kinds alike.
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date, "
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date1, "

                    stQry = stQry & "  DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & "  initcap( Doctor.Doc_name) Doc_name, "
                    stQry = stQry & "  initcap(INSURANCEMASTER.INC_DESC) INC_DESC, "
                    stQry = stQry & "  initcap(TPAMASTER.TPA_NAME) TPA_NAME, "
                    stQry = stQry & "  POLICYMASTER.POC_NAME, "
                    ' IP_NO is exposed as vsc_slno so the column set matches the outpatient shape.
                    stQry = stQry & "  IPADMISS.IP_NO vsc_slno, "
                    stQry = stQry & "  Doctor.do_code "
                    stQry = stQry & "FROM INSPROCREQmst, "
                    stQry = stQry & "  Doctor, "
                    stQry = stQry & "  PATINSURANCE, "
                    stQry = stQry & "  INSURANCEMASTER, "
                    stQry = stQry & "  TPAMASTER , "
                    stQry = stQry & "  POLICYMASTER , "
                    stQry = stQry & "  IPAdmiss "
                    ' Inpatient requests link to the admission through IP_NO; no visit tables are
                    ' joined.
                    stQry = stQry & "WHERE INSPROCREQmst.IP_NO    = IPAdmiss.IP_NO "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                    stQry = stQry & "AND Doctor.do_code         =INSPROCREQmst.Do_code "

                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If

                    stQry = stQry & "AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    stQry = stQry & "AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    stQry = stQry & "AND PATINSURANCE.TP_CODE is not null "
                    stQry = stQry & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                    stQry = stQry & "AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "
                    stQry = stQry & "AND POLICYMASTER.TP_CODE(+)   = PATINSURANCE.TP_CODE "

                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    stQry = stQry & "AND POLICYMASTER.mh_code(+)=? "
                    orcomm.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

                End If

                ' UNION ALL keeps duplicates, but the arms cannot share a row: one requires
                ' TP_CODE not null and the other requires it null.
                stQry = stQry & " union all "

                ' Second arm: requests whose patient insurance has no TPA code.
                If IPOP = "OP" Then

                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "    INS_DATE, "
                    stQry = stQry & "    INSPROCREQmst.pt_no, "
                    stQry = stQry & "    VISITMAST.vsd_date, "
                    stQry = stQry & "    VISITMAST.vsd_date vsd_date1, "

                    stQry = stQry & "    DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & "   initcap( Doctor.Doc_name) Doc_name, "
                    stQry = stQry & "   initcap( INSURANCEMASTER.INC_DESC) INC_DESC, "
                    ' An empty literal keeps the column count and positions aligned with the first
                    ' arm; Oracle treats '' as null.
                    stQry = stQry & "  '' TPA_NAME, "
                    stQry = stQry & "    POLICYMASTER.POC_NAME,visitmast.vsc_slno,Doctor.do_code "
                    stQry = stQry & "  FROM INSPROCREQmst, "
                    stQry = stQry & "    visitkey, "
                    stQry = stQry & "    VISITMAST, "
                    stQry = stQry & "    Doctor, "
                    stQry = stQry & "    PATINSURANCE, "
                    stQry = stQry & "    INSURANCEMASTER, "
                    stQry = stQry & "    POLICYMASTER "


                    stQry = stQry & "  WHERE  "
                    stQry = stQry & "   INSPROCREQmst.VSC_SLNO   = visitkey.VSC_SLNO "
                    stQry = stQry & "  AND VISITMAST.VSC_SLNOUNIQ   =INSPROCREQMST.VSC_SLNO "

                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                    stQry = stQry & "  AND Doctor.do_code      =INSPROCREQmst.Do_code "
                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If
                    stQry = stQry & "  AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "  AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    stQry = stQry & "  AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    ' This is the reverse of the first arm's TP_CODE test, so a request falls in
                    ' one arm or the other, never both.
                    stQry = stQry & "  AND PATINSURANCE.TP_CODE   is null "
                    stQry = stQry & "  AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "
                    ' With no TPA, the policy is matched by insurer code instead of TPA code.
                    stQry = stQry & "AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "

                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    stQry = stQry & "AND POLICYMASTER.mh_code(+)=? "
                    orcomm.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))

                ElseIf IPOP = "IP" Then

                    ' Inpatient form of the no-TPA arm, mirroring the outpatient one with the
                    ' admission date and IP_NO.
                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "  INS_DATE, "
                    stQry = stQry & "  INSPROCREQmst.pt_no, "
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date, "
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date1, "

                    stQry = stQry & "  DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & " initcap( Doctor.Doc_name) Doc_name, "
                    stQry = stQry & " initcap( INSURANCEMASTER.INC_DESC) INC_DESC, "
                    ' Empty TPA name, as in the outpatient no-TPA arm, to keep the union columns
                    ' aligned.
                    stQry = stQry & " '' TPA_NAME, "
                    stQry = stQry & "  POLICYMASTER.POC_NAME, "
                    stQry = stQry & "  IPADMISS.IP_NO vsc_slno, "
                    stQry = stQry & "  Doctor.do_code "
                    stQry = stQry & "FROM INSPROCREQmst, "
                    stQry = stQry & "  Doctor, "
                    stQry = stQry & "  PATINSURANCE, "
                    stQry = stQry & "  INSURANCEMASTER, "
                    stQry = stQry & "  POLICYMASTER , "
                    stQry = stQry & "  IPAdmiss "
                    stQry = stQry & "WHERE INSPROCREQmst.IP_NO    = IPAdmiss.IP_NO "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                    stQry = stQry & "AND Doctor.do_code         =INSPROCREQmst.Do_code "
                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If
                    stQry = stQry & "AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    stQry = stQry & "AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    stQry = stQry & "AND PATINSURANCE.TP_CODE   is null "
                    stQry = stQry & "AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "
                    stQry = stQry & "AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "
                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    stQry = stQry & "AND POLICYMASTER.mh_code(+)=? "
                    orcomm.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))


                End If
                ' Closes the inline view that the outer select reads from.
                stQry = stQry & "  ) "

                ' Newest visit or admission date first, the same order used for slno.
                stQry = stQry & "  ORDER BY VSD_DATE1 DESC "
            Else
                ' In this branch slno counts by INS_DATE descending, newest request first, while
                ' rows are returned by VSD_DATE1. The two orders match only when request and visit
                ' dates run the same way.
                stQry = "SELECT row_number () over (order by INS_DATE desc )slno, "

                stQry = stQry & "  INC_SLNO , "
                stQry = stQry & "  STATUS, "
                stQry = stQry & "  TO_CHAR(VSD_DATE,'dd/MM/yyyy') VSD_DATE, "
                stQry = stQry & "   VSD_DATE1, "
                stQry = stQry & "  INS_DATE, "
                stQry = stQry & "  Initcap(Doc_name)Doc_name, "
                stQry = stQry & "  initcap(INC_DESC) INC_DESC, "
                stQry = stQry & "  initcap(TPA_NAME)TPA_NAME, "
                stQry = stQry & "  initcap(POC_NAME)POC_NAME,VSC_SLNO,do_code "
                stQry = stQry & "FROM "
                stQry = stQry & "  ("

                ' Single query with no TPA split: the TPA join is outer, so requests with and
                ' without a TPA come back together.
                If IPOP = "OP" Then

                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "    INS_DATE, "
                    stQry = stQry & "    INSPROCREQmst.pt_no, "
                    stQry = stQry & "    VISITMAST.vsd_date, "
                    stQry = stQry & "    VISITMAST.vsd_date vsd_date1, "

                    stQry = stQry & "    DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & "  initcap(  Doctor.Doc_name) Doc_name, "
                    ' No initcap here; the outer select applies it to INC_DESC, TPA_NAME and
                    ' POC_NAME.
                    stQry = stQry & "    INSURANCEMASTER.INC_DESC, "
                    stQry = stQry & "    TPAMASTER.TPA_NAME, "
                    stQry = stQry & "    POLICYMASTER.POC_NAME,visitmast.vsc_slno,Doctor.do_code "
                    stQry = stQry & "  FROM INSPROCREQmst, "
                    stQry = stQry & "    visitkey, "
                    stQry = stQry & "    VISITMAST, "
                    stQry = stQry & "    Doctor, "
                    stQry = stQry & "    PATINSURANCE, "
                    stQry = stQry & "    INSURANCEMASTER, "
                    stQry = stQry & "    TPAMASTER , "
                    stQry = stQry & "    POLICYMASTER "
                    stQry = stQry & "  WHERE  "
                    stQry = stQry & "   INSPROCREQmst.VSC_SLNO   = visitkey.VSC_SLNO "
                    stQry = stQry & "  AND VISITMAST.VSC_SLNOUNIQ   =INSPROCREQMST.VSC_SLNO "

                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                    stQry = stQry & "  AND Doctor.do_code      =INSPROCREQmst.Do_code "
                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If
                    stQry = stQry & "  AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "  AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    stQry = stQry & "  AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    ' Outer join on TPA: TPA_NAME is null when the insurance record has no TPA
                    ' code or none matches.
                    stQry = stQry & "  AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE(+) "
                    stQry = stQry & "  AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "

                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    ' The policy is matched by policy code and insurer code, with no hospital-code
                    ' filter, unlike the union query. This branch binds only patient, hospital and
                    ' the optional doctor: two or three values.
                    stQry = stQry & " AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "

                ElseIf IPOP = "IP" Then

                    ' Inpatient form of the single query, again exposing the admission date and
                    ' IP_NO under the visit column names.
                    stQry = stQry & " SELECT INSPROCREQmst.INC_SLNO, "
                    stQry = stQry & "  INS_DATE, "
                    stQry = stQry & "  INSPROCREQmst.pt_no, "
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date, "
                    stQry = stQry & "  ipadmiss.ipd_date vsd_date1, "

                    stQry = stQry & "  DECODE(INC_CLOSE,'Y','Completed','S','Sent','N','Pending','I','Internal Query Asked','E','Internal Query Replied','Q','External Query Asked','D','External Query Replied','W','External Query Submitted') Status, "
                    stQry = stQry & " initcap( Doctor.Doc_name) Doc_name, "
                    stQry = stQry & "  INSURANCEMASTER.INC_DESC, "
                    stQry = stQry & "  TPAMASTER.TPA_NAME, "
                    stQry = stQry & "  POLICYMASTER.POC_NAME, "
                    stQry = stQry & "  IPADMISS.IP_NO vsc_slno, "
                    stQry = stQry & "  Doctor.do_code "
                    stQry = stQry & "FROM INSPROCREQmst, "
                    stQry = stQry & "  Doctor, "
                    stQry = stQry & "  PATINSURANCE, "
                    stQry = stQry & "  INSURANCEMASTER, "
                    stQry = stQry & "  TPAMASTER , "
                    stQry = stQry & "  POLICYMASTER , "
                    stQry = stQry & "  IPAdmiss "
                    stQry = stQry & "WHERE INSPROCREQmst.IP_NO    = IPAdmiss.IP_NO "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE >= TO_DATE ('" & pasfrmdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "AND INSPROCREQmst.INS_DATE <=TO_DATE ('" & pastodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    stQry = stQry & "     AND INSPROCREQmst.pt_no      = ?"
                    orcomm.Parameters.AddWithValue("?", patNo)
                    stQry = stQry & "  AND INSPROCREQmst.INC_MHCODE =?"
                    orcomm.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
                    stQry = stQry & "AND Doctor.do_code         =INSPROCREQmst.Do_code "
                    If docode <> "" Then
                        stQry = stQry & " and Doctor.Do_code=? "
                        orcomm.Parameters.AddWithValue("?", docode)
                    End If
                    stQry = stQry & "AND PATINSURANCE.INS_SLNO  = INSPROCREQMST.INS_SLNO "
                    stQry = stQry & "AND PATINSURANCE.PT_NO     = INSPROCREQMST.PT_NO "
                    stQry = stQry & "AND PATINSURANCE.IN_CODE   = INSURANCEMASTER.IN_CODE(+) "
                    ' Same outer TPA join as the outpatient form, so requests without a TPA are
                    ' kept.
                    stQry = stQry & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE(+) "
                    stQry = stQry & "AND POLICYMASTER.PO_CODE(+)=PATINSURANCE.PO_CODE "

                    stQry = stQry & " AND INSPROCREQmst.INS_CANCEL is null "
                    stQry = stQry & "AND POLICYMASTER.IN_CODE(+)   = PATINSURANCE.IN_CODE "
                End If
                stQry = stQry & "  ) "

                ' Newest visit or admission date first.
                stQry = stQry & " ORDER BY VSD_DATE1 DESC "
            End If
            ' The text is set only after every branch has finished, by which point each
            ' placeholder's value has been added in order.
            orcomm.CommandText = stQry

            ' Load takes its schema from the reader, so the table has columns even with no rows.
            ' The Using closes the reader before the connection.
            Using rdr As OleDbDataReader = orcomm.ExecuteReader
                otable.Load(rdr)
            End Using

            ' Reached only on success; on failure the Finally disposal closes the connection.
            ocon.Close()

            odata = otable
            Return odata

        Catch sqlExce As Exception
            ' Logs the class name, method name, exception message and the request's raw URL
            ' through AppSettings, so the failing page can be traced.
            config.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & sqlExce.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, sqlExce, "", "")
            config.SaveTextToFile(strtxtfile, Nothing, "", "")
            ' Nothing, rather than an empty table, tells the caller the query failed.
            Return Nothing
        Finally
            ' Runs after either Return, so the command and connection are disposed whether or not
            ' the query succeeded.
            orcomm.Dispose()
            ocon.Dispose()
        End Try
    End Function
#End Region

End Class
