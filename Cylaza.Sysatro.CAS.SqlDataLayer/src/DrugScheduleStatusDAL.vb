' Queries an Oracle-style database over OleDb for inpatients' drug administration schedules,
' either to build a patient search list, to list one admission's schedule entries, or to count
' admissions with pending doses. Each public method opens its own connection from AppSettings,
' builds SQL text piece by piece and binds values through AddParam in the same order as the '?'
' placeholders they fill. The methods share no state that affects their results, so they can be
' called in any order. On any exception each method logs through AppSettings.SaveTextToFile and
' returns a fallback (Nothing or 0) instead of throwing, so callers must check the result.
Imports System.Data
Imports System.Data.OleDb
Imports System.Linq
Imports System.Web
Imports FentaVo.Sysatro.CAS.CoreLayer
Imports System.Data.SqlClient
Public Class DrugScheduleStatusDAL
    Dim sClinicalUser As String = ""

    ''' <summary>
    ''' OleDb binds parameters by position, not by name, so each call must come in the same order as
    ''' its '?' in the SQL text; the generated names p0, p1, … only keep them distinct. A Nothing
    ''' value is sent as DBNull.Value.
    ''' </summary>
    Private Sub AddParam(ByVal ocmd As OleDbCommand, ByVal value As Object)
        ocmd.Parameters.AddWithValue("p" & ocmd.Parameters.Count, If(value, DBNull.Value))
    End Sub

    ''' <summary>
    ''' Returns one row per admission for the search grid, or Nothing on error. With Callfrom "NS"
    ''' the rows are limited to beds of nursing stations in outlet OUcode and wrapped as "select
    ''' distinct * from (branch1 union all branch2)"; otherwise they are limited to doctors linked
    ''' to the session user and sorted by ip_no descending. FromDate and ToDate filter only when
    ''' both differ from the default DateTime.
    ''' </summary>
    Public Function GetSearchPatients(ByVal PatientNo As String, ByVal PatientName As String, ByVal DoCode As String, ByVal Status As String, ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal Callfrom As String = "", Optional ByVal OUcode As String = "") As DataTable
        Dim objAppset As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sQuery As String = ""
        Try
            ocn.ConnectionString = objAppset.GetConnectionString
            ocn.Open()
            sClinicalUser = objAppset.GetClinicalUser
            ocmd.Connection = ocn
            ' Opens the outer wrapper that the closing ")" at the end of the NS branch completes;
            ' the outer DISTINCT removes admissions returned by both union branches.
            If (Callfrom = "NS") Then
                sQuery += "select distinct * from ("
            End If

            sQuery += "SELECT DISTINCT IPADMISS.ip_no,"
            sQuery += "    IPADMISS.pt_no,"
            sQuery += "     IPADMISS.IPD_DATE AdmitDate,"
            sQuery += "  initcap(replace(salutation.sac_alias,'.','') || '. ' ||IPADMISS.ptc_ptname) PatientName,  "
            sQuery += "       IPADMISS.PTN_YEARAGE,"
            sQuery += "    IPADMISS.ptn_monthage,"
            sQuery += "    IPADMISS.ptn_dayage,"
            ' Builds an age label from the three parts, leaving out zero or null ones; for example
            ' 2 years, 0 months and 5 days gives "2Y 5D ".
            sQuery += "          DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            sQuery += "       || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
            sQuery += "       || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
            sQuery += "          AS Age, "
            sQuery += "     decode( IPADMISS.PTC_SEX, 'M', 'Male',  'F', 'Female', 'T','Transgender','O','Other','' ) Gender,"
            sQuery += "    IPADMISS.PTD_DOB,"
            sQuery += "    bed.BDC_NO,"
            sQuery += "    ipadmiss.ipc_status,ROOMMASTER.RMC_DESC,doctor.doc_name"
            sQuery += "    FROM IPADMISS,"
            sQuery += "     bed,"
            sQuery += "    salutation,roommaster,"
            sQuery += "     patdrugiven,doctor,userdrlink "
            If (Callfrom = "NS") Then
                sQuery += "     ,nurstation "
            End If
            sQuery += "    WHERE"
            sQuery += "     ipadmiss.bd_code = bed.bd_code"
            sQuery += "    AND ipadmiss.sa_code = salutation.sa_code "
            ' Rows with a null hospital code pass because NVL replaces the null with the session
            ' value, which then equals itself; with hoCode "H1", null gives H1=H1 (kept) and "H2"
            ' gives H2=H1 (dropped). The same value is therefore bound twice.
            sQuery += "    AND NVL(ipadmiss.IPC_MHCODE,?)=?"
            AddParam(ocmd, HttpContext.Current.Session("hoCode"))
            AddParam(ocmd, HttpContext.Current.Session("hoCode"))
            sQuery += "    AND ipadmiss.ip_no=patdrugiven.ip_no"
            sQuery += "   and ipadmiss.do_code=doctor.do_code(+)"
            sQuery += "   and ROOMMASTER.RM_CODE(+) = BED.RM_CODE"
            ' Outside NS mode the admitting doctor must be in the session user's doctor links for
            ' the same hospital code; the three values are bound in the order of the three '?' in
            ' this subquery.
            If (Callfrom <> "NS") Then
                sQuery += " and  ipadmiss.do_code in (select userdrlink.do_code from userdrlink where us_code=? and NVL(ud_mhcode,?)=?)"
                AddParam(ocmd, HttpContext.Current.Session("UserCode"))
                AddParam(ocmd, HttpContext.Current.Session("hoCode"))
                AddParam(ocmd, HttpContext.Current.Session("hoCode"))
            Else
                sQuery += "     and bed.NS_CODE=nurstation.NS_CODE     "
                sQuery += "      and nurstation.OU_CODE=?     "
                AddParam(ocmd, OUcode)
            End If
            ' Both text filters match anywhere in the column, and the input is upper-cased before
            ' it is bound.
            If PatientNo <> "" Then
                sQuery += "    AND ipadmiss.pt_no like '%' || ? || '%'"
                AddParam(ocmd, PatientNo.ToUpper)
            End If
            If PatientName <> "" Then
                sQuery += "    AND ipadmiss.ptc_ptname like '%' || ? || '%'"
                AddParam(ocmd, PatientName.ToUpper)
            End If
            ' Status "A" means all; any other value is compared with ptc_given, where a null
            ' counts as 'N'.
            If Status <> "A" Then
                sQuery += "    AND NVL(patdrugiven.ptc_given,'N')=?"
                AddParam(ocmd, Status)
            End If
            If FromDate <> Nothing AndAlso ToDate <> Nothing Then
                ' The dates are written into the SQL text as invariant dd/MM/yyyy strings and
                ' widened to whole days, from 00:00:00 on FromDate to 23:59:59 on ToDate.
                sQuery += " AND patdrugiven.ptd_date  between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                sQuery += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            ' The sort is only added outside NS mode; in NS mode the text continues with UNION
            ' ALL, which cannot follow an ORDER BY in the first branch.
            If (Callfrom <> "NS") Then
                sQuery += " order by ipadmiss.ip_no desc"

            End If


            ' The second branch finds the admission's bed through rmall, using only the row with
            ' the latest non-null release date, and joins that bed to a nursing station in the
            ' same outlet. It repeats the first branch's filters, so its parameters are bound
            ' again in the same order; with every filter set, NS mode binds 12 values, p0 to p11.
            If (Callfrom = "NS") Then
                sQuery += " union all "

                sQuery += "  SELECT DISTINCT IPADMISS.ip_no,"
                sQuery += "    IPADMISS.pt_no,"
                sQuery += "     IPADMISS.IPD_DATE AdmitDate,"
                sQuery += "  initcap(replace(salutation.sac_alias,'.','') || '. ' ||IPADMISS.ptc_ptname) PatientName,  "
                sQuery += "       IPADMISS.PTN_YEARAGE,"
                sQuery += "    IPADMISS.ptn_monthage,"
                sQuery += "    IPADMISS.ptn_dayage,"
                sQuery += "          DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
                sQuery += "       || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
                sQuery += "       || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
                sQuery += "          AS Age, "
                sQuery += "     decode( IPADMISS.PTC_SEX, 'M', 'Male',  'F', 'Female', 'T','Transgender','O','Other','' ) Gender,"
                sQuery += "    IPADMISS.PTD_DOB,"
                sQuery += "    bed.BDC_NO,"
                sQuery += "    ipadmiss.ipc_status,ROOMMASTER.RMC_DESC,doctor.doc_name"
                sQuery += "    FROM IPADMISS,"
                sQuery += "     bed,"
                sQuery += "    salutation,roommaster,"
                sQuery += "     patdrugiven,doctor,userdrlink,nurstation,rmall "
                sQuery += "    WHERE"
                sQuery += "      rmall.IP_NO=ipadmiss.IP_NO"
                sQuery += "      and rmall.BD_CODE=bed.BD_CODE"
                sQuery += "    and bed.NS_CODE=nurstation.NS_CODE"
                sQuery += "    AND ipadmiss.sa_code = salutation.sa_code"
                sQuery += "    AND NVL(ipadmiss.IPC_MHCODE,?)=?"
                AddParam(ocmd, HttpContext.Current.Session("hoCode"))
                AddParam(ocmd, HttpContext.Current.Session("hoCode"))
                sQuery += "    AND ipadmiss.ip_no=patdrugiven.ip_no"
                sQuery += "   and ipadmiss.do_code=doctor.do_code(+)"
                sQuery += "   and rmall.RMD_RELESEDATE =(select max(RMD_RELESEDATE) from rmall where ip_no=IPADMISS.ip_no)"
                sQuery += "   and rmall.RMD_RELESEDATE is not null"
                sQuery += "   and ROOMMASTER.RM_CODE(+) = BED.RM_CODE"
                sQuery += "      and nurstation.OU_CODE=?     "
                AddParam(ocmd, OUcode)
                If PatientNo <> "" Then
                    sQuery += "    AND ipadmiss.pt_no like '%' || ? || '%'"
                    AddParam(ocmd, PatientNo.ToUpper)
                End If
                If PatientName <> "" Then
                    sQuery += "    AND ipadmiss.ptc_ptname like '%' || ? || '%'"
                    AddParam(ocmd, PatientName.ToUpper)
                End If
                If Status <> "A" Then
                    sQuery += "    AND NVL(patdrugiven.ptc_given,'N')=?"
                    AddParam(ocmd, Status)
                End If
                If FromDate <> Nothing AndAlso ToDate <> Nothing Then
                    sQuery += " AND patdrugiven.ptd_date  between TO_DATE('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                    sQuery += " TO_DATE('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                End If
                sQuery += ")"
            End If


            ' The SQL text is assigned only after every AddParam call, so the placeholder count
            ' and the bound values must already agree here.
            ocmd.CommandText = sQuery

            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using
            ocn.Close()
            Return odt
        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the schedule entries of admission IPNo, ordered by item description and then scheduled
    ''' time, or returns Nothing on error. Unlike GetSearchPatients, FromDate and Todate are strings
    ''' in dd/MM/yyyy form and are bound as parameters.
    ''' </summary>
    Public Function LoadSchedules(ByVal IPNo As String, ByVal status As String, ByVal FromDate As String, ByVal Todate As String) As DataTable
        Dim objAppset As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sQuery As String = ""
        Try
            ocn.ConnectionString = objAppset.GetConnectionString
            ocn.Open()
            sClinicalUser = objAppset.GetClinicalUser
            ocmd.Connection = ocn
            ' The outer query adds the name of the double-verifying user to each row of the inner
            ' query A.
            sQuery = "select A.* ,(select usc_name from users where  us_code=A.PTC_DOUBLEVERIFIEDUSER) doubleverifyusername"
            ' The item description comes from meddesc, or, when there is no match, from the
            ' external medicine table with " - " and the packing size appended if one is set;
            ' IT_CODE falls back the same way.
            sQuery += "    from  (select nvl(MEDDESC.ITC_DESC,EXTMEDICINE.EMC_MED_DESC || DECODE (EXTMEDICINE.EMC_PACKINGSIZE, NULL, '', ' - ' || EXTMEDICINE.EMC_PACKINGSIZE)) ITC_DESC ,nvl(meddesc.IT_CODE,EXTMEDICINE.EMN_CODE) IT_CODE, to_char(PTD_DATE,'dd/MM/yyyy hh:mi AM') SchTime,"
            sQuery += "    to_char(PTD_GIVTIME,'dd/MM/yyyy hh:mi AM') GivenTime,PTC_GIVENBY,PTC_DOUBLEVERIFIEDUSER,"
            ' A null ptc_given counts as 'N', so any value other than 'Y' or 'R' is shown as
            ' Pending.
            sQuery += "     decode(nvl(ptc_given,'N'),'Y','Completed','R','Rejected','Pending') status,"
            sQuery += "    USERS.USC_NAME,DOCTOR.DOC_NAME,PATDRUGIVEN.DO_CODE,"
            sQuery += "    to_char(PTD_REJECTEDTIME,'dd/MM/yyyy hh:mi AM') RejectedTime,PTC_REJECTEDUSCODE,PTC_REJECTEDREMARKS,"
            sQuery += "    (select nvl(usc_name,'') from users where  us_code=patdrugiven.PTC_REJECTEDUSCODE) RejectedUser,"
            ' Items with no medicine combination row, or a null flag, report 'N' for double
            ' verification.
            sQuery += "     nvl(medgencomb.CMC_DOUBLEVERIFICATION,'N') doubleverify"
            sQuery += "    from patdrugiven, meddesc, users,doctor,medgencomb,EXTMEDICINE"
            sQuery += "    where PATDRUGIVEN.PTC_GIVENUSCODE=users.us_code(+)"
            sQuery += "    and PATDRUGIVEN.it_code=meddesc.it_code(+)"
            sQuery += "    and PATDRUGIVEN.EMN_CODE=EXTMEDICINE.EMN_CODE(+)"
            sQuery += "    and PATDRUGIVEN.DO_CODE=DOCTOR.DO_CODE"
            sQuery += "    AND meddesc.cm_code=MEDGENCOMB.CM_CODE(+)"
            If status <> "A" Then
                sQuery += "     and nvl(patdrugiven.ptc_given,'N')=?"
                AddParam(ocmd, status)
            End If
            ' For strings, VB's "<> Nothing" treats Nothing and "" as equal, so the date filter
            ' applies only when both strings are non-empty.
            If FromDate <> Nothing AndAlso Todate <> Nothing Then
                sQuery += " AND patdrugiven.ptd_date  between TO_DATE(? || ' 00:00:00','dd/MM/yyyy hh24:mi:ss') and  "
                AddParam(ocmd, FromDate)
                sQuery += " TO_DATE(? || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                AddParam(ocmd, Todate)
            End If

            ' The admission filter is added last inside the subquery, so its value is always the
            ' last bound parameter, after the optional status and date values.
            sQuery += "   and ip_no=?)A"
            AddParam(ocmd, IPNo)

            sQuery += " order by A.itc_desc,A.schTime"

            ocmd.CommandText = sQuery

            Using odr As OleDbDataReader = ocmd.ExecuteReader
                odt.Load(odr)
            End Using
            ocn.Close()
            Return odt
        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the distinct admissions for doctor docode that are not discharged and have at least
    ''' one not-given entry (null counts as 'N') scheduled within the last ten days, relative to the
    ''' database's sysdate. Returns 0 on error, which callers cannot tell apart from no pending
    ''' entries.
    ''' </summary>
    Public Function CheckPendingDrugMark(ByVal docode As String) As Long
        Dim objAppset As New AppSettings
        Dim ocn As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sQuery As String = ""
        Dim iCount As Long = 0

        Try
            ocn.ConnectionString = objAppset.GetConnectionString
            ocn.Open()
            sClinicalUser = objAppset.GetClinicalUser
            ocmd.Connection = ocn
            sQuery = "   SELECT  "
            sQuery += "        count(distinct patdrugiven.IP_no) cnt "
            sQuery += "    FROM IPADMISS, "
            sQuery += "         patdrugiven "
            ' This compares the hospital code exactly, with no NVL, so admissions with a null code
            ' are not counted here, unlike in the other two methods.
            sQuery += "   WHERE   ipadmiss.IPC_MHCODE = ? "
            AddParam(ocmd, HttpContext.Current.Session("hoCode"))
            sQuery += "         AND ipadmiss.ip_no = patdrugiven.ip_no "
            ' A single placeholder inside IN binds one value, so docode is compared as one whole
            ' code.
            sQuery += "               AND ipadmiss.do_code IN (?) "
            AddParam(ocmd, docode)
            sQuery += "         AND NVL (patdrugiven.ptc_given, 'N') = 'N' "
            sQuery += "         and ipadmiss.ipd_disc is null  and patdrugiven.ptd_date >=sysdate-10 "

            ocmd.CommandText = sQuery
            ' ExecuteScalar returns the count as an Object, which is converted implicitly to Long.
            iCount = ocmd.ExecuteScalar
            ocn.Close()
            Return iCount
        Catch ex As Exception
            objAppset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            ocmd.Dispose()
            ocn.Dispose()
        End Try
    End Function

End Class
