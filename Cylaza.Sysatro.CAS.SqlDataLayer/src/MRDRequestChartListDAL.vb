' Serves the medical-records desk's chart lists and marks, working against an Oracle database
' through OleDb. Readers return DataTables listing charts due from advance bookings, visits and
' record requisitions, plus chart-outs still open and small lookups such as doctors, outlets and
' departments. Writers set the flags the readers filter on (RRC_CHATOUTSTATUS, VSC_MARK,
' ADC_CHARTMARK and the CHARTPRINT columns), so marking an item removes it from the pending lists
' on the next read. Each method opens its own connection and builds SQL with positional "?"
' placeholders through AddParam. Most queries are scoped by the hospital code held in the ASP.NET
' session, and failures are logged through AppSettings.SaveTextToFile.
Imports System
Imports System.Collections.Generic
Imports System.Data.OleDb
Imports System.Web

Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization

''' <summary>
''' Declares no fields, so instances carry no state between calls; each method creates, uses and
''' disposes its own connection and command.
''' </summary>
Public Class MRDRequestChartListDAL
    ''' <summary>
    ''' Adds a positional parameter to cmd and returns the "?" marker to splice into the SQL text.
    ''' OleDb binds "?" markers strictly by the order parameters were added, so callers must call
    ''' this in the same left-to-right order the markers appear; the string concatenations here
    ''' evaluate left to right, which keeps them aligned. A Nothing value is sent as DBNull, so an
    ''' "= ?" comparison against it matches no row.
    ''' </summary>
    Private Shared Function AddParam(ByVal cmd As OleDbCommand, ByVal value As String) As String
        cmd.Parameters.AddWithValue("?", If(value IsNot Nothing, CObj(value), DBNull.Value))
        Return "?"
    End Function

    ''' <summary>
    ''' Builds one list of charts needed on SheduleDate from three UNION ALL branches tagged in the
    ''' typ column: 'A' for advance bookings, 'B' for record requisitions and 'C' for visits. The
    ''' result's column names come from the first branch (PT_NO, PTC_PTNAME, PTD_DATETIME,
    ''' CSC_ALIAS, DOC_NAME, chout, takenby, DO_CODE, typ, RR_SLNO, OUC_DESC, currfield), so the
    ''' other branches must keep the same count and order of columns. DoCode narrows branches A and
    ''' C, while OutletCode and RequestedBy narrow only branch B.
    ''' </summary>
    Public Function LodRequestChartList(ByVal SheduleDate As Date, Optional ByVal DoCode As String = "", Optional ByVal OutletCode As String = "", Optional ByVal RequestedBy As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "  SELECT ADVBOOKBLCK.PT_NO, initcap(PATIENT.PTC_PTNAME)PTC_PTNAME,ADVBOOKBLCK.PTD_DATETIME,   "
            ' chout is 'Y' when the patient has at least one type-'A' CHARTOUT row for this doctor
            ' with CHD_IN still null, and 'N' otherwise. COUNT never returns null, so the nvl only
            ' passes the count through: a count of 0 gives 'N', and 1 or more gives 'Y'.
            sqlstring += "         CSESSION.CSC_ALIAS, INITCAP(DOCTOR.DOC_NAME)DOC_NAME,decode("
            sqlstring += "         nvl( (select count(chartout.CHD_OUT) from chartout where  chartout.DO_CODE =ADVBOOKBLCK.do_code and "
            sqlstring += "         chartout.PT_NO= ADVBOOKBLCK.pt_no and  chartout.DO_CODE = ADVBOOKBLCK.DO_CODE and "
            sqlstring += "         chartout.CHC_TYPE ='A' and CHD_IN is null),0),0,'N','Y')chout,'' takenby,ADVBOOKBLCK.DO_CODE, 'A' typ ,'' RR_SLNO,'' OUC_DESC,0currfield"
            sqlstring += "         FROM ADVBOOKBLCK, PATIENT, CSESSION, DOCTOR"
            ' This repeats the chout expression as a filter, so bookings whose chart is already
            ' out under an open type-'A' row are dropped. In this branch chout is therefore 'N' on
            ' every row. SaveAppointmentChartout inserts exactly such type-'A' rows.
            sqlstring += "         WHERE 'N' = decode("
            sqlstring += "        nvl( (select count(chartout.CHD_OUT) from chartout where  chartout.DO_CODE =ADVBOOKBLCK.do_code and "
            sqlstring += "        chartout.PT_NO= ADVBOOKBLCK.pt_no and  chartout.DO_CODE = ADVBOOKBLCK.DO_CODE and "
            sqlstring += "        chartout.CHC_TYPE ='A' and CHD_IN is null),0),0,'N','Y') and"
            sqlstring += "         ADVBOOKBLCK.PT_NO = PATIENT.PT_NO  and  "
            sqlstring += "        ADVBOOKBLCK.CS_CODE = CSESSION.CS_CODE  and  "
            sqlstring += "         ADVBOOKBLCK.DO_CODE = DOCTOR.DO_CODE  and  "
            sqlstring += "          ADVBOOKBLCK.ADC_CANCEL  is null AND  "
            ' With no doctor given, LIKE '%' keeps the clause shape so the trailing "and" still
            ' joins cleanly. It matches any non-null DO_CODE.
            If DoCode <> "" Then
                sqlstring += "        ADVBOOKBLCK.do_code=" & AddParam(oCmd, DoCode.Trim) & "  and"
            Else
                sqlstring += "        ADVBOOKBLCK.do_code like '%'  and"
            End If

            ' The Date is turned into text by VB's culture-dependent conversion and then read by
            ' to_date with the dd/MM/yyyy mask. The server culture's short date must therefore
            ' follow that pattern, and SheduleDate should carry no time part, or Oracle rejects
            ' the text.
            sqlstring += "         ADVBOOKBLCK.PTD_DATE =to_date('" & SheduleDate & "','dd/MM/yyyy') and "
            ' The session hospital code scopes the booking branch. Each branch adds its own
            ' hospital filter, because UNION ALL branches do not share WHERE clauses.
            sqlstring += "         ADVBOOKBLCK.MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & "   "

            ' Branch B lists requisitions not yet charted out. It has no date filter, so pending
            ' requisitions from any day appear. Literal columns fill the slots branch A uses for
            ' session, chout, taken-by and doctor code.
            sqlstring += "        UNION ALL"
            sqlstring += "         SELECT  RECORDREQUISITION.PT_NO, initcap(PTC_PTNAME)PTC_PTNAME,   "
            sqlstring += "         RECORDREQUISITION.RRD_DATE , '', INITCAP(RECORDREQUISITION.RRC_REQBY) ,    "
            sqlstring += "         'N',         "
            sqlstring += "          '' , '', 'B' TYP   ,   RR_SLNO,initcap(outlet.ouc_desc),0 currfield"
            sqlstring += "          FROM PATIENT, RECORDREQUISITION, outlet"
            sqlstring += "         WHERE RECORDREQUISITION.PT_NO =PATIENT.PT_NO AND"
            sqlstring += "         RECORDREQUISITION.OU_CODE =outlet.ou_code and RRC_CANCEL is null and"
            ' A null RRC_chatoutstatus counts as 'N'. SavePendingChartout sets it to 'Y', which
            ' removes the requisition from this branch.
            sqlstring += "          nvl(RECORDREQUISITION.RRC_chatoutstatus,'N') = 'N'   and"
            If OutletCode <> "" Then
                sqlstring += "          (NVL(RECORDREQUISITION.OU_CODE,' ') =" & AddParam(oCmd, OutletCode.Trim) & ")  and"
            End If

            If RequestedBy <> "" Then
                ' RequestedBy is matched case-insensitively as a prefix: "ab" becomes 'AB%' and
                ' matches a requester stored as "Abraham", because both sides are upper-cased. A
                ' null requester is compared as a single space and so is never matched.
                sqlstring += "          (nvl(upper(RECORDREQUISITION.RRC_REQBY),' ') like " & AddParam(oCmd, RequestedBy.ToUpper.Trim & "%") & ") and "
            End If

            sqlstring += "         RECORDREQUISITION.RRC_MHCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "


            ' Branch C lists the day's visits whose chart is not yet marked (VSC_mark 'N'),
            ' entered with status 'V' and not cancelled. Unlike branch A, a blank DoCode adds no
            ' doctor clause here.
            sqlstring += "         UNION ALL"
            sqlstring += "         SELECT  visitdetl.pt_no , initcap(PATIENT.PTC_PTNAME) PTC_PTNAME ,"
            sqlstring += "          visitmast.VSD_DATE , csession.csc_alias ,    "
            sqlstring += "         INITCAP(DOCTOR.DOC_NAME) , 'N',"
            sqlstring += "             '' , VISITDETL.DO_CODE ,'C' TYP,visitdetl.vsc_slno,'',0 currfield"
            sqlstring += "           FROM VISITDETL, visitmast, PATIENT, DOCTOR, csession"
            sqlstring += "         WHERE VISITDETL.VSC_SLNO = visitmast.vsc_slno and"
            sqlstring += "          PATIENT.PT_NO = VISITDETL.PT_NO  and          "
            sqlstring += "           DOCTOR.DO_CODE = VISITDETL.DO_CODE  and          "
            sqlstring += "          csession.cs_CODE = VISITDETL.cs_CODE  and                   "
            sqlstring += "          VISITDETL.VSC_CANCEL IS NULL and"
            sqlstring += "            VISITDETL.VSC_ENT  =  'V'  and"
            sqlstring += "          VISITDETL.VSC_mark =  'N'  and  "
            If DoCode <> "" Then
                sqlstring += "          visitdetl.do_code=" & AddParam(oCmd, DoCode.Trim) & "  and"
            End If
            ' The database function chk_advanceblock must return 'N' for the visit to be listed.
            ' It receives the schedule date, the patient, the literal 'I1', the doctor and the
            ' hospital code. Its meaning is defined in the database, not in this class.
            sqlstring += "           chk_advanceblock(to_date('" & SheduleDate & "','dd/MM/yyyy') , VISITDETL.PT_NO,'I1',VISITDETL.DO_CODE," & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & ") ='N' and"
            sqlstring += "           VISITDETL.VSD_DATE = to_date('" & SheduleDate & "','dd/MM/yyyy') and VISITDETL.MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))

            oCmd.CommandText = sqlstring
            ' Loading through a Using block closes the reader before the connection is closed on
            ' the next lines.
            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            ' On any failure the method logs the class, method, message and request URL through
            ' AppSettings and returns Nothing instead of an empty table, so callers must test for
            ' Nothing. The same pattern recurs in the other readers.
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block disposes the command and connection on both the success and
            ' failure paths. Dispose also closes a connection that is still open.
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active doctors attached to the session hospital through DOCTOR_MULTI, ordered by
    ''' DOC_ORDER and then by name. The filter string is inlined rather than bound as a parameter,
    ''' so its single quotes are doubled first.
    ''' </summary>
    Public Function GetDoctors(ByVal sFilter As String) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = " SELECT DOCTOR.DO_CODE, initcap(DOCTOR.DOC_NAME) DOC_NAME "
            sqlstring += " FROM DOCTOR, DOCTOR_MULTI "
            sqlstring += " WHERE DOCTOR.DO_CODE = DOCTOR_MULTI.do_code and"
            sqlstring += " DOCTOR_MULTI.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " and"
            sqlstring += " DOCTOR_MULTI.DOC_STATUS = 'Y'  AND "
            ' A null DOC_NOTINAPPOIMENT is treated as 'N'. Only doctors with that flag set to
            ' something other than 'N' are left out.
            sqlstring += " (nvl(doctor.DOC_NOTINAPPOIMENT,'N')='N')"

            If sFilter <> "" Then
                ' The filter is trimmed and upper-cased, then used as a prefix pattern against
                ' DOC_NAME as stored. For example, "sm" becomes LIKE 'SM%'.
                sqlstring += "  AND DOC_NAME LIKE '" & Replace(sFilter, "'", "''").Trim.ToUpper & "%' "
            End If
            sqlstring += "ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME ASC   "

            oCmd.CommandText = sqlstring
            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active outlets of the session hospital by description. fromMRD is ByRef, but the
    ''' method only reads it; when it is True, only outlets of type 'M' are returned.
    ''' </summary>
    Public Function GetOutlet(ByVal sFilter As String, Optional ByRef fromMRD As Boolean = False) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "   SELECT OU_CODE, OUC_DESC "
            sqlstring += " FROM OUTLET "
            sqlstring += " WHERE OUC_STATUS = 'Y' AND OUC_MHCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " "

            ' The filter is handled as in GetDoctors: quotes are doubled, the text is trimmed and
            ' upper-cased, and it is applied as a prefix on OUC_DESC.
            If sFilter <> "" Then
                sqlstring += "  AND OUC_DESC LIKE '" & Replace(sFilter, "'", "''").Trim.ToUpper & "%' "
            End If
            If fromMRD Then
                sqlstring += "  AND  OUC_TYPE='M'"
            End If

            sqlstring += " ORDER BY OUC_DESC ASC"

            oCmd.CommandText = sqlstring
            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns record requisitions that are not cancelled and not yet charted out, newest request
    ''' first. The column set matches the other chart lists (PTNO, PTNAME, REQDATE, MenuType 'PEND',
    ''' misschart and so on), so one grid can show any of them. Columns with no meaning for a
    ''' requisition are filled with '' or 'N'.
    ''' </summary>
    Public Function GetPendingRequestChart(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, Optional ByVal ptno As String = "", Optional ByVal _LstConThrEmrInd As Boolean = False) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = "   SELECT  RECORDREQUISITION.PT_NO PTNO,pattype.ptc_desc, "
            sqlstring += " RECORDREQUISITION.RRD_DATE REQDATE,'' SESION,   "
            sqlstring += " RECORDREQUISITION.RR_SLNO SLNO ,'' TOKEN,'' TSLNO, "
            ' The salutation alias gets a dot appended when it has none, then the patient name is
            ' added and INITCAP applied. For example, alias "Mr" and name "JOHN SMITH" give
            ' "Mr.John Smith".
            sqlstring += " INITCAP ( DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  || Ptc_ptname)  PTNAME,"
            sqlstring += " '' DOCODE,'' CSCODE,'' TAKENBY,    "
            sqlstring += " RRC_REQBY REQBY, RECORDREQUISITION.OU_CODE,   OUTLET.OUC_DESC OUTLET, RECORDREQUISITION.RRC_DESC REQREMARKS, "
            sqlstring += " 'N' VISITCANCEL,'N' BK_SLNO,'N' REFDOCODE,'N' mlc,'N' EMERGENCY,'N' BARCODE,OPRACK.RKC_DESC RACK,'N' CROSSCONSULT, "
            ' CHARTPRINT is 'N' when RRC_CHARTPRINT is null or 'N', and otherwise the stored
            ' value, which PrintPendingChartout sets to 'Y'.
            sqlstring += " decode(nvl(RRC_CHARTPRINT,'N'),'N','N',RRC_CHARTPRINT) CHARTPRINT,'' VSC_MRDREMARKS,'PEND' MenuType,'' VSD_APPTIME,'Y' OPC_TOKEN_CHK, "
            sqlstring += "  (SELECT "
            ' misschart reads the patient's open CHARTOUT rows (CHD_IN null). It is 'P' when there
            ' are none, 'R' when the latest open chart-out was taken today by the database clock,
            ' and 'M' when it was taken on an earlier day. Days are compared as DD-MM-YYYY text,
            ' so the time of day is ignored.
            sqlstring += " decode(NVL(max(pt_no),'N'),'N','P',decode(TO_CHAR(max(chd_out),'DD-MM-YYYY') , TO_CHAR(sysdate,'DD-MM-YYYY'),'R','M')) miss"
            sqlstring += "  FROM CHARTOUT"
            sqlstring += "  WHERE pt_no = RECORDREQUISITION.pt_no"
            sqlstring += " AND chd_in IS NULL"
            sqlstring += "  ) misschart "
            sqlstring += "    , '' CMC_CHECKINSLNO,PATIENT.ptc_servno, '' ChartStatus, PATIENT.PTC_MRDSERNO, "
            sqlstring += "nvl(patient.PTC_SCANNED,'N') PTC_SCANNED , "
            sqlstring += "'N' MultipleVisit, "
            sqlstring += " 'N' EMRCONSULT,''Dpc_Desc, "
            ' lastchartindate is the latest return time of any of the patient's charts, formatted
            ' as text. It is null when no chart has ever been returned.
            sqlstring += "  (SELECT TO_CHAR(max(chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT WHERE pt_no = RECORDREQUISITION.pt_no ) lastchartindate,'Z' VISITSTATUS,'' ChartFor,'' Vsc_Fees "
            sqlstring += " FROM PATIENT, RECORDREQUISITION, OUTLET,OPRACK,salutation,pattype  "
            sqlstring += " WHERE RECORDREQUISITION.PT_NO =PATIENT.PT_NO and RRC_CANCEL is null"
            If ptno <> "" Then
                sqlstring += "          AND RECORDREQUISITION.PT_NO=" & AddParam(oCmd, ptno)
            End If
            sqlstring += " and RECORDREQUISITION.OU_CODE=OUTLET.OU_CODE AND"
            ' The (+) marks make pattype and OPRACK Oracle outer joins, so a patient with no type
            ' or rack is still listed with nulls. salutation is an inner join, so a patient
            ' without a salutation row is dropped.
            sqlstring += "      pattype.pt_CODE(+) = PATIENT.pt_CODE  AND "
            sqlstring += " nvl(RECORDREQUISITION.RRC_chatoutstatus,'N') = 'N'"
            sqlstring += " AND patient.sa_code = salutation.sa_code"
            sqlstring += " AND OPRACK.RK_CODE (+) = PATIENT.RK_CODE "
            ' In VB an empty string equals Nothing, so both a missing and an empty SheduleDate
            ' skip this block. The hospital filter sits inside the same block, so without dates
            ' the list spans every hospital. SheduleToDate is expected to be set whenever
            ' SheduleDate is.
            If SheduleDate <> Nothing Then
                sqlstring = sqlstring + " AND TRUNC(RECORDREQUISITION.RRD_DATE) BETWEEN to_date (" & AddParam(oCmd, SheduleDate) & ",'dd/MM/yyyy') AND to_date (" & AddParam(oCmd, SheduleToDate) & ",'dd/MM/yyyy') "
                sqlstring = sqlstring + " and RECORDREQUISITION.RRC_MHCODE   =" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            End If
            sqlstring = sqlstring + " order by RECORDREQUISITION.RRD_DATE desc "
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns unmarked visits in the given dd/MM/yyyy date range for the session hospital, newest
    ''' first. It first reads the hospital setting OPC_ISSFILETYPE2 from VW_OPPARAM to decide
    ''' whether to restrict to visits whose VSC_PTFLAG is 'N'.
    ''' </summary>
    Public Function GetConsultationRequestChart(ByVal SheduleDate As String, ByVal SheduleToDate As String) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Dim sFilterUnc As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Convert.ToString turns a missing or null setting into "", which leaves the
            ' VSC_PTFLAG filter off. Only the exact value "N" turns it on.
            sqlstring = "select OPC_ISSFILETYPE2 from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            oCmd.CommandText = sqlstring
            sFilterUnc = Convert.ToString(oCmd.ExecuteScalar)
            ' The same command is reused for the main query. Clearing drops the hospital parameter
            ' bound for the settings lookup; otherwise it would take the first "?" position and
            ' shift every later binding.
            oCmd.Parameters.Clear()
            sqlstring = "   SELECT visitdetl.pt_no PTNO,"
            sqlstring += " INITCAP ( DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  || Ptc_ptname)  PTNAME,"
            sqlstring += "  visitmast.VSD_DATE REQDATE,"
            sqlstring += "  csession.csc_alias SESION,"
            sqlstring += "  INITCAP (DOCTOR.DOC_NAME) REQBY,"
            sqlstring += "  VISITDETL.DO_CODE DOCODE,'C' TYP,VISITDETL.VSN_TOKEN TOKEN ,"
            sqlstring += "   visitdetl.vsc_slno SLNO,'','' OUTLET,'' REQREMARKS,'' CSCODE,'' TAKENBY, "
            ' Each decode folds a nullable flag into 'N' or 'Y': null or 'N' gives 'N', and any
            ' other value gives 'Y'. VSC_CANCEL is also filtered to null below, so VISITCANCEL
            ' comes out 'N' here.
            sqlstring += "    decode(nvl(VISITDETL.VSC_CANCEL,'N'),'N','N','Y') VISITCANCEL ,VISITDETL.BK_SLNO,'N' CROSSCONSULT, "
            sqlstring += "       decode(nvl(VSC_REFDOCODE,'N'),'N','N','Y') REFDOCODE, "
            sqlstring += "       decode(nvl(VSC_MLC,'N'),'N','N','Y') mlc, decode(nvl(EMERGENCY_REG,'N'),'N','N','Y') EMERGENCY,nvl(PATIENT.BARCODE_PRINTED,'N') BARCODE,OPRACK.RKC_DESC RACK, "
            sqlstring += " decode(nvl(VSC_CHARTPRINT,'N'),'N','N',VSC_CHARTPRINT) CHARTPRINT "
            sqlstring += "  FROM VISITDETL,visitmast,PATIENT,DOCTOR,csession,VISITKEY,OPRACK,salutation "
            sqlstring += "    WHERE(VISITDETL.VSC_SLNO = visitmast.vsc_slno)"
            sqlstring += "  AND PATIENT.PT_NO = VISITDETL.PT_NO "
            sqlstring += "  AND DOCTOR.DO_CODE = VISITDETL.DO_CODE "
            sqlstring += "  AND OPRACK.RK_CODE (+) = PATIENT.RK_CODE "
            sqlstring += "  AND VISITDETL.VSC_SLNO=VISITKEY.VSC_SLNO "
            sqlstring += "  AND patient.sa_code = salutation.sa_code"
            sqlstring += "  AND csession.cs_CODE = VISITDETL.cs_CODE"
            sqlstring += "  AND VISITDETL.VSC_CANCEL IS NULL"
            sqlstring += "  AND VISITDETL.VSC_ENT = 'V'"
            sqlstring += "  AND VISITDETL.VSC_mark = 'N'"
            sqlstring += "  AND visitdetl.do_code LIKE '%'"
            sqlstring += "  AND VISITDETL.VSD_DATE BETWEEN to_date (" & AddParam(oCmd, SheduleDate) & ",'dd/MM/yyyy') AND to_date (" & AddParam(oCmd, SheduleToDate) & ",'dd/MM/yyyy')"
            sqlstring += "  AND VISITDETL.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            If sFilterUnc = "N" Then
                sqlstring += "  AND VISITMAST.VSC_PTFLAG='N' "
            End If

            sqlstring = sqlstring + " order by VISITDETL.VSD_DATE desc , REQBY, PTNAME "
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns visit rows (VSC_ENT 'V', 'C' or 'N', not marked, not cancelled) for the session
    ''' hospital with many optional narrowings. It makes three trips on one command: the
    ''' OPC_ISSFILETYPE2 setting, the count of doctors linked to Outletcode, and the main query.
    ''' Parameters are cleared between them so each "?" list starts fresh.
    ''' </summary>
    Public Function GetConsultationRequestChartbyptno(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, Optional ByVal ptno As String = "", Optional ByVal _sFilter As String = "", Optional ByVal _LstConThrEmrInd As Boolean = False, Optional ByVal sDoCode As String = "", Optional ByVal Outletcode As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Dim sFilterUnc As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "select OPC_ISSFILETYPE2 from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            oCmd.CommandText = sqlstring
            sFilterUnc = Convert.ToString(oCmd.ExecuteScalar)
            Dim iCount As Integer = 0
            oCmd.Parameters.Clear()
            ' iCount holds how many doctors DROUTLET links to the outlet. Together with the test
            ' further down, it keeps an outlet that has no linked doctors from filtering out every
            ' row.
            sqlstring = "SELECT count(DO_CODE) FROM DROUTLET WHERE OU_CODE=" & AddParam(oCmd, Outletcode)
            oCmd.CommandText = sqlstring
            iCount = oCmd.ExecuteScalar

            oCmd.Parameters.Clear()
            sqlstring = "   SELECT visitdetl.pt_no PTNO,visitdetl.VSC_FIRST,pattype.PTC_DESC,"
            ' TSLNO shows the visit serial, with "/2" appended for standby visits. Serial 7 on a
            ' standby visit reads "7/2", and otherwise "7".
            sqlstring += "        (CASE WHEN visitdetl.PTC_STANDBY = 'Y' THEN to_char(VSN_SERIALNO) ||'/2' ELSE to_char(VSN_SERIALNO)  END)  AS TSLNO , "
            sqlstring += " INITCAP ( DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  || Ptc_ptname)  PTNAME,"
            sqlstring += "  visitmast.VSD_DATE REQDATE,"
            sqlstring += "  csession.csc_alias SESION,"
            sqlstring += "  INITCAP (DOCTOR.DOC_NAME) REQBY,"
            sqlstring += "  VISITDETL.DO_CODE DOCODE,'C' TYP,VISITDETL.VSN_TOKEN TOKEN ,"
            sqlstring += "   visitdetl.vsc_slno SLNO,'','' OUTLET, '' REQREMARKS,'' CSCODE,'' TAKENBY, "
            sqlstring += "    decode(nvl(VISITDETL.VSC_CANCEL,'N'),'N','N','Y') VISITCANCEL ,VISITDETL.BK_SLNO,'N' CROSSCONSULT, "
            sqlstring += "       decode(nvl(VSC_REFDOCODE,'N'),'N','N','Y') REFDOCODE, "
            sqlstring += "       decode(nvl(VSC_MLC,'N'),'N','N','Y') mlc, decode(nvl(EMERGENCY_REG,'N'),'N','N','Y') EMERGENCY,nvl(PATIENT.BARCODE_PRINTED,'N') BARCODE,OPRACK.RKC_DESC RACK, "
            ' OPC_TOKEN_CHK is the hospital setting from VW_OPPARAM, defaulting to 'T' when null.
            ' It is computed per row but is the same on each row.
            sqlstring += " decode(nvl(VSC_CHARTPRINT,'N'),'N','N',VSC_CHARTPRINT) CHARTPRINT,VSC_MRDREMARKS,'CONSULT' MenuType,vsd_apptime,(select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,  "
            sqlstring += "  (SELECT "
            sqlstring += " decode(NVL(max(pt_no),'N'),'N','P',decode(TO_CHAR(max(chd_out),'DD-MM-YYYY') , TO_CHAR(sysdate,'DD-MM-YYYY'),'R','M')) miss"
            sqlstring += "  FROM CHARTOUT"
            sqlstring += "  WHERE pt_no = VISITDETL.pt_no"
            sqlstring += " AND chd_in IS NULL and CHC_MHCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            sqlstring += "  ) missChart"
            sqlstring += "    , '' CMC_CHECKINSLNO,PATIENT.ptc_servno, VISITDETL.vsc_chartstatusdesc ChartStatus, PATIENT.PTC_MRDSERNO ,"
            sqlstring += "nvl(patient.PTC_SCANNED,'N') PTC_SCANNED, "
            ' MultipleVisit counts the patient's visit rows on the same date and hospital, leaving
            ' out VSC_ENT 'C'. A count of 1 gives 'N', and 2 or more gives 'Y'. When no such row
            ' exists the subquery returns nothing and the outer nvl gives 'N'.
            sqlstring += " nvl((SELECT decode(Nvl(COUNT(pt_no),0),1,'N','Y') multvst FROM visitdetl vstsub where vstsub.VSD_DATE= VISITDETL.VSD_DATE and"
            sqlstring += "  vstsub.MH_CODE = VISITDETL.MH_CODE  and vstsub.pt_no=VISITDETL.pt_no and vstsub.VSC_ENT<>'C' GROUP BY vsd_date,pt_no,MH_CODE),'N') MultipleVisit, "
            sqlstring += " 'N' EMRCONSULT ,"
            sqlstring += " VISITdetl.vsn_printedtime,Users.Usc_Name,Opcounter.Cnc_Desc,Dpc_Desc, "
            sqlstring += "  (SELECT TO_CHAR(max(chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT WHERE pt_no = VISITDETL.PT_NO ) lastchartindate "
            ' ChartFor is the visit-type description. VSC_FEES is shown as 'Yes' or 'No', and as
            ' null for any other stored value.
            sqlstring += " ,Visittype.Vsc_Desc  ChartFor,   visitdetl.vsc_ent VISITSTATUS,decode(VISITDETL.VSC_FEES,'Y','Yes','N','No')VSC_FEES  "
            sqlstring += "  FROM VISITDETL,visitmast,PATIENT,DOCTOR,csession,VISITKEY,OPRACK,salutation,PATTYPE,Users,Opcounter,Speciality,Department,Visittype "
            sqlstring += "    WHERE(VISITDETL.VSC_SLNO = visitmast.vsc_slno)"
            sqlstring += "  AND PATIENT.PT_NO = VISITDETL.PT_NO "
            sqlstring += "  AND DOCTOR.DO_CODE = VISITDETL.DO_CODE "
            sqlstring += "  AND OPRACK.RK_CODE (+) = PATIENT.RK_CODE "
            sqlstring += "  AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
            ' VISITKEY joins on visitmast.VSC_SLNOUNIQ here, whereas GetConsultationRequestChart
            ' joins on VISITDETL.VSC_SLNO. Rows without a VISITKEY match, or without a counter in
            ' Opcounter (an inner join), are dropped.
            sqlstring += "   AND visitmast.VSC_SLNOUNIQ= VISITKEY.VSC_SLNO"
            sqlstring += "  AND Visitmast.Us_Code = Users.Us_Code(+) "
            sqlstring += "  AND Visitmast.Cn_Code = Opcounter.Cn_Code "
            sqlstring += "  AND patient.sa_code = salutation.sa_code"
            sqlstring += "  AND csession.cs_CODE = VISITDETL.cs_CODE"
            sqlstring += "  AND VISITDETL.VSC_CANCEL IS NULL"
            sqlstring += "  AND VISITDETL.VSC_ENT in('V', 'C','N')"
            sqlstring += "  AND VISITDETL.VSC_mark = 'N'"
            sqlstring += "  AND VISITDETL.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            sqlstring += "  AND Doctor.Sp_Code=Speciality.Sp_Code(+) "
            sqlstring += "  AND Speciality.Dp_Code = Department.Dp_Code(+) "
            sqlstring += "  AND Visitmast.Vsc_type = Visittype.Vsc_type(+) "
            ' An empty string counts as Nothing, so no date range is applied unless SheduleDate
            ' holds text. Both dates are read with the dd/MM/yyyy mask.
            If SheduleDate <> Nothing Then
                sqlstring += "  AND VISITDETL.VSD_DATE BETWEEN to_date (" & AddParam(oCmd, SheduleDate) & ",'dd/MM/yyyy') AND to_date (" & AddParam(oCmd, SheduleToDate) & ",'dd/MM/yyyy')"
            End If
            If ptno <> "" Then
                sqlstring += "  AND VISITDETL.PT_NO = " & AddParam(oCmd, ptno)
            End If
            If sDoCode <> "" Then
                sqlstring += "  AND VISITDETL.DO_CODE = " & AddParam(oCmd, sDoCode)
            End If
            If sFilterUnc = "N" Then
                sqlstring += "  AND VISITMAST.VSC_PTFLAG='N' "
            End If
            ' 'P' keeps charts not yet printed and 'Y' keeps printed ones. Any other value applies
            ' no print filter.
            If _sFilter = "P" Then
                sqlstring += "  AND nvl(VSC_CHARTPRINT,'N')='N' "
            ElseIf _sFilter = "Y" Then
                sqlstring += "  AND nvl(VSC_CHARTPRINT,'N')='Y' "
            End If
            ' The outlet narrows the list to its linked doctors only when an outlet is given and
            ' DROUTLET has at least one doctor for it. With zero links the outlet is ignored
            ' rather than yielding an empty list.
            If Outletcode <> Nothing AndAlso iCount > 0 Then
                sqlstring += " AND VISITDETL.DO_CODE IN (SELECT DO_CODE FROM DROUTLET WHERE OU_CODE=" & AddParam(oCmd, Outletcode) & ")"
            End If
            ' For printed charts the newest print comes first. PrintConsultChartout stores
            ' vsn_printedtime as a yymmddhh24missff4 number, so numeric order is time order.
            If _sFilter = "Y" Then
                sqlstring += " order by VISITdetl.vsn_printedtime DESC,VISITMAST.VSD_DATE DESC , REQBY, PTNAME "
            Else
                sqlstring += " order by VISITMAST.VSD_DATE DESC , REQBY, PTNAME "
            End If

            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patient-date-hospital groups with more than one visit row, returning the count,
    ''' patient and date for each. For example, a patient with three visit rows on one day at one
    ''' hospital yields one row with count 3.
    ''' </summary>
    Public Function GetMultipleVisit(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, Optional ByVal ptno As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Dim sFilterUnc As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = "select  count(pt_no),pt_no,vsd_date from visitdetl  "
            ' The WHERE keyword is added only when some filter follows, so calling with no
            ' arguments scans all visit rows. A patient number alone applies no hospital filter.
            If SheduleDate <> Nothing Or ptno <> "" Then sqlstring = sqlstring & " where"
            If SheduleDate <> Nothing Then
                sqlstring = sqlstring & "   VISITDETL.VSD_DATE BETWEEN to_date (" & AddParam(oCmd, SheduleDate) & ",'dd/MM/yyyy') AND to_date (" & AddParam(oCmd, SheduleToDate) & ",'dd/MM/yyyy')"
                sqlstring = sqlstring & "  AND VISITDETL.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            End If
            If ptno <> "" Then
                ' AND is needed only when the date clause was written before the patient clause.
                If SheduleDate <> Nothing Then sqlstring += " AND "
                sqlstring += "   VISITDETL.PT_NO = " & AddParam(oCmd, ptno)
            End If
            ' MH_CODE is grouped on but not selected, so the same patient and date at two
            ' hospitals yields two rows.
            sqlstring += " group by vsd_date,pt_no,MH_CODE having  count(pt_no)>1 "
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns advance bookings whose chart is not yet marked (ADC_CHARTMARK 'N') and not
    ''' cancelled, for the session hospital, newest date first. MenuType 'APP' and VISITSTATUS 'A'
    ''' tag the rows. SaveAppointmentChartout sets the mark that removes a booking from this list.
    ''' </summary>
    Public Function GetAppointmentChartRequest(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, Optional ByVal ptno As String = "", Optional ByVal _LstConThrEmrInd As Boolean = False, Optional ByVal sDocode As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "  SELECT ADVBOOKBLCK.DO_CODE DOCODE,pattype.PTC_DESC,ADVBOOKBLCK.PTC_STANDBY,"
            sqlstring += "       ADVBOOKBLCK.CS_CODE CSCODE,"
            sqlstring += "       ADVBOOKBLCK.DON_TOKEN SLNO,"
            sqlstring += "        ADVBOOKBLCK.PTD_DATE REQDATE,"
            sqlstring += "        ADVBOOKBLCK.PT_NO PTNO,ADVBOOKBLCK.DON_TOKEN TOKEN, "
            ' As in the visit lists, a standby booking shows its serial with "/2" appended, for
            ' example "12/2".
            sqlstring += "        (CASE WHEN PTC_STANDBY = 'Y' THEN to_char(APN_SERIALNO) ||'/2' ELSE to_char(APN_SERIALNO)  END)  AS TSLNO , "
            sqlstring += " INITCAP ( DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)  || Ptc_ptname)  PTNAME,"
            sqlstring += "        CSESSION.CSC_ALIAS SESION,"
            sqlstring += "             INITCAP (DOCTOR.DOC_NAME) REQBY,"
            sqlstring += "               '' takenby,'N' CROSSCONSULT,"
            sqlstring += "       ADVBOOKBLCK.DO_CODE,'A' typ,'' RR_SLNO,'' OUC_DESC,'' OUTLET, '' REQREMARKS,''TAKENBY, "
            sqlstring += " 'N' VISITCANCEL,'N' BK_SLNO,'N' REFDOCODE,'N' mlc,'N' EMERGENCY,'N' BARCODE,OPRACK.RKC_DESC RACK, "
            ' VSD_APPTIME carries the booking's PTD_DATETIME so that this list lines up column for
            ' column with the visit list.
            sqlstring += " decode(nvl(ADC_CHARTPRINT,'N'),'N','N',ADC_CHARTPRINT) CHARTPRINT,'' VSC_MRDREMARKS ,'APP' MenuType,PTD_DATETIME VSD_APPTIME,(select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK, "
            sqlstring += "  (SELECT "
            sqlstring += " decode(NVL(max(pt_no),'N'),'N','P',decode(TO_CHAR(max(chd_out),'DD-MM-YYYY') , TO_CHAR(sysdate,'DD-MM-YYYY'),'R','M')) miss"
            sqlstring += "  FROM CHARTOUT"
            sqlstring += "  WHERE pt_no = ADVBOOKBLCK.pt_no"
            sqlstring += " AND chd_in IS NULL  and CHC_MHCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            sqlstring += "  ) missChart"
            sqlstring += "    , '' CMC_CHECKINSLNO,PATIENT.ptc_servno, '' ChartStatus, PATIENT.PTC_MRDSERNO, "
            sqlstring += "  nvl(patient.PTC_SCANNED,'N') PTC_SCANNED, "
            sqlstring += "  'N' MultipleVisit, "
            sqlstring += " 'N' EMRCONSULT,Dpc_Desc  ,'' ChartFor,  'A' VISITSTATUS,'' Vsc_Fees "
            sqlstring += "      FROM ADVBOOKBLCK,PATIENT,CSESSION,DOCTOR,OPRACK,salutation,pattype,Speciality,Department "
            sqlstring += "      WHERE  ADVBOOKBLCK.ADC_CHARTMARK='N' "
            sqlstring += "       AND ADVBOOKBLCK.PT_NO = PATIENT.PT_NO"
            sqlstring += "       AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
            If ptno <> "" Then
                sqlstring += "          AND ADVBOOKBLCK.PT_NO=" & AddParam(oCmd, ptno)
            End If
            If sDocode <> "" Then
                sqlstring += "          AND ADVBOOKBLCK.DO_CODE=" & AddParam(oCmd, sDocode)
            End If
            sqlstring += "       AND OPRACK.RK_CODE (+) = PATIENT.RK_CODE "
            sqlstring += "       AND ADVBOOKBLCK.CS_CODE = CSESSION.CS_CODE"
            sqlstring += " AND patient.sa_code = salutation.sa_code"
            sqlstring += "       AND ADVBOOKBLCK.DO_CODE = DOCTOR.DO_CODE"
            sqlstring += "        AND ADVBOOKBLCK.ADC_CANCEL IS NULL"
            sqlstring += "        AND ADVBOOKBLCK.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            If SheduleDate <> Nothing Then
                ' The bounds are widened to the first and last second of the given days. A booking
                ' stored with a time on the end date still falls inside, whereas a plain
                ' dd/MM/yyyy bound would stop at midnight at the start of that day.
                sqlstring += "       AND ADVBOOKBLCK.PTD_DATE BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss') "
            End If
            sqlstring += " And Doctor.Sp_Code=Speciality.Sp_Code(+) "
            sqlstring += " and Speciality.Dp_Code = Department.Dp_Code(+) "
            sqlstring += " order by ADVBOOKBLCK.PTD_DATE desc "

            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns chart-outs not yet returned (CHD_IN null) for the session hospital, newest first,
    ''' shaped to match the other chart lists with MenuType 'CHARTOUT'. vsttype "O" gives visit and
    ''' new-registration chart-outs, "I" gives type 'I' chart-outs, and any other value gives a
    ''' UNION ALL of visit, requisition and booking/'I' chart-outs.
    ''' </summary>
    Public Function LodChartOutList(Optional ByVal SheduleDate As String = Nothing, Optional ByVal SheduleToDate As String = Nothing, Optional ByVal ptno As String = "", Optional ByVal vsttype As String = "", Optional ByVal sDocode As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            ' The "O" branch joins CHARTOUT.VSC_SLNO to VISITDETL to pick up session, token and
            ' standby serial, so only type 'N' and 'V' rows with a matching visit are listed.
            If vsttype = "O" Then
                sqlstring = "   SELECT CHD_OUT REQDATE,pattype.ptc_desc ,"
                sqlstring += " (select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,"
                sqlstring += "        (CASE WHEN visitdetl.PTC_STANDBY = 'Y' THEN to_char(visitdetl.VSN_SERIALNO) ||'/2' ELSE to_char(visitdetl.VSN_SERIALNO)  END)  AS TSLNO , "
                sqlstring += "         CHARTOUT.PT_NO PTNO, "
                sqlstring += "         INITCAP (DOC_NAME) REQBY, "
                sqlstring += "         '' SLNO,CSESSION.CSC_DESC SESION, "
                sqlstring += "         INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)|| Ptc_ptname) PTNAME, "
                sqlstring += "      CHARTOUT.VSC_CHARTTAKENBY TAKENBY, "
                sqlstring += "         '' OUTLET, '' REQREMARKS, '' CSCODE, "
                sqlstring += "         CHARTOUT.DO_CODE DOCODE, "
                sqlstring += "         'N' VISITCANCEL, "
                sqlstring += "         'N' BK_SLNO, "
                sqlstring += "         'N' REFDOCODE, "
                ' mlc comes from the visit master for the same serial and patient. It is 'N' when
                ' the flag is null, and null when the subquery finds no row.
                sqlstring += "          (select NVL(VSC_MLC,'N') from visitmast where visitmast.vsc_slno=visitdetl.vsc_slno and  visitmast.pt_no=visitdetl.pt_no) mlc,"
                sqlstring += "         'N' EMERGENCY, "
                sqlstring += "         'N' BARCODE,to_char(VISITDETL.VSN_TOKEN) TOKEN ,'N' CROSSCONSULT, "
                sqlstring += "         OPRACK.RKC_DESC RACK, "
                sqlstring += "         'N' CHARTPRINT,CHD_OUT,VSC_MRDREMARKS,'CHARTOUT' MenuType,'' VSD_APPTIME, 'Y' OPC_TOKEN_CHK,'P' missChart"
                sqlstring += "    ,CHARTOUT.CMC_CHECKINSLNO,PATIENT.ptc_servno, VISITDETL.vsc_chartstatusdesc ChartStatus, PATIENT.PTC_MRDSERNO, "
                sqlstring += "  nvl(patient.PTC_SCANNED,'N') PTC_SCANNED,"
                ' CType spells out the chart-out type code: V Visit, N New Registration, A
                ' Appointment, I IP, R Request. Any other code becomes an empty string, which
                ' Oracle stores as null.
                sqlstring += "                 DECODE (chc_type, "
                sqlstring += "                         'V', 'Visit', "
                sqlstring += "                         'N', 'New Registration', "
                sqlstring += "                         'A', 'Appointment', "
                sqlstring += "                         'I', 'IP', "
                sqlstring += "                         'R', 'Request', "
                sqlstring += "                         '') "
                sqlstring += "                    CType, "
                sqlstring += "                    'N' EMRCONSULT,Dpc_Desc,(SELECT TO_CHAR(max(c.chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT c WHERE c.pt_no = CHARTOUT.pt_no ) lastchartindate,'' Vsc_Fees  "
                sqlstring += "    FROM CHARTOUT, "
                sqlstring += "         PATIENT, "
                sqlstring += "         DOCTOR, "
                sqlstring += "         OPRACK, "
                sqlstring += "         salutation,VISITDETL,CSESSION,pattype,Speciality,Department  "
                sqlstring += "   WHERE     CHARTOUT.PT_NO = PATIENT.PT_NO "
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                If sDocode <> "" Then
                    sqlstring += "          AND CHARTOUT.DO_CODE=" & AddParam(oCmd, sDocode)
                End If
                sqlstring += "         AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE "
                sqlstring += "         AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
                sqlstring += "         AND patient.sa_code = salutation.sa_code "
                sqlstring += "         AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE "
                sqlstring += "         AND CHARTOUT.VSC_SLNO  =VISITDETL.VSC_SLNO "
                sqlstring += "         AND VISITDETL.CS_CODE=CSESSION.CS_CODE "
                sqlstring += "         AND CHARTOUT.CHD_IN IS NULL "
                sqlstring += "         AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "
                If SheduleDate <> Nothing Then
                    ' Same whole-day widening as in GetAppointmentChartRequest, applied to the
                    ' time the chart went out.
                    sqlstring += "         AND CHARTOUT.CHD_OUT BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss')"
                End If
                sqlstring += "          AND CHARTOUT.CHC_TYPE IN ('N','V') "
                sqlstring += " And Doctor.Sp_Code=Speciality.Sp_Code(+) "
                sqlstring += " and Speciality.Dp_Code = Department.Dp_Code(+) "
                sqlstring += "  ORDER BY  CHD_OUT DESC,REQBY,PTNAME "
            ElseIf vsttype = "I" Then
                sqlstring += "          SELECT CHD_OUT REQDATE,pattype.ptc_desc, "
                sqlstring += " (select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,"
                sqlstring += "        '' TSLNO , "
                sqlstring += "         CHARTOUT.PT_NO PTNO, "
                sqlstring += "         INITCAP (DOC_NAME) REQBY, "
                sqlstring += "         '' SLNO, '' SESION, "
                sqlstring += "         INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) || Ptc_ptname)  PTNAME, "
                sqlstring += "      CHARTOUT.VSC_CHARTTAKENBY TAKENBY, "
                sqlstring += "         '' OUTLET, '' REQREMARKS, '' CSCODE, "
                sqlstring += "         CHARTOUT.DO_CODE DOCODE, "
                sqlstring += "         'N' VISITCANCEL, "
                sqlstring += "         'N' BK_SLNO, "
                sqlstring += "         'N' REFDOCODE, "
                sqlstring += "         'N' mlc, "
                sqlstring += "         'N' EMERGENCY, "
                sqlstring += "         'N' BARCODE,'' TOKEN,'N' CROSSCONSULT, "
                sqlstring += "         OPRACK.RKC_DESC RACK, "
                sqlstring += "         'N' CHARTPRINT,CHD_OUT,'' VSC_MRDREMARKS,'CHARTOUT' MenuType, '' VSD_APPTIME,'Y' OPC_TOKEN_CHK,'P' missChart "
                sqlstring += "    ,CHARTOUT.CMC_CHECKINSLNO ,PATIENT.ptc_servno, '' ChartStatus, PATIENT.PTC_MRDSERNO, "
                sqlstring += "  nvl(patient.PTC_SCANNED,'N') PTC_SCANNED,"
                sqlstring += "                 DECODE (chc_type, "
                sqlstring += "                         'V', 'Visit', "
                sqlstring += "                         'N', 'New Registration', "
                sqlstring += "                         'A', 'Appointment', "
                sqlstring += "                         'I', 'IP', "
                sqlstring += "                         'R', 'Request', "
                sqlstring += "                         '') "
                sqlstring += "                    CType, "
                sqlstring += "                    'N' EMRCONSULT,Dpc_Desc,(SELECT TO_CHAR(max(c.chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT c WHERE c.pt_no = CHARTOUT.pt_no ) lastchartindate,'' Vsc_Fees  "
                sqlstring += "    FROM CHARTOUT, "
                sqlstring += "         PATIENT, "
                sqlstring += "         DOCTOR, "
                sqlstring += "         OPRACK, "
                sqlstring += "         salutation,pattype,Speciality,Department "
                sqlstring += "   WHERE CHARTOUT.PT_NO = PATIENT.PT_NO "
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                If sDocode <> "" Then
                    sqlstring += "          AND CHARTOUT.DO_CODE=" & AddParam(oCmd, sDocode)
                End If
                sqlstring += "         AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE "
                sqlstring += "         AND patient.sa_code = salutation.sa_code "
                sqlstring += "         AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE "
                sqlstring += "         AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
                sqlstring += "         AND CHARTOUT.CHD_IN IS NULL "
                sqlstring += "         AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "
                If SheduleDate <> Nothing Then
                    sqlstring += "         AND CHARTOUT.CHD_OUT BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss')"
                End If
                sqlstring += "          AND CHARTOUT.CHC_TYPE IN ('I') "
                ' The patient clause is added a second time. Each occurrence adds its own "?" and
                ' its own parameter in step, so positional binding stays aligned and the result is
                ' the same as a single clause.
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                sqlstring += " And Doctor.Sp_Code=Speciality.Sp_Code(+) "
                sqlstring += " and Speciality.Dp_Code = Department.Dp_Code(+) "
                sqlstring += "  ORDER BY  CHD_OUT DESC,REQBY,PTNAME "
            Else
                sqlstring = "   SELECT CHD_OUT REQDATE,pattype.ptc_desc ,"
                sqlstring += " (select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,"
                sqlstring += "        (CASE WHEN visitdetl.PTC_STANDBY = 'Y' THEN to_char(visitdetl.VSN_SERIALNO) ||'/2' ELSE to_char(visitdetl.VSN_SERIALNO)  END)  AS TSLNO , "
                sqlstring += "         CHARTOUT.PT_NO PTNO, "
                sqlstring += "         INITCAP (DOC_NAME) REQBY, "
                sqlstring += "         '' SLNO,CSESSION.CSC_DESC SESION, "
                sqlstring += "         INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias)|| Ptc_ptname) PTNAME, "
                sqlstring += "      CHARTOUT.VSC_CHARTTAKENBY TAKENBY, "
                sqlstring += "         '' OUTLET, '' REQREMARKS, '' CSCODE, "
                sqlstring += "         CHARTOUT.DO_CODE DOCODE, "
                sqlstring += "         'N' VISITCANCEL, "
                sqlstring += "         'N' BK_SLNO, "
                sqlstring += "         'N' REFDOCODE, "
                sqlstring += "         (select NVL(VSC_MLC,'N') from visitmast where visitmast.vsc_slno=visitdetl.vsc_slno and  visitmast.pt_no=visitdetl.pt_no) mlc, "
                sqlstring += "         'N' EMERGENCY, "
                sqlstring += "         'N' BARCODE,to_char(VISITDETL.VSN_TOKEN) TOKEN ,'N' CROSSCONSULT, "
                sqlstring += "         OPRACK.RKC_DESC RACK, "
                sqlstring += "         'N' CHARTPRINT,CHD_OUT,VSC_MRDREMARKS,'CHARTOUT' MenuType,'' VSD_APPTIME, 'Y' OPC_TOKEN_CHK,'P' missChart"
                sqlstring += "    ,CHARTOUT.CMC_CHECKINSLNO,PATIENT.ptc_servno, VISITDETL.vsc_chartstatusdesc ChartStatus, PATIENT.PTC_MRDSERNO, "
                sqlstring += "  nvl(patient.PTC_SCANNED,'N') PTC_SCANNED ,"
                sqlstring += "                 DECODE (chc_type, "
                sqlstring += "                         'V', 'Visit', "
                sqlstring += "                         'N', 'New Registration', "
                sqlstring += "                         'A', 'Appointment', "
                sqlstring += "                         'I', 'IP', "
                sqlstring += "                         'R', 'Request', "
                sqlstring += "                         '') "
                sqlstring += "                    CType, "
                sqlstring += "                    'N' EMRCONSULT,Dpc_Desc,(SELECT TO_CHAR(max(c.chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT c WHERE c.pt_no = CHARTOUT.pt_no ) lastchartindate "
                sqlstring += "   ,( Select Visittype.Vsc_Desc  ChartFor FROM visitmast,Visittype"
                sqlstring += "   WHERE visitmast.vsc_slno = visitdetl.vsc_slno AND visitmast.pt_no = visitdetl.pt_no and visitmast.Vsc_type=Visittype.Vsc_type(+)) ChartFor ,   visitdetl.vsc_ent VISITSTATUS,'' Vsc_Fees  "
                sqlstring += "    FROM CHARTOUT, "
                sqlstring += "         PATIENT, "
                sqlstring += "         DOCTOR, "
                sqlstring += "         OPRACK, "
                sqlstring += "         salutation,VISITDETL,CSESSION,pattype,Speciality,Department  "
                sqlstring += "   WHERE     CHARTOUT.PT_NO = PATIENT.PT_NO "
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                If sDocode <> "" Then
                    sqlstring += "          AND CHARTOUT.DO_CODE=" & AddParam(oCmd, sDocode)
                End If
                sqlstring += "         AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE "
                sqlstring += "         AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
                sqlstring += "         AND patient.sa_code = salutation.sa_code "
                sqlstring += "         AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE "
                sqlstring += "         AND CHARTOUT.VSC_SLNO  =VISITDETL.VSC_SLNO "
                sqlstring += "         AND VISITDETL.CS_CODE=CSESSION.CS_CODE "
                sqlstring += "         AND CHARTOUT.CHD_IN IS NULL "
                sqlstring += "         AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "
                If SheduleDate <> Nothing Then
                    sqlstring += "         AND CHARTOUT.CHD_OUT BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss')"
                End If
                sqlstring += "          AND CHARTOUT.CHC_TYPE IN ('N','V') "
                sqlstring += "          And Doctor.Sp_Code=Speciality.Sp_Code(+) "
                sqlstring += "          and Speciality.Dp_Code = Department.Dp_Code(+) "
                ' The second select covers requisition chart-outs (type 'R'). It links
                ' CHARTOUT.VSC_SLNO to the requisition's RR_SLNO and also to VISITDETL.VSC_SLNO,
                ' so a row appears only when both matches exist.
                sqlstring += "     UNION ALL "
                sqlstring += "          SELECT CHD_OUT REQDATE, pattype.ptc_desc,"
                sqlstring += " (select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,"
                sqlstring += "        (CASE WHEN visitdetl.PTC_STANDBY = 'Y' THEN to_char(visitdetl.VSN_SERIALNO) ||'/2' ELSE to_char(visitdetl.VSN_SERIALNO)  END)  AS TSLNO , "
                sqlstring += "         CHARTOUT.PT_NO PTNO, "
                sqlstring += "         RECORDREQUISITION.RRC_REQBY REQBY,'' SLNO, "
                sqlstring += "         CSESSION.CSC_DESC SESION, "
                sqlstring += "         INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) || Ptc_ptname)  PTNAME, "
                sqlstring += "      RECORDREQUISITION.RRC_TAKEN TAKENBY, "
                sqlstring += "         outlet.OUC_DESC OUTLET,  RECORDREQUISITION.RRC_DESC REQREMARKS, '' CSCODE, "
                sqlstring += "         CHARTOUT.DO_CODE DOCODE, "
                sqlstring += "         'N' VISITCANCEL, "
                sqlstring += "         'N' BK_SLNO, "
                sqlstring += "         'N' REFDOCODE, "
                sqlstring += "          (select NVL(VSC_MLC,'N') from visitmast where visitmast.vsc_slno=visitdetl.vsc_slno and  visitmast.pt_no=visitdetl.pt_no) mlc, "
                sqlstring += "         'N' EMERGENCY, "
                sqlstring += "         'N' BARCODE, '' TOKEN ,'N' CROSSCONSULT, "
                sqlstring += "         OPRACK.RKC_DESC RACK, "
                ' MenuTyp here does not rename anything, because the union result keeps the first
                ' select's column name MenuType.
                sqlstring += "         'N' CHARTPRINT,CHD_OUT,VSC_MRDREMARKS,'CHARTOUT' MenuTyp,'' VSD_APPTIME,'Y' OPC_TOKEN_CHK,'P' missChart "
                sqlstring += "    ,CHARTOUT.CMC_CHECKINSLNO,PATIENT.ptc_servno, VISITDETL.vsc_chartstatusdesc ChartStatus, PATIENT.PTC_MRDSERNO, "
                sqlstring += "     nvl(patient.PTC_SCANNED,'N') PTC_SCANNED,"
                sqlstring += "                 DECODE (chc_type, "
                sqlstring += "                         'V', 'Visit', "
                sqlstring += "                         'N', 'New Registration', "
                sqlstring += "                         'A', 'Appointment', "
                sqlstring += "                         'I', 'IP', "
                sqlstring += "                         'R', 'Request', "
                sqlstring += "                         '') "
                sqlstring += "                    CType, "
                sqlstring += "                    'N' EMRCONSULT,''Dpc_Desc,(SELECT TO_CHAR(max(c.chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT c WHERE c.pt_no = CHARTOUT.pt_no ) lastchartindate ,'' ChartFor,visitdetl.vsc_ent VISITSTATUS,'' Vsc_Fees "
                sqlstring += "    FROM CHARTOUT, "
                sqlstring += "         PATIENT, "
                sqlstring += "         OPRACK,pattype, "
                sqlstring += "         salutation,VISITDETL,CSESSION, "
                sqlstring += "  RECORDREQUISITION, outlet "
                sqlstring += "   WHERE     CHARTOUT.PT_NO = PATIENT.PT_NO "
                sqlstring += "  AND RECORDREQUISITION.RR_SLNO =CHARTOUT.VSC_SLNO "
                ' Only requisitions already charted out by SavePendingChartout ('Y') are listed.
                ' Requester, taker, outlet and remarks come from the requisition instead of the
                ' doctor.
                sqlstring += "  AND RECORDREQUISITION.RRC_CHATOUTSTATUS='Y' "
                sqlstring += "  AND RECORDREQUISITION.PT_NO=CHARTOUT.PT_NO "
                sqlstring += "  AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
                If ptno <> "" Then
                    sqlstring += "          AND RECORDREQUISITION.PT_NO=" & AddParam(oCmd, ptno)
                End If
                If sDocode <> "" Then
                    sqlstring += "          AND CHARTOUT.DO_CODE=" & AddParam(oCmd, sDocode)
                End If
                sqlstring += "         AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE "
                sqlstring += "         AND patient.sa_code = salutation.sa_code "
                sqlstring += "         AND CHARTOUT.VSC_SLNO  =VISITDETL.VSC_SLNO "
                sqlstring += "         AND VISITDETL.CS_CODE=CSESSION.CS_CODE "
                sqlstring += "         AND CHARTOUT.CHD_IN IS NULL "
                sqlstring += "         AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "
                If SheduleDate <> Nothing Then
                    sqlstring += "         AND CHARTOUT.CHD_OUT BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss')"
                End If
                sqlstring += "          AND CHARTOUT.CHC_TYPE IN ('R') AND RECORDREQUISITION.OU_CODE  = outlet.OU_CODE "
                ' The third select covers booking ('A') and 'I' chart-outs, which have no visit
                ' row, so session, token and serial are blank and VISITSTATUS is 'R'.
                sqlstring += "          UNION ALL "
                sqlstring += "          SELECT CHD_OUT REQDATE,pattype.ptc_desc, "
                sqlstring += " (select nvl(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK from VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & ") OPC_TOKEN_CHK,"
                sqlstring += "        '' TSLNO , "
                sqlstring += "         CHARTOUT.PT_NO PTNO, "
                sqlstring += "         INITCAP (DOC_NAME) REQBY, "
                sqlstring += "         '' SLNO, '' SESION, "
                sqlstring += "         INITCAP (DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias || '.', sac_alias) || Ptc_ptname)  PTNAME, "
                sqlstring += "      CHARTOUT.VSC_CHARTTAKENBY TAKENBY, "
                sqlstring += "         '' OUTLET, '' REQREMARKS, '' CSCODE, "
                sqlstring += "         CHARTOUT.DO_CODE DOCODE, "
                sqlstring += "         'N' VISITCANCEL, "
                sqlstring += "         'N' BK_SLNO, "
                sqlstring += "         'N' REFDOCODE, "
                sqlstring += "         'N' mlc, "
                sqlstring += "         'N' EMERGENCY, "
                sqlstring += "         'N' BARCODE,'' TOKEN,'N' CROSSCONSULT, "
                sqlstring += "         OPRACK.RKC_DESC RACK, "
                sqlstring += "         'N' CHARTPRINT,CHD_OUT,'' VSC_MRDREMARKS,'CHARTOUT' MenuType, '' VSD_APPTIME,'Y' OPC_TOKEN_CHK,'P' missChart "
                sqlstring += "    ,CHARTOUT.CMC_CHECKINSLNO ,PATIENT.ptc_servno, '' ChartStatus, PATIENT.PTC_MRDSERNO, "
                sqlstring += "    nvl(patient.PTC_SCANNED,'N') PTC_SCANNED,"
                sqlstring += "                 DECODE (chc_type, "
                sqlstring += "                         'V', 'Visit', "
                sqlstring += "                         'N', 'New Registration', "
                sqlstring += "                         'A', 'Appointment', "
                sqlstring += "                         'I', 'IP', "
                sqlstring += "                         'R', 'Request', "
                sqlstring += "                         '') "
                sqlstring += "                    CType, "
                sqlstring += "                    'N' EMRCONSULT,Dpc_Desc,(SELECT TO_CHAR(max(c.chd_in),'dd/MM/yyyy hh:mi:ss AM') FROM CHARTOUT c WHERE c.pt_no = CHARTOUT.pt_no ) lastchartindate ,'' ChartFor,'R' VISITSTATUS,'' Vsc_Fees "
                sqlstring += "    FROM CHARTOUT, "
                sqlstring += "         PATIENT, "
                sqlstring += "         DOCTOR, "
                sqlstring += "         OPRACK, "
                sqlstring += "         salutation,pattype,Speciality,Department "
                sqlstring += "   WHERE CHARTOUT.PT_NO = PATIENT.PT_NO "
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                If sDocode <> "" Then
                    sqlstring += "          AND CHARTOUT.DO_CODE=" & AddParam(oCmd, sDocode)
                End If
                sqlstring += "         AND OPRACK.RK_CODE(+) = PATIENT.RK_CODE "
                sqlstring += "         AND patient.sa_code = salutation.sa_code "
                sqlstring += "         AND CHARTOUT.DO_CODE = DOCTOR.DO_CODE "
                sqlstring += "         AND PATTYPE.PT_CODE(+) = PATIENT.PT_CODE "
                sqlstring += "         AND CHARTOUT.CHD_IN IS NULL "
                sqlstring += "         AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & " "
                If SheduleDate <> Nothing Then
                    sqlstring += "         AND CHARTOUT.CHD_OUT BETWEEN to_date (" & AddParam(oCmd, SheduleDate & " 00:00:00") & ",'dd/MM/yyyy hh24:mi:ss') AND to_date (" & AddParam(oCmd, SheduleToDate & " 23:59:59") & ",'dd/MM/yyyy hh24:mi:ss')"
                End If
                sqlstring += "          AND CHARTOUT.CHC_TYPE IN ('A','I') "
                sqlstring += "          And Doctor.Sp_Code=Speciality.Sp_Code(+) "
                sqlstring += "          and Speciality.Dp_Code = Department.Dp_Code(+) "
                If ptno <> "" Then
                    sqlstring += "          AND CHARTOUT.PT_NO=" & AddParam(oCmd, ptno)
                End If
                sqlstring += "  ORDER BY  CHD_OUT DESC,REQBY,PTNAME "
            End If
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Marks each given requisition as charted out and records who took it, all inside one
    ''' transaction. After commit the requisitions leave GetPendingRequestChart and appear in the
    ''' combined LodChartOutList once a type-'R' CHARTOUT row exists.
    ''' </summary>
    Public Function SavePendingChartout(ByVal _PendingChartout As Generic.List(Of MRDRequestChartDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            ' Beginning the transaction after Open ties every update in the loop to one commit. A
            ' failure on any item rolls back the items already updated.
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDRequestChartDto In _PendingChartout
                With itm
                    oCmd.Parameters.Clear()
                    ' The taker name is inlined with quotes doubled and the serial is bound. A
                    ' Nothing RRC_TAKEN throws a NullReferenceException on Replace, which rolls
                    ' back the batch.
                    sqlstring = "UPDATE RECORDREQUISITION  SET RRC_CHATOUTSTATUS = 'Y', RRC_TAKEN = '" & itm.RRC_TAKEN.Replace("'", "''").Trim & "' "
                    sqlstring = sqlstring & "   WHERE RR_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & "    "
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                End With
            Next
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' oTrans is still Nothing if the connection failed to open or the transaction failed
            ' to start, and the check skips the rollback in that case.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the readers, this method rethrows after logging, wrapping the cause, so the
            ' caller sees a failure instead of a return value.
            Throw New Exception("Failed to Save Pending Request Chartissue", ex)
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the MRD remarks of the visit line identified by serial and doctor code. An empty
    ''' argument is bound as an empty string, which Oracle treats as null, so no row matches.
    ''' </summary>
    Public Function GetRemarks(Optional ByVal slno As String = "", Optional ByVal docode As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = " SELECT VSC_MRDREMARKS"
            sqlstring += " FROM visitdetl "
            sqlstring = sqlstring & " WHERE VSC_SLNO = " & AddParam(oCmd, slno)
            sqlstring = sqlstring & " and DO_CODE=" & AddParam(oCmd, docode)

            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Writes remarks per visit line, with all values bound as parameters, in one transaction. On
    ''' failure it rolls back and logs without rethrowing; the function then falls through and
    ''' returns the Boolean default, False.
    ''' </summary>
    Public Function SaveRemarksChartout(ByVal _RemarksChartout As Generic.List(Of MRDRRemarksDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDRRemarksDto In _RemarksChartout
                With itm
                    oCmd.Parameters.Clear()
                    sqlstring = "UPDATE visitdetl  SET VSC_MRDREMARKS =" & AddParam(oCmd, itm.Remarks) & " "
                    sqlstring = sqlstring & "   WHERE VSC_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & " AND DO_CODE=" & AddParam(oCmd, itm.DoCode)
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                End With
            Next
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each visit line, a Checked item is marked as taken (VSC_MARK 'Y', taker, remarks,
    ''' chart-out date and session user), while an unchecked item only has its remarks saved.
    ''' Everything runs in one transaction. On failure it rolls back, logs and returns False by
    ''' falling through.
    ''' </summary>
    Public Function SaveConsultChartout(ByVal _PendingChartout As Generic.List(Of MRDVisitChartDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDVisitChartDto In _PendingChartout
                With itm
                    oCmd.Parameters.Clear()
                    If .Checked Then
                        ' Taker and remarks are inlined with quotes doubled. A Nothing value in
                        ' either throws, which rolls back the whole batch.
                        sqlstring = "UPDATE visitdetl  SET VSC_MARK = 'Y',VSC_CHARTTAKENBY = '" & itm.RRC_TAKEN.Trim.Replace("'", "''") & "',VSC_MRDREMARKS ='" & itm.Remarks.Replace("'", "''") & "' "
                        ' The binding order is session user, then serial, then doctor code,
                        ' matching the order of the three "?" markers in the finished statement.
                        sqlstring = sqlstring & "  ,VSD_CHARTOUTDATE=sysdate,VSC_CHARTMARKUSCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("UserCode")) & " "
                        sqlstring = sqlstring & "   WHERE VSC_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & " AND DO_CODE=" & AddParam(oCmd, itm.DoCode) & "    "
                        oCmd.CommandText = sqlstring
                        oCmd.ExecuteNonQuery()
                    Else
                        sqlstring = "UPDATE visitdetl  SET  VSC_MRDREMARKS ='" & itm.Remarks.Replace("'", "''") & "' "
                        sqlstring = sqlstring & "   WHERE VSC_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & " AND DO_CODE=" & AddParam(oCmd, itm.DoCode) & "    "
                        oCmd.CommandText = sqlstring
                        oCmd.ExecuteNonQuery()
                    End If
                End With
            Next
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' For each booking, it sets the chart mark and taker on ADVBOOKBLCK, then inserts an open
    ''' type-'A' row into CHARTOUT, both inside one transaction. The inserted row is what makes
    ''' LodRequestChartList drop the booking and LodChartOutList list it. A failure rolls back, logs
    ''' and returns False.
    ''' </summary>
    Public Function SaveAppointmentChartout(ByVal _AppointmentChartout As Generic.List(Of MRDAdvancdeBookChartDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDAdvancdeBookChartDto In _AppointmentChartout
                With itm
                    oCmd.Parameters.Clear()
                    ' The booking is identified by doctor, session, token, booking date and
                    ' LH_CODE against the session hospital code. An update matching no row raises
                    ' no error, yet the CHARTOUT insert below still runs.
                    sqlstring = "UPDATE ADVBOOKBLCK  SET ADC_CHARTMARK = 'Y',ADC_CHARTTAKENBY='" & itm.TakenBy.Trim.Replace("'", "''") & "'  "
                    sqlstring = sqlstring & " WHERE DO_CODE = " & AddParam(oCmd, itm.DoCode) & "    "
                    sqlstring = sqlstring & " AND CS_CODE = " & AddParam(oCmd, itm.CSCode) & "    "
                    sqlstring = sqlstring & " AND  DON_TOKEN = " & AddParam(oCmd, itm.DonToken) & "    "
                    ' The booking date is formatted with the invariant culture, so the dd/MM/yyyy
                    ' text matches the to_date mask regardless of server culture.
                    sqlstring = sqlstring & " AND  PTD_DATE =  to_date('" & itm.PTDDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                    sqlstring = sqlstring & " and LH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & "  "
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()

                    ' Clearing is required before the insert because the command still holds the
                    ' update's parameters, which would otherwise take the insert's leading "?"
                    ' positions.
                    oCmd.Parameters.Clear()
                    sqlstring = "insert into chartout (chd_out,vsc_slno, "
                    sqlstring += "   chc_type, pt_no, US_CODE, do_Code, "
                    sqlstring += "   VSC_CHARTTAKENBY,CHC_MHCODE,Chc_Outuscode) values    "
                    ' The chart-out time is the database's sysdate, vsc_slno is the literal
                    ' '0000000000', and the type is 'A'. US_CODE comes from session key "UsCode"
                    ' while Chc_Outuscode comes from "UserCode".
                    sqlstring = sqlstring & "   (sysdate, '0000000000','A'," & AddParam(oCmd, itm.PTNO) & ",   "
                    sqlstring = sqlstring & " " & AddParam(oCmd, System.Web.HttpContext.Current.Session("UsCode")) & "," & AddParam(oCmd, itm.DoCode) & ",    "
                    sqlstring = sqlstring & "  " & AddParam(oCmd, itm.TakenBy) & "," & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode")) & "," & AddParam(oCmd, System.Web.HttpContext.Current.Session("UserCode")) & ") "

                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                End With
            Next
            oTrans.Commit()
            oConn.Close()

            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Flags each given requisition as printed (RRC_CHARTPRINT 'Y') in one transaction;
    ''' GetPendingRequestChart shows this in its CHARTPRINT column. On failure it rolls back, logs
    ''' and returns False by falling through.
    ''' </summary>
    Public Function PrintPendingChartout(ByVal _PendingChartout As Generic.List(Of MRDRequestChartDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDRequestChartDto In _PendingChartout
                With itm
                    oCmd.Parameters.Clear()
                    sqlstring = "UPDATE RECORDREQUISITION  SET RRC_CHARTPRINT = 'Y' "
                    sqlstring = sqlstring & "   WHERE RR_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & "    "
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                End With
            Next
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Flags visit lines as printed and stamps vsn_printedtime. A single item with an empty DoCode
    ''' is treated as a comma-separated list of visit serials updated in one statement. Otherwise
    ''' each item updates its own serial and doctor line. Everything is in one transaction, and a
    ''' failure returns False.
    ''' </summary>
    Public Function PrintConsultChartout(ByVal _PendingChartout As Generic.List(Of MRDVisitChartDto)) As Boolean

        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Dim IsSave As Boolean = False
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            ' The list form applies only when exactly one item is passed and its DoCode is empty.
            ' A single item with a DoCode leaves IsSave False and falls through to the per-item
            ' loop.
            If _PendingChartout.Count = 1 Then
                For Each itm As MRDVisitChartDto In _PendingChartout
                    With itm
                        oCmd.Parameters.Clear()
                        ' The database clock formatted as yymmddhh24missff4 gives 16 digits (year
                        ' to seconds plus four fractional digits). It is inlined unquoted, so it
                        ' is stored as a number that sorts in time order.
                        Dim sqlDate As String = "Select to_char(systimestamp,'yymmddhh24missff4') from dual"
                        oCmd.CommandText = sqlDate
                        Dim sdate As String = oCmd.ExecuteScalar()
                        Dim SlnoCurth As New List(Of String)
                        ' Each comma-separated serial becomes its own bound parameter. "S1,S2"
                        ' yields "in (?,?)" with two parameters in the same order.
                        For Each slnoPart As String In itm.RR_SLNO.Split(","c)
                            SlnoCurth.Add(AddParam(oCmd, slnoPart))
                        Next
                        If itm.DoCode = "" Then
                            sqlstring = "UPDATE visitdetl  SET VSC_CHARTPRINT = 'Y' , vsn_printedtime= " & sdate & ""
                            sqlstring = sqlstring & "   WHERE VSC_SLNO" & " in (" & String.Join(",", SlnoCurth) & ")"
                            oCmd.CommandText = sqlstring
                            oCmd.ExecuteNonQuery()
                            IsSave = True
                        End If
                    End With
                Next
            End If
            ' In the per-item path each item fetches a fresh timestamp, so items in one call can
            ' carry slightly different printed times.
            If Not IsSave Then
                For Each itm As MRDVisitChartDto In _PendingChartout
                    With itm
                        oCmd.Parameters.Clear()
                        Dim sdate As String
                        Dim sqlDate As String = "Select to_char(systimestamp,'yymmddhh24missff4') from dual"
                        oCmd.CommandText = sqlDate
                        sdate = oCmd.ExecuteScalar()
                        sqlstring = "UPDATE visitdetl  SET VSC_CHARTPRINT = 'Y', vsn_printedtime= " & sdate & " "
                        sqlstring = sqlstring & "   WHERE VSC_SLNO = " & AddParam(oCmd, itm.RR_SLNO) & " AND DO_CODE=" & AddParam(oCmd, itm.DoCode) & "    "
                        oCmd.CommandText = sqlstring
                        oCmd.ExecuteNonQuery()
                    End With
                Next
            End If

            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Flags each booking as printed (ADC_CHARTPRINT 'Y') using the same key as
    ''' SaveAppointmentChartout: doctor, session, token, invariant-formatted date and LH_CODE. It
    ''' runs in one transaction, and a failure returns False.
    ''' </summary>
    Public Function PrintAppointmentChartout(ByVal _AppointmentChartout As Generic.List(Of MRDAdvancdeBookChartDto)) As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            For Each itm As MRDAdvancdeBookChartDto In _AppointmentChartout
                With itm
                    oCmd.Parameters.Clear()
                    sqlstring = "UPDATE ADVBOOKBLCK  SET ADC_CHARTPRINT = 'Y' "
                    sqlstring = sqlstring & "   WHERE DO_CODE = " & AddParam(oCmd, itm.DoCode) & "    "
                    sqlstring = sqlstring & "  AND CS_CODE = " & AddParam(oCmd, itm.CSCode) & "    "
                    sqlstring = sqlstring & " AND  DON_TOKEN = " & AddParam(oCmd, itm.DonToken) & "    "
                    sqlstring = sqlstring & " AND  PTD_DATE =  to_date('" & itm.PTDDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')  "
                    sqlstring = sqlstring & " and LH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & "  "
                    oCmd.CommandText = sqlstring
                    oCmd.ExecuteNonQuery()
                End With
            Next
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function



    ''' <summary>
    ''' Declared without an As clause, so callers receive an Object holding the DataTable (or
    ''' Nothing on failure). It lists every unmarked, uncancelled visit with status 'V' for the
    ''' session hospital, with no date filter, newest first.
    ''' </summary>
    Public Function GetConsultationLineChart()
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = "   SELECT visitdetl.pt_no PTNO,"
            sqlstring += " INITCAP (PATIENT.PTC_PTNAME) PTNAME,"
            sqlstring += "  visitmast.VSD_DATE REQDATE,"
            sqlstring += "  csession.csc_alias SESION,"
            sqlstring += "  INITCAP (DOCTOR.DOC_NAME) REQBY,'N','',"
            sqlstring += "  VISITDETL.DO_CODE DOCODE,'C' TYP,"
            sqlstring += "   visitdetl.vsc_slno SLNO,'','' OUTLET,'' REQREMARKS,'' CSCODE,'' TANKENBY, "
            sqlstring += "    decode(nvl(VISITDETL.VSC_CANCEL,'N'),'N','N','Y') VISITCANCEL ,VISITDETL.BK_SLNO, "
            sqlstring += "       decode(nvl(VSC_REFDOCODE,'N'),'N','N','Y') REFDOCODE, "
            sqlstring += "       decode(nvl(VSC_MLC,'N'),'N','N','Y') mlc, decode(nvl(EMERGENCY_REG,'N'),'N','N','Y') EMERGENCY,PATIENT.BARCODE_PRINTED BARCODE,OPRACK.RKC_DESC RACK, "
            sqlstring += " decode(nvl(VSC_CHARTPRINT,'N'),'N','N',VSC_CHARTPRINT) CHARTPRINT "
            sqlstring += "  FROM VISITDETL,visitmast,PATIENT,DOCTOR,csession,VISITKEY,OPRACK "
            sqlstring += "    WHERE(VISITDETL.VSC_SLNO = visitmast.vsc_slno)"
            sqlstring += "  AND PATIENT.PT_NO = VISITDETL.PT_NO "
            sqlstring += "  AND DOCTOR.DO_CODE = VISITDETL.DO_CODE "
            sqlstring += "  AND OPRACK.RK_CODE (+) = PATIENT.RK_CODE "
            sqlstring += "  AND VISITDETL.VSC_SLNO=VISITKEY.VSC_SLNO "
            sqlstring += "  AND csession.cs_CODE = VISITDETL.cs_CODE"
            sqlstring += "  AND VISITDETL.VSC_CANCEL IS NULL"
            sqlstring += "  AND VISITDETL.VSC_ENT = 'V'"
            sqlstring += "  AND VISITDETL.VSC_mark = 'N'"
            sqlstring += "  AND VISITDETL.MH_CODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))

            sqlstring = sqlstring + " order by VISITDETL.VSD_DATE desc "
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using

            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's second-latest visit date at the session hospital as dd/MM/yyyy text.
    ''' It returns "" when there are fewer than two visit rows, and Nothing on failure.
    ''' </summary>
    Public Function GetVisitDate(Optional ByVal ptno As String = "") As String
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            ' ROWNUM is numbered in an outer level after the inner ORDER BY, so rnum 2 is the
            ' second row in date order. The count is by visit rows, not by days: two rows on the
            ' latest day make rnum 2 that same day.
            Dim sqlstring As String = "SELECT to_char(vsd_date, 'DD/MM/YYYY') vsd_date FROM (  "
            sqlstring += " SELECT vsd_date, ROWNUM rnum FROM "
            sqlstring += "       (SELECT vsd_date FROM VISITDETL  "
            sqlstring += "       where VISITDETL.pt_no = " & AddParam(oCmd, ptno) & " and Mh_code=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & "  "
            sqlstring += "  ORDER BY vsd_date desc)) WHERE    rnum = 2 "

            oCmd.CommandText = sqlstring

            Dim vsddate As String
            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            If dt.Rows.Count > 0 Then
                vsddate = dt.Rows(0)("vsd_date")
            Else
                vsddate = ""
            End If

            oConn.Close()

            Return vsddate


        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists uncancelled visits with status 'V', 'C' or 'N' for the session hospital, newest first,
    ''' without the VSC_mark filter the chart-request lists use. Doctor selection comes either from
    ''' Docode or from the doctors DROUTLET links to OutletCode, so one of them must be supplied for
    ''' any rows to return.
    ''' </summary>
    Public Function GetConsultationList(Optional ByVal SheduleDate As Date = Nothing, Optional ByVal SheduleToDate As Date = Nothing, Optional ByVal ptno As String = "", Optional ByVal Docode As String = "", Optional ByVal OutletCode As String = "") As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Dim sFilterUnc As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "           SELECT visitdetl.pt_no PTNO,  visitdetl.VSC_FIRST, pattype.PTC_DESC, ( CASE    WHEN visitdetl.PTC_STANDBY = 'Y'    THEN TO_CHAR(VSN_SERIALNO)"
            sqlstring += "         ||'/2' ELSE TO_CHAR(VSN_SERIALNO)  END) AS TSLNO ,"
            sqlstring += "    INITCAP ( DECODE (INSTR (SAC_ALIAS, '.'), 0, sac_alias  || '.', sac_alias)  || Ptc_ptname) PTNAME,"
            sqlstring += "    visitmast.VSD_DATE REQDATE,  csession.csc_alias SESION,"
            sqlstring += "    INITCAP (DOCTOR.DOC_NAME) REQBY,  VISITDETL.DO_CODE DOCODE,"
            sqlstring += "  'C' TYP,  VISITDETL.VSN_TOKEN TOKEN ,"
            sqlstring += "    visitdetl.vsc_slno SLNO,  '',"
            sqlstring += "   DECODE(NVL(VISITDETL.VSC_CANCEL,'N'),'N','N','Y') VISITCANCEL ,"
            sqlstring += "    NVL(VISITDETL.BK_SLNO,0) BK_SLNO,  'N' CROSSCONSULT,"
            sqlstring += "    DECODE(NVL(VSC_REFDOCODE,'N'),'N','N','Y') REFDOCODE,"
            sqlstring += " nvl(patient.PTC_SCANNED,'N') PTC_SCANNED , "
            sqlstring += "    DECODE(NVL(VSC_MLC,'N'),'N','N','Y') mlc,"
            sqlstring += "    DECODE(NVL(EMERGENCY_REG,'N'),'N','N','Y') EMERGENCY,"
            sqlstring += "    NVL(PATIENT.BARCODE_PRINTED,'N') BARCODE,"
            sqlstring += "     DECODE(NVL(VSC_CHARTPRINT,'N'),'N','N',VSC_CHARTPRINT) CHARTPRINT,"
            sqlstring += "            (SELECT NVL(OPC_TOKEN_CHK,'T') OPC_TOKEN_CHK FROM VW_OPPARAM where MH_CODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode"))
            sqlstring += "         ) OPC_TOKEN_CHK,"
            ' missChart here returns the patient number when the patient has an open chart-out at
            ' this hospital, and 'N' otherwise. This differs from the 'P'/'R'/'M' codes of the
            ' other lists.
            sqlstring += "         (SELECT NVL(MAX( pt_no),'N')"
            sqlstring += "   FROM CHARTOUT"
            sqlstring += "   WHERE pt_no = visitdetl.pt_no"
            sqlstring += "         AND chd_in IS NULL and CHC_MHCODE=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " "
            ' The PATTYPE column carries the visit entry status VSC_ENT, with null read as 'N'.
            sqlstring += "         ) missChart,NVL(VISITDETL.VSC_ENT,'N') PATTYPE  "
            sqlstring += "   FROM VISITDETL, visitmast, PATIENT,"
            sqlstring += "     DOCTOR, csession, VISITKEY, salutation, PATTYPE"
            sqlstring += "   WHERE(VISITDETL.VSC_SLNO = visitmast.vsc_slno)"
            sqlstring += "       AND PATIENT.PT_NO         = VISITDETL.PT_NO"
            sqlstring += "       AND DOCTOR.DO_CODE        = VISITDETL.DO_CODE"
            sqlstring += "       AND PATTYPE.PT_CODE(+)    = PATIENT.PT_CODE"
            sqlstring += "       AND visitmast.VSC_SLNOUNIQ= VISITKEY.VSC_SLNO"
            sqlstring += "       AND patient.sa_code       = salutation.sa_code"
            sqlstring += "       AND csession.cs_CODE      = VISITDETL.cs_CODE"
            sqlstring += "       AND VISITDETL.VSC_CANCEL IS NULL"
            sqlstring += "       AND VISITDETL.VSC_ENT    IN('V','C','N')"
            If ptno <> "" Then
                sqlstring += "       AND VISITDETL.PT_NO=" & AddParam(oCmd, ptno)
            End If
            ' An empty Docode equals Nothing in VB, so it takes the outlet path. If OutletCode is
            ' also empty, the bound "" is null in Oracle, OU_CODE = null matches nothing, and the
            ' list is empty.
            If Docode <> Nothing Then
                sqlstring += "       AND visitdetl.do_code =" & AddParam(oCmd, Docode)
            Else
                sqlstring += "       AND VISITDETL.DO_CODE IN (SELECT DO_CODE FROM DROUTLET WHERE OU_CODE=" & AddParam(oCmd, OutletCode) & ")"
            End If
            ' A Date left at Nothing is the minimum date, so the range is applied only when both
            ' bounds are set. The dates are formatted with the invariant culture to match the
            ' to_date mask.
            If Not SheduleDate = Nothing And Not SheduleToDate = Nothing Then
                sqlstring = sqlstring + "     AND VISITDETL.VSD_DATE BETWEEN to_date ('" & SheduleDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') AND to_date ('" & SheduleToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            End If
            sqlstring = sqlstring + "       AND VISITDETL.MH_CODE      = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode"))
            sqlstring += "       ORDER BY VISITMAST.VSD_DATE DESC ,  REQBY,  PTNAME "
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            oConn.Close()

            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns CMC_CHECKINSLNO values from the patient's chart-outs at the session hospital. With a
    ''' positive BKSLNO it returns the open ones (CHD_IN null); otherwise it returns those tied to
    ''' visit serial vscslno. VisitDate, when set, keeps chart-outs taken on or before the end of
    ''' that day.
    ''' </summary>
    Public Function GetPatientTrack(Optional ByVal PatientNo As String = Nothing, Optional ByVal VisitDate As Date = Nothing, Optional vscslno As String = "", Optional BKSLNO As Long = 0) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Dim sqlstring As String = ""
        Dim sFilterUnc As String = ""

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = "select  cmc_checkinslno from CHARTOUT where  "
            ' The date clause ends with AND and every later clause starts with AND, so PatientNo
            ' must be supplied for the WHERE text to join up.
            If VisitDate <> Nothing Then
                sqlstring += "   CHARTOUT.CHD_OUT <=to_date ('" & VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') AND"
            End If
            If PatientNo <> "" Then
                sqlstring = sqlstring & "   CHARTOUT.PT_NO = " & AddParam(oCmd, PatientNo)
            End If
            ' BKSLNO only selects which branch applies; its value is never sent to the database.
            If BKSLNO > 0 Then
                sqlstring += "  AND  CHARTOUT.CHD_IN is null"
            Else
                sqlstring = sqlstring & "  AND CHARTOUT.VSC_SLNO = " & AddParam(oCmd, vscslno)
            End If
            sqlstring = sqlstring & "  AND CHARTOUT.CHC_MHCODE = " & AddParam(oCmd, System.Web.HttpContext.Current.Session("hoCode"))
            oCmd.CommandText = sqlstring

            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            oConn.Close()
            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the patient's name with salutation and the doctor name for each visit line on
    ''' vsddate at the session hospital. Only the date part of vsddate is used.
    ''' </summary>
    Public Function GetPatientDetails(ByVal PatientNo As String, ByVal vsddate As Date) As DataTable

        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()

        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            Dim strSql As String
            ' The name joins alias and patient name with a space before INITCAP, so "MR" and
            ' "JOHN" give "Mr John". salutation is outer-joined, so a missing alias leaves a
            ' leading space.
            strSql = "select initcap(sac_alias ||' '|| ptc_ptname) ptc_ptname ,sac_alias,initcap(Doc_name) Doc_name from patient,doctor,visitdetl,salutation where  "
            strSql += " visitdetl.pt_no=patient.pt_no "
            strSql += " and doctor.do_code=visitdetl.do_code "
            strSql += " and patient.sa_code=salutation.sa_code(+) "
            strSql += " and patient.pt_no=" & AddParam(oCmd, PatientNo) & " and visitdetl.mh_code=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " "
            strSql += " and visitdetl.vsd_date=to_date ('" & vsddate.Date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy')"
            oCmd.CommandText = strSql

            Using DReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(DReader)
            End Using

            oConn.Close()
            Return dt
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Stores a status description on one visit line identified by serial and doctor. It runs in a
    ''' transaction so a failed update is rolled back, and returns False after logging.
    ''' </summary>
    Public Function SaveChartDescription(ByVal VscSlno As String, Optional ByVal Docode As String = "", Optional ByVal Desc As String = "") As Boolean
        Dim oDB As New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim oTrans As OleDbTransaction
        Dim sqlstring As String = ""
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans
            sqlstring = "UPDATE visitdetl SET vsc_chartstatusdesc = " & AddParam(oCmd, Desc) & "  WHERE VSC_SLNO = " & AddParam(oCmd, VscSlno) & " AND DO_CODE = " & AddParam(oCmd, Docode) & " "
            oCmd.CommandText = sqlstring
            oCmd.ExecuteNonQuery()
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds the patient's latest other visit at the session hospital: the highest serial, not
    ''' cancelled, excluding _vscslno. If an admission at this hospital (the patient's highest
    ''' ip_no) began after that visit's date, the IP details are returned with PATTYPE 'IP';
    ''' otherwise the OP details of that visit are returned with PATTYPE 'OP'.
    ''' </summary>
    Public Function GetPatientLastVisitDetails(ByVal PatientNo As String, ByVal _vscslno As String) As DataTable
        Dim oDB As New AppSettings()
        Dim oConn As New OleDbConnection()
        Dim oCmd As New OleDbCommand()
        Dim dt As New DataTable()
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            Dim strsql As String = " Select MAX(vsc_slno)  "
            strsql += " FROM visitmast  WHERE pt_no = " & AddParam(oCmd, PatientNo) & " AND vsc_slno  not in (" & AddParam(oCmd, _vscslno) & ") AND NVL(VSC_CANCEL,'N') ='N' and mh_code=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " "
            oCmd.CommandText = strsql
            ' MAX returns a null row when no prior visit exists, which becomes "". IIf evaluates
            ' both arguments, so the scalar query runs twice. With "" the later lookups compare
            ' against null and find nothing, so an empty table comes back.
            Dim vscslno As String = IIf(IsDBNull(oCmd.ExecuteScalar()), "", oCmd.ExecuteScalar())
            oCmd.Parameters.Clear()
            ' The subquery takes the highest ip_no across all of the patient's admissions; the
            ' outer hospital filter then keeps it only if that admission belongs to the session
            ' hospital. Bed is outer-joined, yet the Nurstation condition has no (+), so an
            ' admission without a matching ward row drops out.
            strsql = "    select DISTINCT to_char(ipadmiss.ipd_date,'dd/mm/yyyy hh:mi:ss AM')  ipd_date,ipadmiss.ip_no,bed.bd_code , Bed.bdc_no,Nurstation.NS_CODE,Nurstation.NSC_DESC,department.DPC_DESC,department.DP_CODE,'IP' PATTYPE,doctor.DOC_NAME from ipadmiss,bed,department,Speciality,doctor,Nurstation where ip_no in(select max(ip_no) from ipadmiss ipadm where ipadm.pt_no=" & AddParam(oCmd, PatientNo) & ")"
            strsql += "and ipadmiss.bd_code= bed.bd_code(+) "
            strsql += " AND Bed.NS_CODE = Nurstation.NS_CODE "
            strsql += "and ipadmiss.do_code= doctor.do_code (+)"
            strsql += "and doctor.sp_code= Speciality.sp_code (+)"
            strsql += "and Speciality.dp_code= department.dp_code(+)  and ipadmiss.ipc_mhcode=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " "
            ' Only an admission dated strictly after the previous visit's date counts, which is
            ' what decides between the IP and OP result.
            strsql += "and ipd_date > (select vsd_date from visitmast where vsc_slno=" & AddParam(oCmd, vscslno) & " and visitmast.pt_no =ipadmiss.pt_no and mh_code=" & AddParam(oCmd, System.Web.HttpContext.Current.Session("HoCode")) & " )"
            oCmd.CommandText = strsql
            Using dReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(dReader)
            End Using
            ' An empty IP result falls back to the OP query on the same command, so its parameters
            ' are cleared first.
            If dt.Rows.Count > 0 Then
                oConn.Close()
                Return dt
            Else
                Dim dtvistlist As New DataTable()
                oCmd.Parameters.Clear()
                strsql = "select DISTINCT to_char(visitmast.vsd_date,'dd/mm/yyyy hh:mi:ss AM') vsd_date,visitdetl.pt_no,department.DPC_DESC,department.DP_CODE,doctor.DOC_NAME,'' ip_no,'' NSC_DESC,'' ipd_date,'OP' PATTYPE from visitmast,visitdetl,Speciality,doctor,department where "
                strsql += " visitdetl.do_code= doctor.do_code(+) "
                strsql += "and doctor.sp_code= Speciality.sp_code(+) "
                strsql += "and Speciality.dp_code= department.dp_code(+) "
                strsql += "and visitdetl.vsc_slno = visitmast.vsc_slno "
                strsql += "and visitmast.pt_no = " & AddParam(oCmd, PatientNo)
                strsql += "and visitmast.vsc_slno =" & AddParam(oCmd, vscslno)
                oCmd.CommandText = strsql
                Using DRead As OleDbDataReader = oCmd.ExecuteReader()
                    dtvistlist.Load(DRead)
                End Using
                oConn.Close()
                Return dtvistlist
            End If
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns DPC_DESCRIPTION for one DOSPRINTFILE serial. The Long is inlined as digits, so no
    ''' quoting is needed. A null description returns "", and a failure returns Nothing.
    ''' </summary>
    Public Function GetDosPrintFile(ByVal _DpnSlno As Long) As String
        Dim oDB As New AppSettings()
        Dim dt As DataTable
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim Dp_desc As String
        dt = New DataTable()
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn
            sqlstring = "  SELECT DPC_DESCRIPTION "
            sqlstring += "    FROM  DOSPRINTFILE "
            sqlstring += "   WHERE     "
            sqlstring = sqlstring & "  dpn_slno=" & _DpnSlno & ""

            oCmd.CommandText = sqlstring

            ' ExecuteScalar returns Nothing rather than DBNull when no row matches, so IsDBNull is
            ' False and Dp_desc ends up Nothing, not "". IIf runs the query twice, because both of
            ' its arguments are evaluated.
            Dp_desc = IIf(IsDBNull(oCmd.ExecuteScalar()), "", oCmd.ExecuteScalar())
            Return Dp_desc
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the department name of a doctor by joining doctor to speciality to department. It
    ''' returns "" for a null name, and Nothing when no row matches or on failure.
    ''' </summary>
    Public Function GetDocDepName(ByVal _Docode As String) As String
        Dim oDB As New AppSettings()
        Dim dt As DataTable
        Dim oCmd As New OleDbCommand()
        Dim oConn As New OleDbConnection()
        Dim sqlstring As String = ""
        Dim Dp_desc As String
        dt = New DataTable()
        Try
            oConn.ConnectionString = oDB.GetConnectionString()
            oConn.Open()
            oCmd.Connection = oConn

            sqlstring = "SELECT dpc_desc FROM department JOIN SPECIALITY ON department.dp_code = SPECIALITY.dp_code "
            sqlstring = sqlstring & "  JOIN doctor ON doctor.sp_code =SPECIALITY.sp_code AND do_code      =" & AddParam(oCmd, _Docode)

            oCmd.CommandText = sqlstring

            ' If several rows match, ExecuteScalar takes the first column of the first row. IIf
            ' evaluates both arguments, so the query runs twice.
            Dp_desc = IIf(IsDBNull(oCmd.ExecuteScalar()), "", oCmd.ExecuteScalar())
            Return Dp_desc
        Catch ex As Exception
            Dim objLog As AppSettings = oDB
            objLog.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


End Class
