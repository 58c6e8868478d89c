' Reads pharmacy data through OLE DB for the web layer: a combined list of medicine and
' other-advice requests, per-location stock for one item, the outlets assigned to a user, a room
' mapping, and the next waiting token for an outlet. Each public method opens its own connection
' from AppSettings and builds its SQL text with positional ? placeholders. It binds each value
' through AddTextParameter as soon as the matching placeholder is appended, so text order and
' binding order stay aligned. Every method except GetUserWiseOutlets reads the session value
' HoCode, and every catch block reads HttpContext.Current.Request, so a live HttpContext is
' required. On any exception the method logs through AppSettings.SaveTextToFile and returns
' Nothing, and the command and connection are disposed in Finally.
#Region "Namespaces to be used in this program"

Imports System.IO
Imports System.Data.OleDb
Imports System.Web
Imports System.DateTime
Imports System.Collections.Generic
Imports System.Text.RegularExpressions

#End Region

Partial Public Class PharmacyDAL

    ''' <summary>
    ''' Returns one row per request in the date range, built from UNION ALL groups labelled by
    ''' pattype: IP, DS, the merged outpatient group, and Other advice. The result is then joined to
    ''' patient and doctor and narrowed by the optional patient number, patient name, doctor name
    ''' and pattype filters. ptName, ptNo and docName must not be Nothing, because their Length is
    ''' read; a Nothing value throws, is logged below, and the method returns Nothing.
    ''' </summary>
    Public Function GetCPOEMedicineDetails(ByVal ptName As String,
                        ByVal ptNo As String, ByVal docName As String,
                        ByVal fromDate As Date, ByVal toDate As Date, Optional ByVal type As String = "",
                        Optional ByVal sNSReq As String = "") As DataTable
        Dim cnApp As New AppSettings()
        Dim dtData As DataTable
        Dim cmd As OleDbCommand
        Dim cn As New OleDbConnection()
        cmd = New OleDbCommand()
        dtData = New DataTable
        Dim strClinicalModule As String
        Dim sSQL As String = ""
        strClinicalModule = ""
        Try
            cn.ConnectionString = cnApp.GetConnectionString()
            ' GetClinicalUser supplies a prefix that is concatenated directly in front of the
            ' clinical tables (IPMEDICINEPRESC, dischargemedicine, dischargesummary,
            ' opmedicinepresc, OPPATIENTCONSULT), so any separator those names need must already
            ' be part of that value.
            strClinicalModule = cnApp.GetClinicalUser
            cn.Open()
            cmd.Connection = cn

            'Inpatients

            sSQL = "SELECT recnum, "
            sSQL += "  reqtype, "
            sSQL += "  reqllist.pt_no, "
            sSQL += "  UPPER(patient.ptc_ptname) ptc_ptname, "
            sSQL += "  PTD_DOB, "
            ' DECODE has no default here, so a PTC_SEX code other than M, F, T or O comes back as
            ' null.
            sSQL += "  DECODE(PTC_SEX,'M','Male','F','Female', 'T','Transgender','O',' others') gender, "
            ' Age shows only the largest non-zero unit, with nvl treating null as zero: years if
            ' PTN_YEARAGE is non-zero, else months, else days, else empty; for example 0 years, 3
            ' months and 10 days gives '3 M'.
            sSQL += "  decode(nvl(patient.PTN_YEARAGE,0),0, "
            sSQL += "  decode(nvl(patient.PTN_MONTHAGE,0),0, "
            sSQL += "  decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE || ' D') "
            sSQL += "  ,patient.PTN_MONTHAGE || ' M') "
            sSQL += "  ,patient.PTN_YEARAGE || ' Y') Age , "
            sSQL += "  reqdate, "
            sSQL += "  reqllist.Do_code, "
            sSQL += "  UPPER(doctor.DOC_NAME)DOC_NAME , "
            sSQL += "  DR_SLNO, "
            sSQL += "  patient.sa_code, "
            sSQL += "  pattype,REQLLIST.VSC_SLNO,IP_NO,BMC_SLNO, "
            sSQL += "  Patient.PTC_MOBILE PTC_MOBILE,"
            sSQL += "  patient.pTC_EMAIL PTC_EMAIL "
            sSQL += "  FROM "
            ' rownum is assigned over the reqlist view, which is already sorted newest first, so
            ' recnum 1 is the latest request. The outer patient, doctor and name filters run after
            ' numbering, so recnum can have gaps, and the final ORDER BY 1 restores the
            ' newest-first order.
            sSQL += "  (SELECT rownum recnum, "
            sSQL += "    reqtype, "
            sSQL += "    pt_no, "
            sSQL += "    reqdate, "
            sSQL += "    reqlist.Do_code, "
            sSQL += "    DR_SLNO, "
            sSQL += "    pattype,VSC_SLNO,IP_NO,BMC_SLNO "
            sSQL += "  FROM "
            ' With sNSReq = "Y", inpatient requisitions are joined straight to patient with
            ' whole-day date bounds. Any other value instead requires an ipadmiss row and a
            ' clinical IPMEDICINEPRESC entry on the same calendar day as the requisition.
            If sNSReq = "Y" Then
                sSQL += "    (SELECT 'IP'pattype, "
                sSQL += "      'M' reqtype, "
                sSQL += "      patient.PT_NO pt_no, "
                sSQL += "      patdrgreqmst.DR_SLNO DR_SLNO, "
                sSQL += "      patdrgreqmst.DRD_DATE reqdate, "
                sSQL += "      patdrgreqmst.DO_CODE Do_code, "
                sSQL += "      PATDRGREQMST.VSC_SLNO,patdrgreqmst.IP_NO,patdrgreqmst.BMC_SLNO  "
                sSQL += "    FROM patdrgreqmst, "
                sSQL += "      patdrgreqdet, "
                sSQL += "      patient "
                sSQL += "    WHERE patdrgreqmst.DR_SLNO=patdrgreqdet.DR_SLNO "
                sSQL += "    AND patdrgreqmst.pt_no    =patient.Pt_NO "
                sSQL += "    AND (patdrgreqmst.pt_no IS NOT NULL and patdrgreqmst.IP_NO IS NOT NULL) "
                ' Each ? is bound by position, so the AddTextParameter call after every
                ' placeholder must keep its place relative to the others; moving a clause without
                ' its call shifts every later value onto the wrong placeholder.
                sSQL += "    AND patdrgreqmst.DRC_MHCODE  = ? "
                AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))

                ' Dates are written with InvariantCulture as dd/MM/yyyy to match the to_date mask,
                ' so the server culture cannot swap day and month; trunc on the column makes
                ' BETWEEN include every time on both end days.
                sSQL += "    AND trunc(patdrgreqmst.DRD_DATE) BETWEEN to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "

                sSQL += "    GROUP BY patient.PT_NO , "
                sSQL += "      patdrgreqmst.DR_SLNO, "
                sSQL += "      patdrgreqmst.DRD_DATE, "
                sSQL += "      patdrgreqmst.DO_CODE, "
                sSQL += "      PATDRGREQMST.VSC_SLNO, "
                sSQL += "      PATDRGREQMST.IP_NO,patdrgreqmst.BMC_SLNO "
            Else
                sSQL += "    (SELECT 'IP'pattype, "
                sSQL += "      'M' reqtype, "
                sSQL += "      ipadmiss.PT_NO pt_no , "
                sSQL += "      patdrgreqmst.DR_SLNO DR_SLNO, "
                sSQL += "      patdrgreqmst.DRD_DATE reqdate, "
                sSQL += "      patdrgreqmst.DO_CODE Do_code, "
                sSQL += "      PATDRGREQMST.VSC_SLNO, patdrgreqmst.IP_NO,patdrgreqmst.BMC_SLNO  "
                sSQL += "    FROM patdrgreqmst, "
                sSQL += "      patdrgreqdet, "
                sSQL += "      ipadmiss, "
                sSQL += strClinicalModule & "IPMEDICINEPRESC A "
                sSQL += "    WHERE patdrgreqmst.DR_SLNO=patdrgreqdet.DR_SLNO "
                sSQL += "    AND patdrgreqmst.ip_no    =ipadmiss.IP_NO "
                sSQL += "    AND patdrgreqmst.DRC_MHCODE  = ? "
                AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
                sSQL += "    AND patdrgreqmst.ip_no    = A.vsc_slno"
                sSQL += "    AND (patdrgreqmst.pt_no IS NOT NULL and patdrgreqmst.IP_NO IS NOT NULL) "
                sSQL += "    AND TRUNC(A.VSD_DATE) = trunc(patdrgreqmst.Drd_date)"
                ' Here the column is not truncated, so the upper bound carries 23:59:59 to keep
                ' the whole last day, while the lower bound is midnight of fromDate; a requisition
                ' at 23:30 on toDate is included, one at midnight after it is not.
                sSQL += "    AND patdrgreqmst.Drd_date between to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
                sSQL += "    AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss' )"
                ' The join to patdrgreqdet and the prescription table yields one row per detail
                ' line and match; grouping on the master columns folds these back to one row per
                ' requisition.
                sSQL += "    GROUP BY ipadmiss.PT_NO , "
                sSQL += "      patdrgreqmst.DR_SLNO, "
                sSQL += "      patdrgreqmst.DRD_DATE, "
                sSQL += "      patdrgreqmst.DO_CODE, "
                sSQL += "     PATDRGREQMST.VSC_SLNO , "
                sSQL += "      PATDRGREQMST.IP_NO,patdrgreqmst.BMC_SLNO "
            End If
            sSQL += "    UNION ALL "
            ' Discharge rows are requisitions whose ip_no has a dischargesummary row linked by
            ' ds_slno to a dischargemedicine entry dated the same day as the requisition.
            sSQL += "    SELECT 'DS'pattype, "
            sSQL += "      'M' reqtype, "
            sSQL += "      ipadmiss.PT_NO pt_no , "
            sSQL += "      patdrgreqmst.DR_SLNO DR_SLNO, "
            sSQL += "      patdrgreqmst.DRD_DATE reqdate, "
            sSQL += "      patdrgreqmst.DO_CODE Do_code, "
            sSQL += "      PATDRGREQMST.VSC_SLNO, patdrgreqmst.IP_NO,patdrgreqmst.BMC_SLNO  "
            sSQL += "    FROM patdrgreqmst, "
            sSQL += "      patdrgreqdet, "
            sSQL += "      ipadmiss, "
            sSQL += strClinicalModule & "dischargemedicine A,"
            sSQL += strClinicalModule & "dischargesummary B "
            sSQL += "    WHERE patdrgreqmst.DR_SLNO=patdrgreqdet.DR_SLNO "
            sSQL += "    AND patdrgreqmst.ip_no    =ipadmiss.IP_NO "
            sSQL += "    AND patdrgreqmst.DRC_MHCODE  = ? "
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            sSQL += "    and a.ds_slno=b.ds_slno "
            sSQL += "    AND patdrgreqmst.ip_no    = B.ip_no"
            sSQL += "    AND (patdrgreqmst.pt_no IS NOT NULL and patdrgreqmst.IP_NO IS NOT NULL) "
            sSQL += "    AND TRUNC(A.DMD_DATE) = trunc(patdrgreqmst.Drd_date)"
            sSQL += "    AND patdrgreqmst.Drd_date between to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            sSQL += "    AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss' )"
            sSQL += "    GROUP BY ipadmiss.PT_NO , "
            sSQL += "      patdrgreqmst.DR_SLNO, "
            sSQL += "      patdrgreqmst.DRD_DATE, "
            sSQL += "      patdrgreqmst.DO_CODE, "
            sSQL += "     PATDRGREQMST.VSC_SLNO , "
            sSQL += "      PATDRGREQMST.IP_NO,patdrgreqmst.BMC_SLNO "
            sSQL += "    UNION ALL "
            ' This outpatient block merges PO requisitions with clinical outpatient prescriptions;
            ' rows that agree on pattype, pt_no, do_code, vsc_slno, ip_no and bmc_slno become one
            ' row holding the largest reqtype and dr_slno and the latest reqdate.
            sSQL += "  SELECT "
            sSQL += "  pattype,"
            sSQL += " MAX(reqtype) reqtype,"
            sSQL += "   pt_no,"
            sSQL += "  MAX(dr_slno) dr_slno,"
            sSQL += "  MAX(reqdate) reqdate,"
            sSQL += "  do_code,"
            sSQL += "   vsc_slno,"
            sSQL += "   ip_no,"
            sSQL += "  bmc_slno"
            sSQL += "  FROM "
            sSQL += "  ("
            sSQL += "   SELECT"
            sSQL += "  DECODE(patdrgreqmst.drc_module,'ER','ER','OP') pattype,"
            sSQL += " 'M' reqtype,"
            sSQL += " patient.pt_no pt_no,"
            sSQL += "   patdrgreqmst.dr_slno dr_slno,"
            sSQL += " patdrgreqmst.drd_date reqdate,"
            sSQL += "  patdrgreqmst.do_code do_code,"
            sSQL += "  patdrgreqmst.vsc_slno,"
            sSQL += " patdrgreqmst.ip_no,"
            sSQL += "  patdrgreqmst.bmc_slno "
            sSQL += "   FROM "
            sSQL += "  patdrgreqmst,"
            sSQL += "   patdrgreqdet,"
            sSQL += "  patient "
            sSQL += "  WHERE "
            sSQL += "  patdrgreqmst.dr_slno = patdrgreqdet.dr_slno"
            sSQL += "    AND   patdrgreqmst.pt_no = patient.pt_no"
            ' Only requisitions with a patient number, no ip_no and drc_module 'PO' enter this
            ' part of the outpatient block.
            sSQL += "  AND   ("
            sSQL += "    patdrgreqmst.pt_no IS NOT NULL"
            sSQL += "      AND   patdrgreqmst.ip_no IS NULL"
            sSQL += "   )"
            sSQL += "   AND   patdrgreqmst.drc_module = 'PO'"

            sSQL += "  AND   patdrgreqmst.drc_mhcode = ? "
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            sSQL += "   AND trunc(patdrgreqmst.DRD_DATE) BETWEEN to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            sSQL += "   UNION ALL"
            sSQL += "  SELECT"
            ' Clinical outpatient prescriptions are taken by consultation date when the line has
            ' no it_code or its onlineyesno flag is 'N' or null; this source has no HoCode filter.
            sSQL += "   'OP' pattype,"
            sSQL += "   'M' reqtype,"
            sSQL += "   opmedicinepresc.pt_no,"
            sSQL += " '' dr_slno,"
            sSQL += "   OPPATIENTCONSULT.vsd_date reqdate,"
            sSQL += "  opmedicinepresc.do_code do_code,"
            sSQL += "   opmedicinepresc.vsc_slno,"
            sSQL += " '' ip_no,"
            sSQL += "  '' bmc_slno"
            sSQL += "   FROM "
            sSQL += "   " & strClinicalModule & "opmedicinepresc,"
            sSQL += " " & strClinicalModule & "OPPATIENTCONSULT "
            sSQL += "    WHERE "
            sSQL += " opmedicinepresc.OPN_KEY = OPPATIENTCONSULT.OPN_KEY "
            sSQL += "  AND trunc(OPPATIENTCONSULT.vsd_date ) BETWEEN to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' )"
            sSQL += "    AND   ("
            sSQL += "    opmedicinepresc.it_code IS NULL"
            sSQL += "    OR    nvl(onlineyesno,'N') = 'N'"
            sSQL += "    )           "
            sSQL += "   )"
            sSQL += "   GROUP BY"
            sSQL += "   pattype,"
            sSQL += "      pt_no,"
            sSQL += "   do_code,"
            sSQL += "    vsc_slno,"
            sSQL += "    ip_no,"
            sSQL += "   bmc_slno "
            sSQL += "    UNION ALL "
            'Other Advice Details For Clinical
            sSQL += "    SELECT 'Other' pattype, "
            ' Other advice rows carry reqtype 'O' and put VSC_SLNO into the DR_SLNO column; only
            ' advice whose own DR_SLNO is null is listed, and no HoCode filter applies here.
            sSQL += "      'O' reqtype, "
            sSQL += "      PATOTHERADVREQ.PT_NO, "
            sSQL += "      PATOTHERADVREQ.VSC_SLNO DR_SLNO, "
            sSQL += "      PATOTHERADVREQ.VSD_DATE DRD_DATE, "
            sSQL += "      PATOTHERADVREQ.DO_CODE Do_code, "
            sSQL += "      PATOTHERADVREQ.VSC_SLNO,'' IP_NO,'' BMC_SLNO "
            sSQL += "    FROM PATOTHERADVREQ, "
            sSQL += "      patient "
            sSQL += "    WHERE PATOTHERADVREQ.pt_no = patient.pt_no "
            sSQL += "    AND DR_SLNO               IS NULL "

            sSQL += "    AND trunc(PATOTHERADVREQ.VSD_DATE) BETWEEN to_date('" & fromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) AND to_date('" & toDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/YYYY' ) "
            ' Column 5 is the request date in every branch (pattype, reqtype, pt_no, dr_slno,
            ' date), and the ordering covers the whole union, ready for rownum.
            sSQL += "    ORDER BY 5 DESC "
            sSQL += "    ) reqlist "
            sSQL += "  )reqllist, "
            sSQL += "  patient, "
            sSQL += "  doctor "
            ' Inner joins to patient and doctor drop any request whose pt_no or do_code has no
            ' matching row.
            sSQL += "WHERE reqllist.pt_no=patient.pt_no "
            sSQL += "AND reqllist.do_code=doctor.do_code "
            If ptNo.Length > 0 Then
                sSQL += "    AND patient.PT_NO  = ? "
                AddTextParameter(cmd, ptNo)
            End If

            ' Name filters are prefix matches: the input is trimmed, upper-cased and given a
            ' trailing %, so " ram" becomes "RAM%" and matches any upper-cased name starting with
            ' RAM.
            If ptName.Length > 0 Then
                sSQL += " AND UPPER(patient.ptc_ptname) like ? "
                AddTextParameter(cmd, UCase(Trim(ptName)) & "%")
            End If

            If docName.Length > 0 Then
                sSQL += " AND UPPER(doctor.DOC_NAME) like ? "
                AddTextParameter(cmd, UCase(Trim(docName)) & "%")
            End If
            ' Any type other than "ALL", including the default, adds an exact pattype comparison
            ' against labels such as IP, DS, OP, ER or Other.
            If type <> "ALL" Then
                sSQL += "    AND pattype  = ? "
                AddTextParameter(cmd, type)
            End If
            sSQL += "ORDER BY 1"

            cmd.CommandText = sSQL
            ' DataTable.Load reads the reader to the end and takes its schema from it, so the
            ' columns carry the aliases above, such as recnum, gender and Age.
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(reader)
            End Using
            cn.Close()
            Return dtData
        Catch ex As Exception
            ' The log entry holds the class and method names, the message and the request URL; the
            ' exception is not rethrown, so callers must test for Nothing rather than expect an
            ' empty table.
            With cnApp
                .SaveTextToFile("Method : " _
                     + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                     & " : " & Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                     & ex.Message & " Exception Path : " _
                     & HttpContext.Current.Request.RawUrl _
                     & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name,
                      ex, "", "")
            End With
            Return Nothing
        Finally
            ' Finally runs on success and failure alike; disposing the connection also closes it
            ' when the catch path left it open.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists where an item is in stock. Outlet rows (Location 'OUTLET') come from outlets whose
    ''' PHAPARAM row has the session HoCode, and store rows (Location 'STORE') from stores whose
    ''' PSTPARAM has the same code. Only positive ITN_QOH is kept, and the result is empty when the
    ''' item is nowhere in stock.
    ''' </summary>
    Public Function GetOutletStorewiseStock(ByVal sItCode As String) As DataTable
        Dim cnApp As New AppSettings()
        Dim dtData As DataTable
        Dim cmd As OleDbCommand
        Dim cn As New OleDbConnection()
        cmd = New OleDbCommand()
        dtData = New DataTable
        Dim sSQL As String = ""
        Try
            cn.ConnectionString = cnApp.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSQL = " SELECT 'OUTLET' Location,MEDDESC.ITC_DESC,"
            sSQL += " OUTLET.OUC_DESC,PHAMEDDETL.ITN_QOH "
            sSQL += " FROM OUTLET,PHAMEDDETL,MEDDESC, PHAPARAM"
            sSQL += " WHERE OUTLET.OU_CODE = PHAMEDDETL.OU_CODE AND"
            ' The vbTab pieces only add whitespace inside the SQL text.
            sSQL += " MEDDESC.IT_CODE = PHAMEDDETL.IT_CODE AND" & vbTab & "  "
            sSQL += " OUTLET.OU_CODE  = PHAPARAM.OU_CODE AND" & vbTab
            sSQL += " PHAMEDDETL.ITN_QOH > 0 AND "
            sSQL += " PHAPARAM.PHC_MHCODE = ? AND"
            ' Four placeholders are bound in the order HoCode, item code, HoCode, item code,
            ' matching their order in the two branches.
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            sSQL += " MEDDESC.IT_CODE = ? "
            AddTextParameter(cmd, sItCode)
            sSQL += " UNION ALL "
            sSQL += " SELECT 'STORE' Location,MEDDESC.ITC_DESC,"
            sSQL += " PSTPARAM.PSC_DESC OUC_DESC,"
            sSQL += " PSTMEDDETL.ITN_QOH"
            sSQL += " FROM PSTPARAM,PSTMEDDETL,MEDDESC"
            sSQL += " WHERE PSTPARAM.ST_CODE = PSTMEDDETL.ST_CODE AND"
            sSQL += " MEDDESC.IT_CODE = PSTMEDDETL.IT_CODE AND"
            sSQL += " PSTMEDDETL.ITN_QOH > 0 AND"
            sSQL += " PSTPARAM.PSC_MHCODE" & vbTab & "= ? AND"
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            sSQL += " MEDDESC.IT_CODE = ? "
            AddTextParameter(cmd, sItCode)
            ' This ORDER BY applies to the whole union, so all OUTLET rows come before STORE rows,
            ' each sorted by description.
            sSQL += " order by Location,OUC_DESC"
            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(reader)
            End Using
            cn.Close()
            Return dtData
        Catch ex As Exception
            With cnApp
                .SaveTextToFile("Method : " &
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                        & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                        & ex.Message & " Exception Path : " _
                        & HttpContext.Current.Request.RawUrl _
                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Get the user wise Outlest List
    ''' </summary>
    Public Function GetUserWiseOutlets(ByVal MHoCode As String, ByVal UserCode As String) As DataTable
        Dim cnApp As New AppSettings()
        Dim dtData As DataTable
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand()
        cn = New OleDbConnection()
        Dim sSQL As String = ""
        dtData = New DataTable
        Try
            cn.ConnectionString = cnApp.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Outlets come from ASSIGN_OUTLET rows for the user with module 'PB', joined to
            ' pharmacy rows with PHC_STATUS 'Y' and the given MHoCode, sorted by PHC_NAME. The
            ' hospital code here is the argument, not the session value, and placeholders bind
            ' UserCode first, then MHoCode.
            sSQL = "select pharmacy.OU_CODE,PHC_NAME from pharmacy,ASSIGN_OUTLET where  "
            sSQL += " ASSIGN_OUTLET.US_CODE = ? "
            AddTextParameter(cmd, UserCode)
            sSQL += " AND pharmacy.OU_CODE = ASSIGN_OUTLET.OU_CODE "
            sSQL += " AND ASSIGN_OUTLET.OUC_CMODULE='PB' "
            sSQL += " AND  PHARMACY.PHC_STATUS ='Y' and PHARMACY.PRC_MHCODE = ?   order by  PHC_NAME "
            AddTextParameter(cmd, MHoCode)
            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(reader)
            End Using
            Return dtData
        Catch ex As Exception
            With cnApp
                .SaveTextToFile("Method : " &
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                    & ex.Message & " Exception Path : " _
                    & HttpContext.Current.Request.RawUrl _
                    & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Returns Trn_Slno from Tvdisproommapping for the outlet, cnCode and session HoCode.
    ''' </summary>
    Public Function GetPharmacyRoomMapped(ByVal ouCode As String, ByVal cnCode As String) As String
        Dim cnApp As New AppSettings()
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand()
        cn = New OleDbConnection()
        Dim strTranNo As String
        Dim SQL As String = ""
        Try
            cn.ConnectionString = cnApp.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            SQL = "Select Trn_Slno From Tvdisproommapping "
            SQL += "Where Ou_Code = ? " _
                 & "And Cn_Code = ? " _
                 & "And Mh_Code = ? "
            ' Binding order ouCode, cnCode, HoCode follows Ou_Code, Cn_Code, Mh_Code in the text.
            AddTextParameter(cmd, ouCode)
            AddTextParameter(cmd, cnCode)
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))

            cmd.CommandText = SQL
            ' ExecuteScalar gives the first column of the first row, or Nothing when no row
            ' matches; concatenating with "" turns that into an empty string, so an empty result
            ' means no mapping while Nothing means the query failed.
            strTranNo = cmd.ExecuteScalar & ""
            Return strTranNo
        Catch ex As Exception
            With cnApp
                .SaveTextToFile("Method : " &
                    System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                    & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                    & ex.Message & " Exception Path : " _
                    & HttpContext.Current.Request.RawUrl _
                    & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Finds today's earliest waiting token for an outlet. The inner query takes the lowest
    ''' Ttn_Slno among Tvautotokens rows dated trunc(Sysdate) for the outlet and session HoCode,
    ''' with trimmed type 'PB', not skipped and not arrived. The outer query returns that row's
    ''' token and call count, with a null count read as 0, and the table is empty when nothing is
    ''' waiting.
    ''' </summary>
    Public Function GetOutletWiseCurrentToken(ByVal ouCode As String, Optional ByVal iToken As String = "", Optional ByVal sFromCall As String = "") As DataTable
        Dim cnApp As New AppSettings()
        Dim dtData As DataTable
        Dim cn As OleDbConnection
        Dim cmd As New OleDbCommand()
        cn = New OleDbConnection()
        Dim sSQL As String = ""
        dtData = New DataTable
        Try
            cn.ConnectionString = cnApp.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSQL = "Select Ttn_Token,Nvl(Ttc_Noofcalls,0) Ttc_Noofcalls From Tvautotokens "
            sSQL += "Where Ttn_Slno In (Select Min(Ttn_Slno) From  Tvautotokens "
            sSQL += "Where Ttd_Date = Trunc(Sysdate) "
            sSQL += "And Ou_Code = ? "
            AddTextParameter(cmd, ouCode)
            sSQL += "And Trim(Ttc_Type) = 'PB' "
            sSQL += "And Ttc_Skipped = 'N' "
            sSQL += "And Ttc_Arrived = 'N' "
            ' With sFromCall = "Y", tokens already called are excluded; a null Ttc_Called counts
            ' as not called.
            If sFromCall = "Y" Then
                sSQL += "And nvl(Ttc_Called,'N') = 'N' "
            End If
            sSQL += "And Mh_Code = ? "
            AddTextParameter(cmd, Convert.ToString(HttpContext.Current.Session("HoCode")))
            ' Val reads the leading number of iToken, so "12" and "12abc" both give 12, while
            ' empty or non-numeric text gives 0 and adds no filter. Because this clause sits
            ' inside the subquery, the minimum is taken among rows with that token number,
            ' returning it only if it is still waiting.
            If Val(iToken) > 0 Then
                sSQL += "And Ttn_Token = " & Val(iToken).ToString(System.Globalization.CultureInfo.InvariantCulture)
            End If
            ' This closes the IN subquery, so every optional clause must be appended before it.
            sSQL += ")"
            cmd.CommandText = sSQL
            Using reader As OleDbDataReader = cmd.ExecuteReader()
                dtData.Load(reader)
            End Using
            Return dtData
        Catch ex As Exception
            With cnApp
                .SaveTextToFile("Method : " &
                        System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name _
                        & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                        & ex.Message & " Exception Path : " _
                        & HttpContext.Current.Request.RawUrl _
                        & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            End With
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Appends one VarChar parameter; OLE DB binds by position, not by the "?" name, so call order
    ''' is the only link to the placeholders. A Nothing value is stored as String.Empty, so the
    ''' parameter always has a value.
    ''' </summary>
    Private Shared Sub AddTextParameter(ByVal cmd As OleDbCommand, ByVal value As String)
        cmd.Parameters.Add("?", OleDbType.VarChar).Value = If(value, String.Empty)
    End Sub

End Class
