' Reads and writes outpatient clinic data in an Oracle database over OleDb for a web application.
' It covers doctors' visit lists, patient block messages, chart movements, doctor leave,
' appointments, external admissions with their progress notes, insurance queries, TV patient
' calling and audit logs. Each public method builds its own SQL text, or a short fixed series of
' statements, and runs it on a connection it opens itself. It returns a DataTable, a DTO list, a
' string or a Boolean. Many methods take the hospital, user or doctor code from the ASP.NET
' session of the current request, so they must run while HttpContext.Current carries that session.
' The external admission methods move VISITDETL.VSC_EXTADMN between states:
' GetEmpanelledRequestList lists visits at 'R', EmpanelledPatientAdmit sets 'A',
' EmpanelledPatientDischarge sets 'D' and EmpanelledAdmissionCancel puts the visit back to 'R'.
Imports System.Data.OleDb
Imports System.Collections.Generic
Imports System.Globalization
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
''' <summary>
''' The methods share one shape: create AppSettings, open an OleDbConnection with its connection
''' string, run commands, then close or dispose the connection in Finally. An exception raised
''' inside a method's Try block is logged through AppSettings.SaveTextToFile with the declaring
''' type, method name, message and raw request URL. It is then turned into a return value (Nothing,
''' False or an empty string) instead of being rethrown, so callers detect failure by testing that
''' value.
''' </summary>
Public Class OutPatientDAL

    ''' <summary>
    ''' Schema prefix for clinical tables, loaded from AppSettings.GetClinicalUser at the start of
    ''' each method that needs it. It is concatenated directly in front of table names such as
    ''' oppatientconsult, opdisentry and pharmacysettings, so any separator must already be part of
    ''' the returned value. As an instance field it holds whatever the most recent such method on
    ''' this object loaded; GetAppointmentAsDt uses its own local copy instead.
    ''' </summary>
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Turns any value into text that can sit inside a single-quoted SQL literal by doubling each
    ''' apostrophe. Concatenating with an empty string first maps Nothing to an empty string. So
    ''' SqlText(Nothing) gives "" and SqlText("it's") gives "it''s", which Oracle reads back as
    ''' it's.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        Return ("" & value).Replace("'", "''")
    End Function

    ''' <summary>
    ''' Builds a doctor's visit list for the session hospital. DoCode "All" covers every doctor
    ''' linked to UserCode in userdrlink and adds the doctor name column; any other value restricts
    ''' the list to that doctor. ERList picks the mode: "OB" lists visits under observation
    ''' (VSC_OBSERVATION 'D' or 'Y') with room and bed, "Y" excludes them, and anything else applies
    ''' no observation filter. TriageCat narrows to one triage category and PageCallFrm "API"
    ''' changes the sort. Nothing is returned when the query fails.
    ''' </summary>
    Public Function GetOutPatientList(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "", Optional ByVal PageCallFrm As String = "", Optional ByVal ERList As String = "", Optional ByVal TriageCat As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            ' The clinical schema prefix is loaded before any SQL is built because the subqueries
            ' below splice it in front of oppatientconsult, opdisentry and pharmacysettings.
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery &= "     SELECT visitdetl.vsc_slno,  "

            sQuery &= "     visitdetl.pt_no, visitdetl.do_Code,  "
            ' doctor.doc_name is valid only when the doctor table is also in FROM and joined. The
            ' matching DoCode = "All" blocks further down add both, so all three places must
            ' change together.
            If (DoCode = "All") Then
                sQuery &= "  doctor.doc_name,"
            End If
            sQuery &= "         INITCAP (patient.ptc_ptname) PatientName, "
            sQuery &= "         INITCAP (patient.PTC_NATIONALITY) Nationality, "
            sQuery &= "         PATIENT.PTN_YEARAGE, "
            sQuery &= "         PATIENT.ptc_sex, "
            sQuery &= "         PATIENT.PTD_DOB, "
            sQuery &= "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto, "
            sQuery &= "         visitdetl.vsn_token, "
            sQuery &= "         visitdetl.vsc_ent, "
            ' In observation mode NVL prefers the consulting room and bed-op values and falls back
            ' to roomtype and bed, and a missing bed-op code becomes 0. VSC_OBSERVATION is
            ' selected here without an alias, while the other modes select it below as
            ' Observation. The result column name therefore depends on the mode.
            If ERList = "OB" Then
                sQuery &= "     VISITDETL.VSC_OBSERVATION, NVL( CONSULTINGROOMMASTER.CRC_CODE,roomtype.RT_CODE) as VSC_ROOMCODE,NVL(BEDOP.BD_CODE,0 ) as VSC_BDCODE,  " & _
                          " NVL( CONSULTINGROOMMASTER.CRC_DESC,roomtype.RTC_DESC) AS Room, " & _
                          " NVL(BEDOP.BDC_DESC,  BED.BDC_NO ) AS BedDesc,"
            End If
            sQuery &= "         INITCAP (csession.csc_alias) csc_alias,INITCAP (csession.CSC_DESC) CSC_DESC, "
            sQuery &= "         NVL (visitdetl.vsc_status, 'P') vsc_status, "
            sQuery &= "         INITCAP (salutation.sac_alias) sac_alias, "
            ' 'HH:MI:SS PM' gives a 12-hour clock text, so a visit at 14:05:09 shows as 02:05:09
            ' PM. The raw VSD_DATE is selected as well further down.
            sQuery &= "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit, "
            sQuery &= "         visitmast.VSC_SLNOUNIQ, "
            sQuery &= "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE, "
            sQuery &= "         PTC_CARETYPE, "
            sQuery &= "         ptc_alert, "
            sQuery &= "         visitdetl.vsc_first, "
            sQuery &= "         visitmast.VSD_DATE, "
            sQuery &= "         Patient.PTC_MOBILE, "
            sQuery &= "         TO_CHAR (visitdetl.vsd_apptime, 'HH:MI:SS PM') AS vsd_apptime,"
            sQuery &= "         ptc_standby, "
            sQuery &= "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sQuery &= "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge, "
            ' When EMERGENCY_REG is null or 'N', the value of EMERGENCY_VISIT is used, with null
            ' becoming 'N'. Any other EMERGENCY_REG value is returned as it is. So REG 'Y' gives
            ' 'Y' whatever EMERGENCY_VISIT holds, and REG null with VISIT 'Y' also gives 'Y'.
            sQuery &= "        DECODE(NVL(visitkey.EMERGENCY_REG,'N'),'N',nvl(EMERGENCY_VISIT,'N'),visitkey.EMERGENCY_REG) EMERGENCY, "
            ' ConsultStartTime is the earliest consultation start recorded for this visit and
            ' doctor. A visit consulted more than once reports its first start, and a visit with
            ' no consultation row gives null.
            sQuery &= "         visitkey.SC_CODE SchemeCode, (select min(CONSULT_START_DATE) from " & sClinicalUser & "oppatientconsult where vsc_slno=visitdetl.vsc_slno and do_code=visitdetl.do_code) ConsultStartTime,   "
            ' RefRequest is 'Y' when the outer join to VisitReqmast found a request row for the
            ' visit, and 'N' when it found none.
            sQuery &= "         decode(VRQ_SLNO,null,'N','Y') RefRequest, "
            ' InfectStatus checks the patient's 'CN' flag first, then 'VL'. CN 'Y' gives 'CN'
            ' whatever VL holds; CN missing or 'N' with VL 'Y' gives 'VL'; both missing or 'N'
            ' gives 'N'. Each scalar subquery must find at most one pat_dis_status row per patient
            ' and type, because Oracle raises an error when such a subquery returns several rows.
            sQuery &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN',"
            sQuery &= "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus, "
            sQuery &= "     NVL( VSC_EXTADMN,'N') VSC_EXTADMN,nvl(CRC_DESC,'') CRC_DESC ,"


            sQuery &= " nvl(patient.ptc_pttype,'NO') pttype,"
            sQuery &= " nvl(visitdetl.VSC_TRIAGE,'') VSC_TRIAGE,visitmast.VSC_MLC,"
            sQuery &= " 'N' DOCVWSTATUS,"
            sQuery &= "  NVL(VSC_RESULTREADY,'N') VSC_RESULTREADY ,"
            sQuery &= " NVL(VSC_RECONSULT,'N') VSC_RECONSULT,"
            ' PatientType keeps the first four characters of the patient type description linked
            ' from the visit's VSC_PTCODE.
            sQuery &= " (select substr(Pattype.PTC_DESC,1,4) from Pattype where visitdetl.VSC_PTCODE = pattype.PT_CODE(+)) as PatientType,"
            sQuery &= " VSN_SERIALNO,NVL(Visitdetl.BK_SLNO,0) BookingNo,nvl(visitdetl.VSC_TELECONSULT,'N') VSC_TELECONSULT,"
            sQuery &= " visitdetl.VSD_TOAPPTIME AppointmentTime "
            If ERList <> "OB" Then
                sQuery &= ",VISITDETL.VSC_OBSERVATION Observation "
            End If
            sQuery &= ",nvl(patient.PTC_SCANNED,'N') PTC_SCANNED "
            sQuery &= ",NVL(VSC_FOLLOWUP,'N') VSC_FOLLOWUP, "
            ' DrRemarksCnt counts the patient's doctor remarks that this doctor may see: remarks
            ' with view status 'A', remarks written by this same doctor, and remarks with status
            ' 'D'. For a 'D' remark, the inner DECODE returns 'Y' only when the remark's DP_CODE
            ' equals the department of the active visit doctor's speciality.
            sQuery &= " (select count(DRN_SLNO) cnt from docwisepatremarks where  pt_no=visitdetl.pt_no"
            sQuery &= " AND (DECODE(DRC_VIEWSTATUS,'D',DECODE((SELECT Dp_code FROM speciality, doctor WHERE speciality.sp_code=doctor.sp_code"
            sQuery &= " AND do_code =visitdetl.do_code AND doctor.DOC_STATUS ='Y'),DP_CODE,'Y'),'N') ='Y' OR DRC_VIEWSTATUS='A'  OR docwisepatremarks.do_code=visitdetl.do_code)) DrRemarksCnt,nvl(vsc_reopenstatus,'N') vsc_reopenstatus,"
            ' consultType comes from the clinical pharmacysettings row for the visit's doctor in
            ' the session hospital. A missing row and a null CONSULT_TYPE_NEWOLD both end as 'N'.
            sQuery &= " nvl((select nvl(CONSULT_TYPE_NEWOLD,'N') from " & sClinicalUser & "pharmacysettings where do_code=visitdetl.do_code AND PHC_MHCODE = '" & SqlText(Web.HttpContext.Current.Session("hoCode")) & "'),'N') consultType, "
            sQuery &= " (select scc_desc from schememast where sc_code=visitkey.SC_CODE) schemename,visitdetl.cs_code "
            ' The FROM list grows with the mode: observation adds bedop, the clinical opdisentry
            ' aliased OPDIS, bed and roomtype, and DoCode "All" adds doctor. Each addition ends in
            ' a comma because VisitReqmast and Consultingroommaster always close the list.
            sQuery &= "    FROM visitdetl, " & _
                            "         patient, " & _
                            "         csession, " & _
                            "         salutation, " & _
                            "         visitmast, " & _
                            "         visitkey, "
            If (ERList = "OB") Then
                sQuery &= "           bedop," & sClinicalUser & "opdisentry OPDIS,bed,roomtype, "
            End If
            If (DoCode = "All") Then
                sQuery &= "  doctor,"
            End If
            sQuery &= "   VisitReqmast,Consultingroommaster"
            ' Oracle's (+) marker outer joins visitkey and VisitReqmast, so a visit without those
            ' rows still appears. Patients whose PTC_PTFLAG holds anything other than 'N' or null
            ' are left out.
            sQuery &= "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO " & _
                     "   AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+) " & _
                     "   AND visitmast.VSC_SLNO=VisitReqmast.VSC_SLNO(+) " & _
                     "     AND NVL(patient.PTC_PTFLAG,'N') = 'N' "
            ' Observation mode outer joins the discharge entry, the consulting room through bedop
            ' and the room type through bed. The other modes join the consulting room straight
            ' from the visit's room code a few lines below.
            If (ERList = "OB") Then
                sQuery &= "  AND OPDIS.VSC_SLNO(+) = visitmast.VSC_SLNO  AND BEDOP.CRC_CODE = Consultingroommaster.CRC_CODE(+) AND BED.RT_CODE =roomtype.RT_CODE(+)"
            End If
            sQuery &= "         AND visitdetl.pt_no = patient.pt_no " & _
                    "         AND visitdetl.cs_code = csession.cs_code "
            If ERList <> "OB" Then
                sQuery &= "         AND Consultingroommaster.CRC_CODE(+)=visitdetl.Vsc_Roomcode"
            End If

            sQuery &= "         AND NVL (visitdetl.vsc_cancel, 'N') = 'N' " & _
                    "         AND patient.sa_code = salutation.sa_code "
            ' Visual Basic's And evaluates both sides. The filter is added only when TriageCat is
            ' neither empty nor the literal text "undefined", so either of those values means all
            ' triage categories.
            If (TriageCat <> "" And TriageCat <> "undefined") Then
                sQuery &= "  AND VISITDETL.VSC_TRIAGE = '" & SqlText(TriageCat) & "' "
            End If
            ' "Y" keeps visits whose observation flag is null, 'N' or any value other than 'D' and
            ' 'Y'. The NVL test is needed because NOT IN on a null flag yields unknown, which
            ' would drop those rows.
            If (ERList = "Y") Then
                sQuery &= "  AND (VISITDETL.VSC_OBSERVATION NOT IN('D','Y') OR nvl(VISITDETL.VSC_OBSERVATION,'N')='N') "
            ElseIf (ERList = "OB") Then
                ' Observation mode ignores FromDate. It keeps observation visits dated on or
                ' before ToDate whose discharge date is either absent (NVL turns it into SYSDATE)
                ' or not earlier than ToDate. For example, a visit from two days before ToDate
                ' that was discharged the day before ToDate is dropped, while a still undischarged
                ' one is kept.
                sQuery &= " AND BEDOP.BD_CODE(+) =VISITDETL.VSC_BDCODE AND BED.BD_CODE(+) = VISITDETL.BD_CODE AND VISITDETL.VSC_OBSERVATION IN('D','Y') "
                sQuery &= " AND VISITDETL.VSD_DATE <= TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
                sQuery &= " AND NVL (OPDIS.ODC_DISDATE, SYSDATE) >= TO_DATE('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "
            End If
            ' With "All" the list is limited to doctors linked to UserCode. An empty UserCode
            ' becomes '' in SQL, which Oracle treats as null, so no link row matches and the table
            ' comes back empty.
            If (DoCode = "All") Then
                sQuery &= "   and doctor.do_code=   visitdetl.do_Code "
                sQuery &= " and visitdetl.do_code in (select userdrlink.do_code from userdrlink where us_code='" & SqlText(UserCode) & "')"
            Else
                sQuery &= "         AND visitdetl.do_Code = '" + SqlText(DoCode) + "'  "
            End If
            sQuery &= " And visitdetl.MH_CODE='" & SqlText(Web.HttpContext.Current.Session("hoCode")) & "' "
            If (ERList <> "OB") Then
                ' Outside observation mode, visits are taken between FromDate and ToDate. Both are
                ' passed as invariant dd/MM/yyyy text with the same TO_DATE mask, so the server
                ' culture cannot swap day and month.
                sQuery &= "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') " & _
                                             "                                    AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "
            End If
            ' Callers other than "API" get rows sorted by appointment time, then visit date. "API"
            ' sorts by session description, then token number.
            If (PageCallFrm <> "API") Then
                sQuery &= "       ORDER BY visitdetl.vsd_apptime, VSD_DATE "
            Else
                sQuery &= "  ORDER BY csc_desc,vsn_token ASC"
            End If
            myOleDbCommand.CommandText = sQuery
            ' DataTable.Load reads every row and names its columns after the SELECT aliases.
            ' Renaming an alias therefore changes the column name that callers must read.
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            ' After logging, Nothing is returned, so callers must test for Nothing before reading
            ' rows.
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Lists visits whose external admission state VSC_EXTADMN is 'R' in the session hospital, for
    ''' one doctor or, with DoCode "All", for every doctor linked to UserCode. Each row carries the
    ''' patient, the referral doctor, the referral hospital and the department. Rows are sorted by
    ''' visit date, then patient name.
    ''' </summary>
    Public Function GetEmpanelledRequestList(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "", Optional ByVal PageCallFrm As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = "     SELECT visitdetl.vsc_slno,  "

            sQuery &= "         visitdetl.pt_no, visitdetl.do_Code,  "
            If (DoCode = "All") Then
                sQuery &= "  doctor.doc_name,"
            End If
            sQuery &= "         INITCAP (patient.ptc_ptname) PatientName, "
            sQuery &= "         INITCAP (patient.PTC_NATIONALITY) Nationality, "
            sQuery &= "         PATIENT.PTN_YEARAGE, "
            sQuery &= "         PATIENT.ptc_sex, "
            sQuery &= "         PATIENT.PTD_DOB, "
            sQuery &= "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto, "
            sQuery &= "         visitdetl.vsn_token, "
            sQuery &= "         visitdetl.vsc_ent, "
            sQuery &= "         NVL (visitdetl.vsc_status, 'P') vsc_status, "
            sQuery &= "         INITCAP (salutation.sac_alias) sac_alias, "
            sQuery &= "         TO_CHAR (visitmast.VSD_DATE, 'HH:MI:SS PM') AS visit, "
            sQuery &= "         visitmast.VSC_SLNOUNIQ, "
            sQuery &= "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE, "
            sQuery &= "         PTC_CARETYPE, "
            sQuery &= "         ptc_alert, "
            sQuery &= "         visitdetl.vsc_first, "
            sQuery &= "         visitmast.VSD_DATE, "
            sQuery &= "         Patient.PTC_MOBILE, "
            sQuery &= "         vsd_apptime, "
            sQuery &= "         ptc_standby, "
            sQuery &= "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sQuery &= "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge, "
            ' EMERGENCY here comes only from EMERGENCY_REG, without the EMERGENCY_VISIT fallback
            ' that GetOutPatientList uses.
            sQuery &= "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode,  "
            sQuery &= " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y', 'CN',"
            sQuery &= "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=patient.PT_NO),'N'),'Y','VL','N','N')) InfectStatus, "
            ' The select list defaults VSC_EXTADMN to 'R', but the WHERE clause below requires the
            ' stored value to be 'R', so every returned row already holds 'R'. The referral doctor
            ' name is selected twice, once through INITCAP and once as stored.
            sQuery &= "     NVL( VSC_EXTADMN,'R') VSC_EXTADMN, VISITDETL.VSC_EXTREFDOCODE, INITCAP(REFDOCTOR.DOC_NAME) DOC_NAME,VSD_EXTADMREQDATE,REFDOCTOR.DOC_NAME,NVL2(RHC_DESC,RHC_DESC,'')  RHC_DESC,NVL2(DPC_DESC,DPC_DESC,'') DPC_DESC " & _
                      "    FROM visitdetl, " & _
                            "         patient, " & _
                            "         salutation, " & _
                            "         visitmast, " & _
                            "         visitkey, " & _
                            "         refdoctor,REFHOSP,DEPARTMENT "

            If (DoCode = "All") Then
                sQuery &= "  ,doctor"
            End If
            ' A visit is excluded as cancelled only when vsc_cancel is 'C'; null and any other
            ' value are kept. REFHOSP and DEPARTMENT are outer joined from REFDOCTOR, which is
            ' itself outer joined from the visit below. A request without a referral doctor
            ' therefore still appears, with null names.
            sQuery &= "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO " & _
                     "         AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+) " & _
                    "         AND visitdetl.pt_no = patient.pt_no " & _
                    "         AND NVL (visitdetl.vsc_cancel, 'N') <> 'C' " & _
                    "         AND patient.sa_code = salutation.sa_code " & _
                     " AND  REFDOCTOR.RH_CODE=REFHOSP.RH_CODE(+)" & _
                     "  AND REFDOCTOR.DP_CODE=DEPARTMENT.DP_CODE(+)" & _
                    "     AND NVL(patient.PTC_PTFLAG,'N') = 'N' "
            If (DoCode = "All") Then
                sQuery &= "   and doctor.do_code=   visitdetl.do_Code "
                sQuery &= " and visitdetl.do_code in (select userdrlink.do_code from userdrlink where us_code='" & SqlText(UserCode) & "')"
            Else
                sQuery &= "         AND visitdetl.do_Code = '" + SqlText(DoCode) + "'  "
            End If
            sQuery &= " And visitdetl.MH_CODE='" & SqlText(Web.HttpContext.Current.Session("hoCode")) & "' "

            sQuery &= " AND VISITDETL.VSC_EXTADMN='R' "
            sQuery &= " AND VISITDETL.VSC_EXTREFDOCODE=REFDOCTOR.DO_CODE(+) "
            sQuery &= "       ORDER BY VSD_DATE,PatientName "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns at most one row: the patient's most recent active credit limit for the given
    ''' customer code, where active means CREDIT_STATUS null or 'N'. The row also carries the
    ''' patient's name, local address lines, sex code, gender text and an age text.
    ''' </summary>
    Public Function PatientGetCreditLimit(ByVal PatientNo As String, ByVal CustomerCode As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim ds As New DataSet
        Dim sQuery As String
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            sQuery += "SELECT opcreditlimit.FROM_DATE, "
            sQuery += "  opcreditlimit.TO_DATE, "
            sQuery += "  opcreditlimit.CREDIT_GIVEN, "
            sQuery += "  opcreditlimit.CREDIT_LIMIT, "
            sQuery += "  patient.ptc_ptname, "
            sQuery += "  Patient.Ptc_Loadd1 Ptc_Loadd1, "
            sQuery += "  Patient.Ptc_Loadd2 Ptc_Loadd2,"
            sQuery += "  Patient.Ptc_Loadd3 Ptc_Loadd3,"
            sQuery += "  Patient.Ptc_Loadd4 Ptc_Loadd4, "
            sQuery += "  Patient.Ptc_Lopin Ptc_Lopin,"
            sQuery += "  Patient.Ptc_Sex,"
            ' Gender maps M, F, T and O to words, and anything else, including null, to Other.
            ' PtAge joins the non-zero age parts, each with its unit and a trailing space: 5
            ' years, 0 months and 3 days gives "5Y 3D ", and all three zero gives null.
            sQuery += "  DECODE(patient.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender, DECODE(NVL(patient.PTN_YEARAGE,0),0,'',patient.PTN_YEARAGE"
            sQuery += " ||'Y ')"
            sQuery += " || DECODE(NVL(patient.PTN_MONTHAGE,0),0,'',patient.PTN_MONTHAGE"
            sQuery += "  || 'M ')"
            sQuery += " || Decode(Nvl(Patient.Ptn_Dayage,0),0,'',Patient.Ptn_Dayage"
            sQuery += " ||'D ') AS PtAge, NVL(patient.PTN_YEARAGE,0) PTN_YEARAGE"
            sQuery += " FROM opcreditlimit, "
            sQuery += "  patient "
            sQuery += "WHERE opcreditlimit.pT_no               ='" & SqlText(PatientNo) & "' "
            sQuery += "AND opcreditlimit.cu_code               ='" & SqlText(CustomerCode) & "' "
            ' The patient is joined by its number, so a credit row whose patient is missing
            ' returns nothing.
            sQuery += "AND patient.pt_no                       =opcreditlimit.pt_no "
            sQuery += "AND NVL(opcreditlimit.CREDIT_STATUS,'N')='N' "
            sQuery += "ORDER BY from_date DESC"
            ' ORDER BY sits in the inner query and ROWNUM is tested outside because Oracle numbers
            ' rows before sorting within one query block. Testing ROWNUM = 1 in the same block
            ' would pick an arbitrary row rather than the one with the latest from_date.
            sQuery = "SELECT * FROM (" & sQuery & ") WHERE ROWNUM = 1"
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Lists a doctor's external admissions in the session hospital that are not cancelled and are
    ''' either still open or were discharged today or later, ordered by admission date. DoCode is
    ''' compared as given, with no "All" handling.
    ''' </summary>
    Public Function GetEmpanelledAdmitList(ByVal DoCode As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal UserCode As String = "", Optional ByVal PageCallFrm As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            ' EAC_REQVSCSLNO, the visit that requested the admission, is returned under the column
            ' name vsc_slno, which the visit lists also use.
            sQuery = "  SELECT EXTIPADMISS.EAC_REQVSCSLNO vsc_slno, "
            sQuery &= "         EXTIPADMISS.pt_no, "
            sQuery &= "         EXTIPADMISS.do_Code, "


            sQuery &= "         INITCAP (patient.ptc_ptname) PatientName, "
            sQuery &= "         INITCAP (patient.PTC_NATIONALITY) Nationality, "
            sQuery &= "         PATIENT.PTN_YEARAGE, "
            sQuery &= "         PATIENT.ptc_sex, "
            sQuery &= "         PATIENT.PTD_DOB, "
            sQuery &= "         PATIENT.PTC_PATIENTIMAGENAME AS PtPhoto, "


            sQuery &= "         INITCAP (salutation.sac_alias) sac_alias, "

            sQuery &= "         patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sQuery &= "         NVL (patient.PTN_YEARAGE, 0) YearAge, "
            sQuery &= "         NVL (patient.PTN_MONTHAGE, 0) MonthAge, "
            sQuery &= "         NVL (patient.PTN_DAYAGE, 0) DayAge, "
            sQuery &= "         DECODE ( "
            sQuery &= "            NVL ( "
            sQuery &= "               (SELECT pdc_status "
            sQuery &= "                  FROM pat_dis_status "
            sQuery &= "                 WHERE pdc_distype = 'CN' "
            sQuery &= "                       AND pat_dis_status.pt_no = patient.PT_NO), "
            sQuery &= "               'N'), "
            sQuery &= "            'Y', 'CN', "
            sQuery &= "            DECODE ( "
            sQuery &= "               NVL ( "
            sQuery &= "                  (SELECT pdc_status "
            sQuery &= "                     FROM pat_dis_status "
            sQuery &= "                    WHERE pdc_distype = 'VL' "
            sQuery &= "                          AND pat_dis_status.pt_no = patient.PT_NO), "
            sQuery &= "                  'N'), "
            sQuery &= "               'Y', 'VL', "
            sQuery &= "               'N', 'N')) "
            sQuery &= "            InfectStatus, "
            sQuery &= "         EXTIPADMISS.EAC_ROOM, "
            sQuery &= "         EXTIPADMISS.EAC_BED, "
            sQuery &= "         EXTIPADMISS.EAC_ADMREMARKS, "
            sQuery &= "         EXTIPADMISS.EAD_ADMDATE, "
            sQuery &= "         EXTIPADMISS.EAC_REFDOCODE, "
            sQuery &= "         EXTIPADMISS.EAC_SLNO, "
            sQuery &= "         INITCAP (REFDOCTOR.DOC_NAME) DOC_NAME, "
            ' ED_SLNO here is not a note serial. It is the number of progress notes in
            ' extdialynotes for this admission, 0 when there are none. EAD_ENTDATE is truncated to
            ' the day.
            sQuery &= "         trunc (EAD_ENTDATE) EAD_ENTDATE,EXTIPADMISS.EAD_DISC,(select count(*) from extdialynotes where   EXTIPADMISS.eac_slno = extdialynotes.eac_slno) ED_SLNO,EAC_STATUS,INITCAP(DPC_DESC) DPC_DESC,INITCAP(RHC_DESC) RHC_DESC " & _
                          "    FROM " & _
                            "         patient, " & _
                            "         salutation, " & _
                            "         EXTIPADMISS, " & _
                            "         REFDOCTOR,REFHOSP,DEPARTMENT " & _
                          "   WHERE   " & _
                          "  EXTIPADMISS.pt_no = patient.pt_no " & _
                          "                AND EXTIPADMISS.EAC_REFDOCODE = REFDOCTOR.DO_CODE " & _
                           "         AND patient.sa_code = salutation.sa_code " & _
                            " AND  REFDOCTOR.RH_CODE=REFHOSP.RH_CODE(+) " & _
                           "  AND REFDOCTOR.DP_CODE=DEPARTMENT.DP_CODE(+) " & _
                                "         AND EXTIPADMISS.do_Code = '" & SqlText(DoCode) & "' " & _
                               "         AND nvl(EXTIPADMISS.EAC_ADMCANCEL,'N') = 'N' "
            sQuery &= "         AND EXTIPADMISS.MH_CODE = '" & SqlText(Web.HttpContext.Current.Session("hoCode")) & "' "

            ' The cut-off is midnight at the start of today on the web server's clock. An open
            ' admission (null discharge, taken as SYSDATE) or one discharged today stays in the
            ' list; one discharged yesterday drops out.
            sQuery &= "           AND NVL (EAD_DISC, SYSDATE) >=" & _
                     "TO_DATE ('" & DateTime.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 12:00:00 AM', 'dd/mm/yyyy hh:mi:ss AM')"
            sQuery &= "         ORDER BY EAD_ADMDATE "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function

    ''' <summary>
    ''' Returns a detailed visit register for the session hospital between two dates. It includes
    ''' visits whose vsc_first is 'N', 'R' or 'F' and that are not cancelled, with demographics,
    ''' addresses, blood group, occupation, religion, region, organisation, insurance, doctor,
    ''' speciality, room and referral details. A non-blank DoCode restricts the register to one
    ''' doctor. A non-blank sFilterConditions is appended as raw SQL after AND, so it must be a
    ''' complete condition over the tables in this FROM list.
    ''' </summary>
    Public Function GetOutPatientFDList(ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal sFilterConditions As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = "     SELECT visitdetl.vsc_slno,  "

            sQuery &= "         visitdetl.pt_no, "
            sQuery &= "         INITCAP (patient.ptc_ptname) PatientName, "
            sQuery &= "         INITCAP (patient.PTC_NATIONALITY) Nationality, "
            sQuery &= "         PATIENT.PTN_YEARAGE, "
            ' Age shows only the largest non-zero unit. 2 years 5 months gives "2 Y", 0 years 5
            ' months gives "5 M", 0 years 0 months 12 days gives "12 D", and all zero gives null.
            sQuery &= "         decode(nvl(patient.PTN_YEARAGE,0),0, "
            sQuery &= "         decode(nvl(patient.PTN_MONTHAGE,0),0, "
            sQuery &= "          decode(nvl(patient.PTN_DAYAGE,0),0,'',patient.PTN_DAYAGE || ' D') "
            sQuery &= "         ,patient.PTN_MONTHAGE || ' M') "
            sQuery &= "          ,patient.PTN_YEARAGE || ' Y') Age , "
            sQuery &= "         PATIENT.PTC_LOADD1 PTC_LOADD1,PATIENT.PTC_LOADD2 PTC_LOADD2, PATIENT.PTC_LOADD3 PTC_LOADD3, PATIENT.PTC_LOADD4 PTC_LOADD4,  "
            sQuery &= "         PATIENT.PTC_PRADD1 PTC_PRADD1, "
            sQuery &= "         PATIENT.PTC_PRADD2  PTC_PRADD2, "
            sQuery &= "         PATIENT.PTC_PRADD3 PTC_PRADD3, "
            sQuery &= "         PATIENT.PTC_PRADD4 PTC_PRADD4, "

            ' ptc_sex is replaced here by a word (Male, Female, Transgender, Other), so callers of
            ' this method read text instead of the one-letter code returned by the other lists.
            sQuery &= "        decode(PATIENT.ptc_sex,'M','Male','F','Female','T','Transgender','O','Other','Other') ptc_sex, "
            sQuery &= "      TO_CHAR(PATIENT.PTD_DOB,'dd/mm/yyyy')  PTD_DOB, "
            sQuery &= "         PATIENT.PTC_PATIENTIMAGENAME as PtPhoto, "
            sQuery &= "         visitdetl.vsn_token, "
            sQuery &= "         visitdetl.vsc_ent, "
            sQuery &= "         INITCAP (csession.csc_alias) csc_alias, "
            sQuery &= "         NVL (visitdetl.vsc_status, 'P') vsc_status, "
            sQuery &= "         INITCAP (salutation.sac_alias) sac_alias, "
            sQuery &= "         TO_CHAR (visitmast.VSD_DATE, 'dd/mm/yyyy hh:mi:ss am') AS visit, "
            sQuery &= "         visitmast.VSC_SLNOUNIQ, "
            sQuery &= "         INITCAP (PTC_LANGUAGE) PTC_LANGUAGE, "
            sQuery &= "         PTC_CARETYPE, "
            sQuery &= "         ptc_alert, "
            sQuery &= "         visitdetl.vsc_first, "
            sQuery &= "         to_char(visitmast.VSD_DATE,'dd/mm/yyyy hh:mi:ss am') as VSD_DATE, "
            sQuery &= "         Patient.PTC_MOBILE, "
            sQuery &= "         patient.PTC_LOPHONE, "
            sQuery &= "         lower(patient.PTC_EMAIL) PTC_EMAIL, "
            sQuery &= "         patient.PTC_CIVILCARDNO, "
            sQuery &= "         patient.PTC_LOADD1 , "
            ' PtAddress and PtLocalAddress put ", " after each of the first three parts that is
            ' not null, so four filled parts A, B, C and D give "A, B, C, D".
            sQuery &= " PTC_PRADD1 || decode(PTC_PRADD1,null,'',', ') || PTC_PRADD2 ||decode(PTC_PRADD2,null,'',', ')|| PTC_PRADD3 ||decode(PTC_PRADD3,null,'',', ')|| PTC_PRADD4 PtAddress, "
            sQuery &= " PTC_LOADD1 || decode(PTC_LOADD1,null,'',', ') || PTC_LOADD2 ||decode(PTC_LOADD2,null,'',', ')|| PTC_LOADD3 ||decode(PTC_LOADD3,null,'',', ')|| PTC_LOADD4 PtLocalAddress, "
            sQuery &= "         patient.PTC_EMPID EmployeeID, "
            sQuery &= "         patient.PTC_BLOODGROUP BLOODGROUPCODE, "
            sQuery &= "         BLOODGROUP.BGC_NAME BLOODGROUP, "
            sQuery &= "         Initcap(occupation.OCC_DESC) Occupation, "
            sQuery &= "         patient.OC_CODE OccupationCode, "
            sQuery &= "         to_char(vsd_apptime,'dd-MM-yyyy hh:mi:ss am') as vsd_apptime, "
            ' dora is 'Direct' when the visit has no appointment time and 'Appointment' when it
            ' has one.
            sQuery &= "         decode(vsd_apptime,null,'Direct','Appointment') dora,"
            sQuery &= "         patient.RL_CODE RELIGIONCODE,patient.RG_CODE REGIONCODE, "
            sQuery &= "         REGION.RGC_DESC REGION, "
            sQuery &= "         RELIGION.RLC_DESC RELIGION, "
            sQuery &= "         Initcap(doctor.DOC_NAME) doctorname, "
            sQuery &= "         Initcap(ORGANISATION.ORC_DESC) ORGANISATION, "
            sQuery &= "         patinsurance.INS_POLICYNO policyno, "
            sQuery &= "         to_char(patinsurance.IND_PTO, 'dd-MM-yyyy') enddate, "
            sQuery &= "         Initcap(insurancemaster.INC_DESC) insurance, "
            sQuery &= "         ptc_standby, "
            sQuery &= "         visitmast.INS_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto, "
            sQuery &= "         NVL(patient.PTN_YEARAGE,0) YearAge, NVL(patient.PTN_MONTHAGE,0) MonthAge, NVL(patient.PTN_DAYAGE,0) DayAge, "
            sQuery &= "         nvl(visitkey.EMERGENCY_REG,'N') EMERGENCY, visitkey.SC_CODE SchemeCode, OPC.CONSULT_START_DATE ConsultStartTime,  "
            sQuery &= "         decode(VRQ_SLNO,null,'N','Y') RefRequest,initcap(speciality.SPC_DESC) Speciality,"
            ' When both policy dates are null the concatenation is null; Oracle treats an empty
            ' string as null and DECODE matches null to null, so pfromdate is null. Otherwise it
            ' reads as the from-date, " To ", then the to-date, both as dd-mm-yyyy.
            sQuery &= "         decode(TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy')||to_char(patinsurance.IND_PTO, 'dd-MM-yyyy'),'','',TO_CHAR (patinsurance.IND_PFDATE, 'dd-mm-yyyy')||' To '||to_char(patinsurance.IND_PTO, 'dd-MM-yyyy')) as  pfromdate,Initcap(patient.PTC_GUARDIAN) as Guardian,Initcap(CONSULTINGROOMMASTER.CRC_DESC) AS ROOM ,"
            sQuery &= "          REFHOSP.RHC_DESC,REFDOCTOR.DOC_NAME REFDOCNAME "
            sQuery &= "    FROM visitdetl, " & _
                            "         patient, " & _
                            "         csession, " & _
                            "         salutation, " & _
                            "         visitmast, " & _
                            "         visitkey, ORGANISATION, " & _
                            "   BLOODGROUP,RELIGION, REGION,doctor,occupation,patinsurance, INSURANCEMASTER,speciality, " & _
                            "         " & sClinicalUser & "oppatientconsult  OPC ,VisitReqmast, consultingroommaster,REFHOSP,REFDOCTOR "
            ' Most lookups are outer joined, so a missing blood group, occupation, region,
            ' religion, organisation, insurance, consultation, request or referral still leaves
            ' the visit in the register. doctor.sp_Code = speciality.sp_CODE carries no (+), so
            ' only visits whose doctor has a matching speciality are returned.
            sQuery &= "    WHERE     visitdetl.VSC_SLNO = visitmast.VSC_SLNO " & _
                    "         AND patient.PTC_BLOODGROUP = BLOODGROUP.BG_CODE(+) " & _
                       "         AND OPC.VSC_SLNO(+) = VISITDETL.VSC_SLNO " & _
                    "         AND patient.OC_CODE = occupation.OC_CODE(+) " & _
                    "         AND patient.RG_CODE = REGION.RG_CODE(+) " & _
                    "         AND patient.RL_CODE = RELIGION.RL_CODE(+) " & _
                    "         AND visitdetl.do_Code = doctor.DO_CODE(+) " & _
                    "         AND doctor.sp_Code = speciality.sp_CODE " & _
                    "         AND patient.OR_CODE = ORGANISATION.OR_CODE(+) " & _
                    "         AND visitmast.VSC_SLNOUNIQ = visitkey.VSC_SLNO(+) " & _
                     "         AND visitmast.VSC_SLNO = VisitReqmast.VSC_SLNO(+) " & _
                     "         AND patinsurance.IN_CODE = insurancemaster.IN_CODE(+) " & _
                     "         AND VISITMAST.INS_SLNO= PATINSURANCE.INS_SLNO(+) " & _
                        "         AND visitdetl.pt_no = patient.pt_no " & _
                    "         AND visitdetl.cs_code = csession.cs_code " & _
                    "         AND NVL (visitdetl.vsc_cancel, 'N') <> 'C' " & _
                    "         AND patient.sa_code = salutation.sa_code " & _
                     "         AND  visitdetl.vsc_first in( 'N', 'R','F') "
            sQuery &= "         AND  VISITMAST.MH_CODE='" & SqlText(Web.HttpContext.Current.Session("HoCode")) & "'  "
            sQuery &= "         AND CONSULTINGROOMMASTER.CRC_CODE(+)=visitdetl.vsc_roomcode "
            sQuery &= "         AND visitdetl.VSC_REFREQHOCODE=REFHOSP.RH_CODE(+) "
            sQuery &= "         AND visitdetl.VSC_REFREQDOCODE=REFDOCTOR.DO_CODE(+) "
            If (sFilterConditions.Trim().Length > 0) Then
                sQuery += "AND " + sFilterConditions.Trim()
            End If
            ' A blank DoCode adds no doctor condition and lists every doctor's visits.
            If (DoCode.Trim().Length > 0) Then
                sQuery &= "         AND visitdetl.do_Code = '" + SqlText(DoCode) + "'  "
            End If
            sQuery &= "         AND visitdetl.vsd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') " & _
                                            "                                    AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "',  'dd/MM/yyyy') "
            ' Rows come out in visit date order, with appointment time breaking ties.
            sQuery &= " ORDER BY visitmast.VSD_DATE,visitdetl.vsd_apptime "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns the patient with any block message attached. The outer join on BLOCKPATIENT keeps
    ''' the patient row even when no message exists; PTC_DESC, US_CODE and BLD_DATE are then null.
    ''' _Pt_No is trimmed before comparison. A non-blank sFilterConditions is appended after AND as
    ''' raw SQL.
    ''' </summary>
    Public Function GetPatietDetWithBlockMsg(ByVal _Pt_No As String, Optional ByVal sFilterConditions As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn
            ' PTC_STOP becomes a flag string: null or 'N' gives '1', and any other stored value
            ' gives '0'. PTADDRESS puts commas only between non-null local address lines, so lines
            ' A, null and C give "A,C" before INITCAP capitalises each word. currfield is a
            ' constant 0 column.
            sQuery = "   SELECT BLOCKPATIENT.PT_NO,   " & _
                   "         BLOCKPATIENT.PTC_DESC,   " & _
                   "         BLOCKPATIENT.US_CODE,   " & _
                   "          initcap(SALUTATION.SAC_ALIAS ||' . '|| PATIENT.PTC_PTNAME)PTC_PTNAME,   " & _
                   "         PATIENT.SA_CODE,   " & _
                   "         BLOCKPATIENT.BLD_DATE,BLOCKPATIENT.PTC_MHCODE,0 currfield,NVL(PTC_PTMERGE,'N') PTC_PTMERGE,decode(NVL(PTC_STOP,'N'),'N','1','0')PTC_STOP," & _
                   "         initcap(decode(PATIENT.PTC_LOADD1,null,'',PATIENT.PTC_LOADD1)||decode(PATIENT.PTC_LOADD2,null,'',','||PATIENT.PTC_LOADD2)||decode(PATIENT.PTC_LOADD3,null,'',','||PATIENT.PTC_LOADD3)) " & _
                     " PTADDRESS, decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') sex,PATIENT.PTC_MOBILE            "
            sQuery &= "    FROM BLOCKPATIENT,   " & _
                   "         PATIENT ,SALUTATION  " & _
                   "   WHERE ( BLOCKPATIENT.PT_NO(+) = PATIENT.PT_NO) and  PATIENT.SA_CODE = SALUTATION.SA_CODE(+) and "
            sQuery = sQuery & "         ( ( PATIENT.PT_NO = '" & SqlText(_Pt_No.Trim()) & "' ) )"
            If (sFilterConditions.Trim().Length > 0) Then
                sQuery += "AND " + sFilterConditions.Trim()
            End If
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Replaces the patient's block message and writes an audit row. The delete, the insert and the
    ''' APPLOG insert share one transaction, so they commit together or are rolled back together.
    ''' Deleting first keeps one BLOCKPATIENT row per patient however often a message is saved.
    ''' </summary>
    Public Function SavePatientMessage(ByVal _AppLogDto As ApplogDto, ByVal PTDTO As PatientMessage) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sQueryString As String = ""
        Dim Nurseconsel As String
        Dim sClientIP As String
        Dim sBefore As String
        Dim TRNS As OleDbTransaction = Nothing
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS
            sQueryString = "delete from BLOCKPATIENT where PT_NO='" & SqlText(PTDTO.PT_NO.Trim()) & "' "
            myOleDbCommand.CommandText = sQueryString
            myOleDbCommand.ExecuteNonQuery()
            ' The message text has its apostrophes removed instead of doubled, so "it's" is stored
            ' as "its". PTD_DATE takes the database time, and BLD_DATE takes only the date part of
            ' PTDTO.BLDATE.
            sQueryString = "insert into BLOCKPATIENT(PT_NO,PTC_DESC,US_CODE,PTC_STOP,PTD_DATE,BLD_DATE,PTC_MHCODE)values('" & SqlText(PTDTO.PT_NO.Trim()) & "','" & PTDTO.MESSAGE.Trim().Replace("'", "") & "','" & SqlText(PTDTO.USCODE.Trim()) & "','" & SqlText(PTDTO.PTC_STOP) & "',sysdate,to_date('" & PTDTO.BLDATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),'" & SqlText(PTDTO.MH_CODE) & "')"
            myOleDbCommand.CommandText = sQueryString
            myOleDbCommand.ExecuteNonQuery()
            ' The audit row stores the new message as APC_AFTER. APC_BEFORE holds the previous
            ' text supplied by the caller in _AppLogDto.APC_AFTER, with apostrophes removed. The
            ' row uses module 'OP', type 'Block Message' and source 'Patient Message', with the
            ' patient number as document number and the client IP as machine.
            Nurseconsel = "Current message is : " & PTDTO.MESSAGE
            sClientIP = myAppSettings.GetClientIPAddress()
            sBefore = "Previous message is : " & _AppLogDto.APC_AFTER.Replace("'", "")
            sQueryString = " INSERT INTO APPLOG ( APC_MODULE , APC_DOCNO,APC_TYPE,APD_DATE,APC_AFTER,APD_DOCDATE,PT_NO,APC_MHCODE,US_CODE,APC_MACHINE,APC_BEFORE,APC_MODULEFROM)" & _
                " VALUES ( 'OP', '" & SqlText(PTDTO.PT_NO) & "','Block Message',sysdate,'" & SqlText(Nurseconsel) & "'  ,sysdate, '" & SqlText(PTDTO.PT_NO) & "','" & SqlText(PTDTO.MH_CODE) & "','" & SqlText(PTDTO.USCODE) & "','" & SqlText(sClientIP) & "','" & sBefore & "','Patient Message') "
            myOleDbCommand.CommandText = sQueryString
            myOleDbCommand.ExecuteNonQuery()
            TRNS.Commit()
            MyConn.Close()
            myOleDbCommand.Dispose()
            blnRowsAffected = True
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback runs only when BeginTransaction was reached; a failure while opening the
            ' connection leaves TRNS as Nothing.
            If TRNS IsNot Nothing Then
                TRNS.Rollback()
            End If
            MyConn.Close()
            myOleDbCommand.Dispose()
            blnRowsAffected = False
        End Try
        Return blnRowsAffected
    End Function
    ''' <summary>
    ''' Lists the patient's charts that are out and not yet returned (CHD_IN null) in the session
    ''' hospital. UNION ALL merges two kinds of rows: type 'R' charts, which went to an outlet
    ''' through a record requisition, and every other type, which went to a doctor.
    ''' </summary>
    Public Function CheckChartOut(ByVal pt_no As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As DataTable
        MyConn = New OleDbConnection
        Dim sQuery As String = ""
        Dim result As DataTable
        MyTable = New DataTable

        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            ' A UNION takes its column names from the first SELECT. In the second branch, the
            ' doctor name (with its salutation, or 'Dr.' when none) arrives in column TAKENBY. The
            ' 'For Admission' (type 'I') or 'For Consultation' text arrives in OUC_DESC, even
            ' though it is aliased TAKENBY there. Both branches must keep the same column count
            ' and order.
            sQuery = "SELECT " & _
                " RECORDREQUISITION.RRC_TAKEN TAKENBY " & _
                " ,OUTLET.OUC_DESC, " & _
                " CHARTOUT.CHD_OUT, " & _
                " CHARTOUT.VSC_SLNO, " & _
                " CHARTOUT.CHC_TYPE, " & _
                " CHARTOUT.PT_NO, " & _
                " CHARTOUT.CHD_IN," & _
                "CHARTOUT.CHC_SLNO, " & _
                " CHARTOUT.US_CODE," & _
                "CHARTOUT.DO_CODE" & _
                " FROM CHARTOUT, OUTLET, RECORDREQUISITION" & _
                " WHERE CHARTOUT.DO_CODE = OUTLET.OU_CODE AND " & _
                " CHARTOUT.CHC_TYPE = 'R' " & _
                " AND RECORDREQUISITION.RR_SLNO = CHARTOUT.VSC_SLNO AND" & _
                " ( CHARTOUT.PT_NO = '" & SqlText(pt_no) & "') " & _
                " AND "
            sQuery &= "( chartout.chd_in is null) " & _
                " and CHARTOUT.chc_mhcode= '" & SqlText(HttpContext.Current.Session.Item("HoCode")) & "' " & _
                 "UNION ALL" & _
                " SELECT nvl(SAC_ALIAS,'Dr.') || ' ' || DOCTOR.DOC_NAME," & _
                "DECODE(CHC_TYPE,'I','For Admission','For Consultation')" & _
                " TAKENBY, " & _
                "CHARTOUT.CHD_OUT,CHARTOUT.VSC_SLNO, " & _
                "CHARTOUT.CHC_TYPE, " & _
                "CHARTOUT.PT_NO, " & _
                "CHARTOUT.CHD_IN, " & _
                " CHARTOUT.CHC_SLNO," & _
                "CHARTOUT.US_CODE, CHARTOUT.DO_CODE" & _
                " FROM CHARTOUT, DOCTOR, salutation" & _
                " WHERE salutation.sa_code(+) = DOCTOR.sa_code and " & _
                "CHARTOUT.DO_CODE = DOCTOR.DO_CODE " & _
                "AND CHARTOUT.CHC_TYPE <> 'R' " & _
                "AND ( CHARTOUT.PT_NO = '" & SqlText(pt_no) & "' ) AND  " & _
                "( chartout.chd_in is null)  and CHARTOUT.chc_mhcode='" & SqlText(HttpContext.Current.Session.Item("HoCode")) & "' "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            ' The connection is not closed here; Dispose in Finally closes it.
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Removes the patient's block message with one auto-committed DELETE. It returns True even
    ''' when the patient had no message, and False only when the statement fails.
    ''' </summary>
    Public Function DeletePatientMessage(ByVal ptno As String) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sQueryString As String = ""

        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            sQueryString = "delete from BLOCKPATIENT where PT_NO='" & SqlText(ptno.Trim()) & "' "
            myOleDbCommand.CommandText = sQueryString
            myOleDbCommand.ExecuteNonQuery()

            MyConn.Close()
            myOleDbCommand.Dispose()
            blnRowsAffected = True
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            MyConn.Close()
            myOleDbCommand.Dispose()
            blnRowsAffected = False
        End Try
        Return blnRowsAffected
    End Function
    ''' <summary>
    ''' Lists active consultation sessions (CSC_STATUS 'Y') sorted by description. A non-blank
    ''' Filter is trimmed and appended after AND as raw SQL.
    ''' </summary>
    Public Function getDocSession(Optional ByVal Filter As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = "   SELECT CSESSION.CS_CODE, CSESSION.CSC_ALIAS, initcap(CSESSION.CSC_DESC) CSC_DESC " & _
                     "    FROM CSESSION " & _
                    "   WHERE (CSESSION.CSC_STATUS = 'Y') "
            If (Filter.Trim().Length > 0) Then
                sQuery &= "AND " + Filter.Trim()
            End If
            sQuery &= "ORDER BY CSESSION.CSC_DESC ASC "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Applies a batch of doctor leave changes in one transaction. CREATE_STATUS 'C' inserts a
    ''' DOCLEAVE row, 'U' rewrites its remarks and 'D' deletes it; a row is identified by date,
    ''' doctor, session and hospital. Any failing statement rolls back the whole batch and the
    ''' method returns False. An empty list commits nothing and returns True.
    ''' </summary>
    Public Function SaveDoctorLeave(ByVal DOCList As List(Of DoctorLeaveDto)) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim res As Boolean
        Dim sqlstring As String = ""
        Dim nRowsCancel As Integer = 0
        Dim nRowsAddition As Integer = 0
        Dim TRNS As OleDbTransaction
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS
            ' Items run in list order, so a delete followed by an insert of the same key in one
            ' batch ends with the inserted row.
            For Each _doc As DoctorLeaveDto In DOCList
                Select Case _doc.CREATE_STATUS
                    Case "C"c
                        sqlstring = " INSERT INTO DOCLEAVE (DO_DATE, "
                        sqlstring &= "                        DO_CODE, "
                        sqlstring &= "                        CS_CODE, "
                        sqlstring &= "                        US_CODE, "
                        sqlstring &= "                       DOC_MHCODE, "
                        sqlstring &= "                        DOC_REMARKS) "
                        ' Only the date part of SH_DATE is stored: it is written as invariant
                        ' dd/MM/yyyy and read with the same mask. The U and D branches match on
                        ' the same date text, so a time of day on SH_DATE never changes which row
                        ' is found.
                        sqlstring &= "     VALUES (to_date('" & _doc.SH_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'),"
                        sqlstring &= "             '" & SqlText(_doc.DO_CODE.Trim()) & "', "
                        sqlstring &= "             '" & SqlText(_doc.CS_CODE.Trim()) & "', "
                        sqlstring &= "             '" & SqlText(_doc.US_CODE.Trim()) & "', "
                        sqlstring &= "             '" & SqlText(_doc.MH_CODE.Trim()) & "', "
                        sqlstring &= "             '" & Replace(_doc.REMARKS, "'", "''").Trim() & "') "
                    Case "U"c
                        sqlstring = " UPDATE DOCLEAVE "
                        sqlstring &= "   SET DOC_REMARKS = '" & Replace(_doc.REMARKS, "'", "''").Trim() & "' "
                        sqlstring &= " WHERE     DO_DATE = to_date('" & _doc.SH_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                        sqlstring &= "       AND DO_CODE = '" & SqlText(_doc.DO_CODE.Trim()) & "' "
                        sqlstring &= "       AND CS_CODE = '" & SqlText(_doc.CS_CODE.Trim()) & "' "
                        sqlstring &= "       AND DOC_MHCODE = '" & SqlText(_doc.MH_CODE.Trim()) & "' "
                    Case "D"c
                        sqlstring = " Delete From DOCLEAVE"
                        sqlstring &= " WHERE     DO_DATE = to_date('" & _doc.SH_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
                        sqlstring &= "       AND DO_CODE = '" & SqlText(_doc.DO_CODE.Trim()) & "' "
                        sqlstring &= "       AND CS_CODE = '" & SqlText(_doc.CS_CODE.Trim()) & "' "
                        sqlstring &= "       AND DOC_MHCODE = '" & SqlText(_doc.MH_CODE.Trim()) & "' "
                End Select
                myOleDbCommand.CommandText = sqlstring
                myOleDbCommand.ExecuteNonQuery()
            Next
            TRNS.Commit()
            MyConn.Close()
            res = True
        Catch ex As Exception
            ' Rollback undoes every statement already run for earlier items of the list.
            If TRNS IsNot Nothing Then TRNS.Rollback()
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            res = False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return res
    End Function
    ''' <summary>
    ''' Reads a doctor's leave rows in one hospital from _FDate to _ToDate, both ends included, into
    ''' DoctorLeaveDto objects ordered by date. Each object carries the session description from
    ''' CSESSION. The list is empty when nothing matches and Nothing on failure.
    ''' </summary>
    Public Function GetDocLeave(ByVal _docCode As String, ByVal _FDate As DateTime, ByVal _ToDate As DateTime, ByVal MH_Code As String) As List(Of DoctorLeaveDto)
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand

        Dim MyTable As New DataTable
        Dim result As List(Of DoctorLeaveDto) = New List(Of DoctorLeaveDto)
        Dim sQuery As String = ""
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = " SELECT  DOCLEAVE.DO_DATE, "
            sQuery &= "DOCLEAVE.DO_CODE, "
            sQuery &= "DOCLEAVE.CS_CODE, "
            sQuery &= "DOCLEAVE.US_CODE, "
            sQuery &= "                 DOCLEAVE.DOC_MHCODE,DOCLEAVE.DOC_REMARKS , initcap(CSESSION.CSC_DESC) CSC_DESC        "
            ' Oracle date masks ignore case when parsing, so 'dd/MM/YYYY' here reads the same as
            ' the 'dd/MM/yyyy' text produced by ToString.
            sQuery &= "        FROM DOCLEAVE ,CSESSION      " & _
                     "        WHERE CSESSION.CS_CODE= DOCLEAVE.CS_CODE and  " & _
                     " ( DO_CODE = '" + SqlText(_docCode) + "' ) and    " & _
                     " DO_DATE between to_date( '" & _FDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/YYYY' ) and  to_date('" & _ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/YYYY') and DOC_MHCODE='" & SqlText(MH_Code.Trim()) & "' order by  DO_DATE"

            myOleDbCommand.CommandText = sQuery
            Dim dr As OleDbDataReader
            Dim _newdto As DoctorLeaveDto
            dr = myOleDbCommand.ExecuteReader
            Try
                Do While dr.Read
                    _newdto = New DoctorLeaveDto
                    ' IIf evaluates both branches before choosing, so dr.GetValue runs even for
                    ' DBNull columns and its result is simply discarded. Values are read by
                    ' ordinal, so the column order of the SELECT above must stay as it is.
                    _newdto.SH_DATE = IIf(dr.IsDBNull(0), Nothing, dr.GetValue(0))
                    _newdto.DO_CODE = IIf(dr.IsDBNull(1), "", dr.GetValue(1))
                    _newdto.CS_CODE = IIf(dr.IsDBNull(2), "", dr.GetValue(2))
                    _newdto.US_CODE = IIf(dr.IsDBNull(3), "", dr.GetValue(3))
                    _newdto.MH_CODE = IIf(dr.IsDBNull(4), "", dr.GetValue(4))
                    _newdto.REMARKS = IIf(dr.IsDBNull(5), "", dr.GetValue(5))
                    _newdto.CS_DESC = IIf(dr.IsDBNull(6), "", dr.GetValue(6))
                    result.Add(_newdto)
                Loop
            Finally
                If dr IsNot Nothing Then
                    dr.Dispose()
                End If
            End Try
            ' Returning from inside the Try still runs both Finally blocks: the reader is disposed
            ' first, then the connection is closed and disposed.
            Return result
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Runs the same leave query as GetDocLeave but returns a DataTable. Its columns carry the
    ''' database names, with CSC_DESC where the DTO uses CS_DESC.
    ''' </summary>
    Public Function GetDocLeaveASDT(ByVal _docCode As String, ByVal _FDate As DateTime, ByVal _ToDate As DateTime, ByVal MH_Code As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = " SELECT  DOCLEAVE.DO_DATE, "
            sQuery &= "DOCLEAVE.DO_CODE, "
            sQuery &= "DOCLEAVE.CS_CODE, "
            sQuery &= "DOCLEAVE.US_CODE, "
            sQuery &= "                 DOCLEAVE.DOC_MHCODE,DOCLEAVE.DOC_REMARKS , initcap(CSESSION.CSC_DESC) CSC_DESC        "
            sQuery &= "        FROM DOCLEAVE ,CSESSION      " & _
                     "        WHERE CSESSION.CS_CODE= DOCLEAVE.CS_CODE and  " & _
                     " ( DO_CODE = '" + SqlText(_docCode) + "' ) and    " & _
                     " DO_DATE between to_date( '" & _FDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/YYYY' ) and  to_date('" & _ToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/YYYY') and DOC_MHCODE='" & SqlText(MH_Code.Trim()) & "' order by DO_DATE  "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Lists bookings from ADVBOOKBLCK for one or more doctors in a hospital and date range, with
    ''' patient data. When a booking has produced a visit, the visit, session and consultation
    ''' details are added. Bookings cancelled in ADVBOOKBLCK, and bookings whose linked visit is
    ''' cancelled, are left out.
    ''' </summary>
    Public Function GetAppointmentAsDt(ByVal sDoctorCode As String, ByVal dFromDate As Date, ByVal dToDate As Date, ByVal sHospitalCode As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim myAppointList As New List(Of UserGroupDto)
        Dim sClinicalUser As String = ""
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Try
            ' This local variable hides the class field of the same name, so this method neither
            ' reads nor changes the shared field.
            sClinicalUser = myAppSettings.GetClinicalUser()
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            ' sDoctorCode is a comma-separated list that becomes one positional OleDb placeholder
            ' per code, so "D1,D2,D3" gives "?,?,?" and three parameters. An empty string still
            ' splits into one empty code, which gives one placeholder bound to '' and matches no
            ' doctor.
            Dim doctorCodes As String() = sDoctorCode.Split(","c)
            sDoctorCode = String.Join(",", Enumerable.Repeat("?", doctorCodes.Length))
            myOleDbCommand.Connection = MyConn
            ' APBK_APPNFROM and APBK_APPNTO turn times into HHMM numbers, so 14:05 becomes 1405
            ' and times compare as integers. The visit tables are outer joined from the booking,
            ' so a booking without a visit returns null visit columns.
            sQuery = " SELECT ADVBOOKBLCK.BK_SLNO APBK_SLNO, " & _
                   "       LH_CODE APBK_LOCALHOSPITALCODE, " & _
                   "       ADVBOOKBLCK.DO_CODE APBK_DOCTORCODE, " & _
                   "       ADVBOOKBLCK.PTD_DATE APBK_APPDATE, " & _
                   "       TO_CHAR (ADVBOOKBLCK.PTD_DATE, 'dd/MM/yyyy') APBK_CAPPDATE, " & _
                   "       DON_TOKEN APBK_APPTOKEN, " & _
                   "      ADVBOOKBLCK. CS_CODE APBK_SESSIONCODE, " & _
                   "       ADVBOOKBLCK.PT_NO APBK_PTNO, " & _
                   "       PTD_DATETIME APBK_APPFROM, " & _
                   "       PTD_TODATETIME APBK_APPTO, " & _
                   "       TO_NUMBER (TO_CHAR (PTD_DATETIME, 'HH24MI')) APBK_APPNFROM, " & _
                   "       TO_NUMBER (TO_CHAR (PTD_TODATETIME, 'HH24MI')) APBK_APPNTO, " & _
                   "      ADVBOOKBLCK. MH_CODE APBK_APPHOSPITALCODE, " & _
                   "       ADVBOOKBLCK.SA_CODE APBK_PTSALUTATIONCODE, " & _
                   "       PTC_NAME APBK_PTNAME, " & _
                   "       PTC_ADD1 APBK_PTADDRESS, " & _
                   "       ADVBOOKBLCK.PTC_EMAIL APBK_PTEMAIL, " & _
                   "       ADVBOOKBLCK.PTC_MOBILE APBK_PTMOBILE, " & _
                   "       PTC_CONTACT APBK_PTPHONE, " & _
                   "       PTC_REMARKS APBK_APPREMARKS, " & _
                   "       ADVBOOKBLCK.DOD_EDDATE APBK_APPCREATEDON, " & _
                   "       ADVBOOKBLCK.US_CODE APBK_APPUSERCODE, " & _
                   "       NVL (ADVBOOKBLCK.PTC_STANDBY, 'N') APBK_APPSTANDBY, " & _
                   "       NVL (PTC_CONFIRM, 'N') APBK_APPCONFIRM, " & _
                   "       NVL (ADC_CANCEL, 'N') AS APBK_APPCANCEL, " & _
                   "       ADV_CANCELREMARK APBK_APPCANCELREMARK, " & _
                   "       NVL (PTC_MARK, 'N') APBK_APPARRIVALMARK, " & _
                   "       ADV_FROM APBK_APPFROMMODULE, " & _
                   "       ADV_EDDATE EDITDATE, " & _
                   "       OPDC_CODE, " & _
                   "      DOCTOR.DOC_NAME, " & _
                   "      INITCAP (PATIENT.PTC_PTNAME) PATIENTNAME, " & _
                   "       INITCAP (PATIENT.PTC_NATIONALITY) NATIONALITY, " & _
                   "       PATIENT. PTN_YEARAGE, " & _
                   "       PATIENT.PTC_SEX PTC_SEX, " & _
                   "       PATIENT.PTD_DOB, " & _
                   "       PATIENT.PTC_ALERT, " & _
                   "      PATIENT.PTN_YEARAGE  YEARAGE, " & _
                   "      PATIENT.PTN_MONTHAGE  MONTHAGE, " & _
                   "      PATIENT.PTN_DAYAGE  DAYAGE, " & _
                   "      VISITMAST.INS_SLNO, " & _
                   "      VISITMAST.VSC_SLNO, " & _
                   "      NVL(VISITDETL.VSC_STATUS,'N')  VSC_STATUS, " & _
                   "      VISITDETL.VSC_FIRST, " & _
                   "      VISITDETL.VSD_EDDATE, " & _
                   "      VISITMAST.VSD_DATE, " & _
                   "      VISITDETL.VSN_TOKEN, " & _
                   "      VISITDETL.VSC_ENT, " & _
                   "      TO_CHAR (VISITMAST.VSD_DATE, 'HH:MI:SS PM') AS VISIT, " & _
                   "      VISITMAST.VSC_SLNOUNIQ, " & _
                   "       NVL (VISITKEY.EMERGENCY_REG, 'N') EMERGENCY, " & _
                   "         VISITKEY.SC_CODE SCHEMECODE, " & _
                   "           DECODE (VISITREQMAST.VRQ_SLNO, NULL, 'N', 'Y') REFREQUEST, " & _
                   "            INITCAP (CSESSION.CSC_ALIAS) CSC_ALIAS, " & _
                   "       INITCAP (SALUTATION.SAC_ALIAS) SAC_ALIAS, " & _
                   "       OPC.CONSULT_START_DATE CONSULTSTARTTIME, " & _
                   "       VISITDETL.VSD_APPTIME, PATIENT.PTC_PATIENTIMAGENAME PATIENTPHOTO, PATIENT.PTC_MOBILE,DOCTOR.DO_CODE,VISITDETL.PT_NO   " & _
                   "  FROM ADVBOOKBLCK, PATIENT,DOCTOR,VISITMAST,VISITDETL,VISITKEY,VISITREQMAST,CSESSION,SALUTATION," & sClinicalUser & "OPPATIENTCONSULT OPC " & _
                   " WHERE ADVBOOKBLCK.PT_NO= PATIENT.PT_NO " & _
                   " AND ADVBOOKBLCK.DO_CODE=DOCTOR.DO_CODE " & _
                   " AND VISITMAST.VSC_SLNO(+)=ADVBOOKBLCK.VSC_SLNO " & _
                   " AND ADVBOOKBLCK.VSC_SLNO=VISITDETL.VSC_SLNO(+) " & _
                   " AND VISITMAST.VSC_SLNOUNIQ=VISITKEY.VSC_SLNO(+) " & _
                   " AND VISITMAST.VSC_SLNO=VISITREQMAST.VSC_SLNO(+) " & _
                   " AND VISITDETL.CS_CODE=CSESSION.CS_CODE(+) " & _
                   " AND PATIENT.SA_CODE = SALUTATION.SA_CODE " & _
                   " AND OPC.VSC_SLNO(+) =VISITDETL.VSC_SLNO " & _
                   " AND TRUNC (ADVBOOKBLCK.PTD_DATE) BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy') " & _
                   "                                            AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')"
            sQuery = sQuery & "       AND ADVBOOKBLCK.MH_CODE = '" & SqlText(sHospitalCode) & "' "
            ' These placeholders are the only ? markers in the text. OleDb binds parameters by
            ' position, so the AddWithValue calls below must keep the same count and order as the
            ' codes split above.
            sQuery &= "       AND ADVBOOKBLCK.DO_CODE IN (" & sDoctorCode & ") "
            sQuery &= "       AND NVL (ADC_CANCEL, 'N') = 'N' "
            ' The visit is outer joined, so for a booking without a visit VSC_CANCEL is null. NVL
            ' turns it into 'N', which keeps the booking.
            sQuery &= "       AND NVL (VISITDETL.VSC_CANCEL, 'N') = 'N' "
            myOleDbCommand.CommandText = sQuery
            For Each doctorCode As String In doctorCodes
                myOleDbCommand.Parameters.AddWithValue("?", doctorCode)
            Next
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            Return MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Records an external admission for a visit and marks the visit as admitted ('A') in one
    ''' transaction, so both rows change or neither does. User and hospital come from the session.
    ''' The new admission starts with EAC_STATUS 'N' and EAD_ENTDATE at the database time.
    ''' </summary>
    Public Function EmpanelledPatientAdmit(ByVal EmpanelledPatient As EmpanelledAdmitDto) As Boolean
        'SAVING EXTERNAL REFERRAL ADMISSION 
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sqlstring As String = ""
        Dim nRowsCancel As Integer = 0
        Dim TRNS As OleDbTransaction
        Dim _strSlNo As String = ""
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS

            ' The admission number is returned by the database function f_extipadmiss, called with
            ' the current year and the session hospital code inside the same transaction as the
            ' insert. It is inserted as text.
            sqlstring = " Select  f_extipadmiss(" & DateTime.Today.Year & ",'" & SqlText(HttpContext.Current.Session("hoCode")) & "') from dual "
            myOleDbCommand.CommandText = sqlstring
            _strSlNo = myOleDbCommand.ExecuteScalar
            sqlstring = " INSERT INTO EXTIPADMISS (EAC_SLNO,PT_NO,DO_CODE,EAC_REFDOCODE,EAN_DAYAGE,"
            sqlstring &= "                        EAN_MONTHAGE, "
            sqlstring &= "                        EAN_YEARAGE,EAD_ADMDATE, "
            sqlstring &= "                        EAC_BED,EAC_ROOM, "
            sqlstring &= "                        EAC_ADMREMARKS, "
            sqlstring &= "                       EAC_STATUS,US_CODE,MH_CODE,EAD_ENTDATE,EAC_REQVSCSLNO)"
            sqlstring &= "     VALUES ('" & SqlText(_strSlNo) & "',"
            sqlstring &= "             '" & SqlText(EmpanelledPatient.PT_NO) & "', "
            sqlstring &= "             '" & SqlText(EmpanelledPatient.DO_CODE) & "', "
            sqlstring &= "             '" & SqlText(EmpanelledPatient.REF_DOCODE) & "', "
            ' The three age parts are written as bare numbers without quotes, so they must hold
            ' numeric values.
            sqlstring &= "             " & EmpanelledPatient.DAY_AGE & ", "
            sqlstring &= "             " & EmpanelledPatient.MONTH_AGE & ", "
            sqlstring &= "             " & EmpanelledPatient.YEAR_AGE & ", "
            ' ADMIT_DATE keeps its time of day, formatted on a 24-hour clock to match hh24, so
            ' 14:30 is sent as 14:30:00.
            sqlstring &= "            to_date( '" & EmpanelledPatient.ADMIT_DATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
            ' Non-empty bed, room and remarks values have apostrophes doubled and are trimmed. An
            ' empty value, or Nothing (which Visual Basic treats as equal to ""), is written as an
            ' empty literal, which Oracle stores as null.
            If EmpanelledPatient.BED_NO <> "" Then
                sqlstring &= "             '" & Replace(EmpanelledPatient.BED_NO, "'", "''").Trim() & "', "
            Else
                sqlstring &= "             '" & EmpanelledPatient.BED_NO & "', "
            End If

            If EmpanelledPatient.ROOM_NO <> "" Then
                sqlstring &= "             '" & Replace(EmpanelledPatient.ROOM_NO, "'", "''").Trim() & "', "
            Else
                sqlstring &= "             '" & EmpanelledPatient.ROOM_NO & "', "
            End If
            If EmpanelledPatient.REMARKS <> "" Then
                sqlstring &= "             '" & Replace(EmpanelledPatient.REMARKS, "'", "''").Trim() & "', "
            Else
                sqlstring &= "             '" & EmpanelledPatient.REMARKS & "', "
            End If
            sqlstring &= "             'N' ,"
            sqlstring &= "             '" & SqlText(Web.HttpContext.Current.Session("UserCode")) & "',"
            sqlstring &= "             '" & SqlText(Web.HttpContext.Current.Session("hoCode")) & "' ,"
            sqlstring &= "             sysdate,'" & SqlText(EmpanelledPatient.VSCSlno) & "' )"
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()
            'UPDATING VSC_EXTADMN A IN VISITDETL TABLE
            sqlstring = "UPDATE VISITDETL SET VSC_EXTADMN='A'  "
            sqlstring &= "    WHERE VSC_SLNO='" & SqlText(EmpanelledPatient.VSCSlno) & "'  "
            sqlstring &= "    AND DO_CODE='" & SqlText(EmpanelledPatient.DO_CODE) & "'  "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            TRNS.Commit()
            MyConn.Close()
            blnRowsAffected = True
        Catch ex As Exception
            If TRNS IsNot Nothing Then TRNS.Rollback()
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnRowsAffected = False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return blnRowsAffected
    End Function

    ''' <summary>
    ''' Saves one progress note for an external admission in one transaction. A non-empty PROGSLNO
    ''' updates that note's date and text; otherwise a new note is inserted with the next serial
    ''' number.
    ''' </summary>
    Public Function EmpanelledPatientProgressNotes(ByVal EmpanelledProgress As EmpanelledProgressDto) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sqlstring As String = ""
        Dim nRowsCancel As Integer = 0
        Dim TRNS As OleDbTransaction
        Dim _strSlNo As Integer = 0
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS
            ' The exclusive table lock makes the MAX+1 read and the insert atomic for other
            ' sessions running this method. A second caller waits at the lock until this
            ' transaction commits or rolls back, so two notes cannot get the same ED_SLNO. The
            ' lock and the serial lookup also run when the note is only updated.
            myOleDbCommand.CommandText = "LOCK TABLE ExtDialynotes IN EXCLUSIVE MODE"
            myOleDbCommand.ExecuteNonQuery()
            ' NVL2 gives 0 when the table is empty, so the first note gets 1; with 41 as the
            ' largest serial, the next note gets 42.
            sqlstring = "SELECT  NVL2(MAX(ED_SLNO),MAX(ED_SLNO),0 ) + 1 SerialNo FROM  ExtDialynotes"
            myOleDbCommand.CommandText = sqlstring
            _strSlNo = myOleDbCommand.ExecuteScalar
            If EmpanelledProgress.PROGSLNO <> "" Then
                sqlstring = " UPDATE EXTDIALYNOTES "
                ' The .NET pattern hh:mm:ss tt with InvariantCulture yields a 12-hour time with AM
                ' or PM. That matches Oracle's HH:MI:SS AM mask, where HH is also a 12-hour hour,
                ' so 14:30 is sent as 02:30:00 PM.
                sqlstring &= "                        SET EDD_DATE= to_date( '" & EmpanelledProgress.PROGRESSDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM'), "
                sqlstring &= "                        EDC_NOTES='" & Replace(EmpanelledProgress.PROGRESSNOTE, "'", "''").Trim() & "' "
                ' The update matches on the note serial alone, so the admission, patient and
                ' doctor fields of the DTO are not used on this path.
                sqlstring &= "                        WHERE ED_SLNO='" & SqlText(EmpanelledProgress.PROGSLNO) & "' "

            Else
                sqlstring = " INSERT INTO ExtDialynotes (ED_SLNO,EAC_SLNO, "
                sqlstring &= "                        EDD_DATE, "
                sqlstring &= "                        PT_NO,DO_CODE, "
                sqlstring &= "                        EAC_REFDOCODE,EDC_NOTES, "
                sqlstring &= "                        EDC_USCODE, "
                sqlstring &= "                       EDD_EDDATE )"
                sqlstring &= "     VALUES ('" & _strSlNo & "',"
                sqlstring &= "             '" & SqlText(EmpanelledProgress.EXTSLNO) & "', "
                sqlstring &= "             to_date( '" & EmpanelledProgress.PROGRESSDATE.ToString("dd/MM/yyyy  hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM'), "
                sqlstring &= "             '" & SqlText(EmpanelledProgress.PT_NO) & "', "
                sqlstring &= "             '" & SqlText(EmpanelledProgress.DO_CODE) & "', "
                sqlstring &= "             '" & SqlText(EmpanelledProgress.REF_DOCODE) & "', "
                sqlstring &= "           '" & Replace(EmpanelledProgress.PROGRESSNOTE, "'", "''").Trim() & "',  "
                sqlstring &= "             '" & SqlText(Web.HttpContext.Current.Session("UserCode")) & "', "
                sqlstring &= "             sysdate )"
            End If

            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            TRNS.Commit()
            MyConn.Close()
            blnRowsAffected = True
        Catch ex As Exception
            If TRNS IsNot Nothing Then TRNS.Rollback()
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnRowsAffected = False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return blnRowsAffected
    End Function

    ''' <summary>
    ''' Returns the notes of one external admission for a patient and doctor, newest note date
    ''' first. EdSlno 0, the default, returns all of them; any other value returns only the note
    ''' with that serial, inserted as a bare number.
    ''' </summary>
    Public Function GetEmpanelledPatientProgressNotes(ByVal Ptno As String, ByVal EacSlno As String, ByVal DocCode As String, Optional ByVal EdSlno As Long = 0) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQueryString As String = ""
        Dim nRowsCancel As Integer = 0
        Dim _strSlNo As Integer = 0

        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn

            sQueryString = " SELECT ED_SLNO, "
            sQueryString &= "                        PT_NO,EDD_DATE,EDC_NOTES,DO_CODE,ED_SLNO "
            sQueryString &= "                        FROM EXTDIALYNOTES WHERE  "
            sQueryString &= "                        PT_NO='" & SqlText(Ptno) & "'  "
            sQueryString &= "                        AND DO_CODE='" & SqlText(DocCode) & "' "
            sQueryString &= "                       AND EAC_SLNO='" & SqlText(EacSlno) & "' "
            If EdSlno <> 0 Then
                sQueryString &= "                       AND ED_SLNO=" & EdSlno & " "
            End If
            sQueryString &= "                  ORDER BY EDD_DATE desc"
            myOleDbCommand.CommandText = sQueryString

            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            Return MyTable
        Catch ex As Exception
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Closes an external admission in one transaction. EXTIPADMISS gets the discharge date, the
    ''' session user, the discharge status and EAC_STATUS 'Y', and the visit's VSC_EXTADMN becomes
    ''' 'D'. Each update matches its serial together with the patient and doctor, so a mismatch in
    ''' any of them updates nothing without raising an error.
    ''' </summary>
    Public Function EmpanelledPatientDischarge(ByVal EmpanelledProgress As EmpanelledDischargeDto) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sqlstring As String = ""
        Dim nRowsCancel As Integer = 0
        Dim TRNS As OleDbTransaction
        Dim _strSlNo As Integer = 0
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS

            sqlstring = " UPDATE EXTIPADMISS "
            sqlstring &= "                        SET EAD_DISC=to_date( '" & EmpanelledProgress.PROGRESSDATE.ToString("dd/MM/yyyy  hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/MM/yyyy HH:MI:SS AM'),  "

            sqlstring &= "                        EAC_DISCUSCODE= '" & SqlText(HttpContext.Current.Session("UserCode")) & "', "
            ' Discharge remarks are written only when given; an empty value leaves any earlier
            ' remarks in place.
            If EmpanelledProgress.Disc_Remarks <> "" Then
                sqlstring &= "                        EAC_DISCREMARKS= '" & EmpanelledProgress.Disc_Remarks.Trim.Replace("'", "''") & "', "
            End If
            sqlstring &= "                        EAC_DISCSTATUS='" & SqlText(EmpanelledProgress.Disc_Status) & "', "
            sqlstring &= "                        EAD_EDTDATE=sysdate,EAC_STATUS='Y' "
            sqlstring &= "                        WHERE EAC_SLNO='" & SqlText(EmpanelledProgress.EXTSLNO) & "'  AND PT_NO='" & SqlText(EmpanelledProgress.PT_NO) & "' "
            sqlstring &= "                       AND DO_CODE='" & SqlText(EmpanelledProgress.DO_CODE) & "' "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()
            'UPDATING VSC_EXTADMN D IN VISITDETL TABLE
            sqlstring = " UPDATE VISITDETL "
            sqlstring &= "                        SET VSC_EXTADMN='D' "
            sqlstring &= "                        WHERE VSC_SLNO='" & SqlText(EmpanelledProgress.VisitNo) & "' "
            sqlstring &= "                        AND PT_NO='" & SqlText(EmpanelledProgress.PT_NO) & "' "
            sqlstring &= "                        AND DO_CODE='" & SqlText(EmpanelledProgress.DO_CODE) & "' "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            TRNS.Commit()
            MyConn.Close()
            blnRowsAffected = True
        Catch ex As Exception
            If TRNS IsNot Nothing Then TRNS.Rollback()
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnRowsAffected = False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return blnRowsAffected
    End Function
    ''' <summary>
    ''' Cancels an external admission in one transaction. EAC_ADMCANCEL becomes 'Y', which removes
    ''' it from GetEmpanelledAdmitList. The visit goes back to VSC_EXTADMN 'R', which puts it back
    ''' into GetEmpanelledRequestList.
    ''' </summary>
    Public Function EmpanelledAdmissionCancel(ByVal _ExtAdmisionCancelDto As ExternalAdmissionCancel) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim blnRowsAffected As Boolean
        Dim sqlstring As String = ""
        Dim nRowsCancel As Integer = 0
        Dim TRNS As OleDbTransaction
        Dim _strSlNo As Integer = 0
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS
            sqlstring = " UPDATE EXTIPADMISS "
            sqlstring &= "                        SET EAC_ADMCANCEL='Y', "

            sqlstring &= "                        EAD_EDTDATE=sysdate "
            sqlstring &= "                        WHERE EAC_SLNO='" & SqlText(_ExtAdmisionCancelDto.EXTSLNO) & "'  AND PT_NO='" & SqlText(_ExtAdmisionCancelDto.PT_NO) & "' "
            sqlstring &= "                        AND DO_CODE='" & SqlText(_ExtAdmisionCancelDto.DO_CODE) & "' "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()
            'UPDATING VSC_EXTADMN R IN VISITDETL TABLE
            sqlstring = " UPDATE VISITDETL "
            sqlstring &= "                        SET VSC_EXTADMN='R' "
            sqlstring &= "                        WHERE VSC_SLNO='" & SqlText(_ExtAdmisionCancelDto.VisitNo) & "' "
            sqlstring &= "                        AND PT_NO='" & SqlText(_ExtAdmisionCancelDto.PT_NO) & "' "
            sqlstring &= "                        AND DO_CODE='" & SqlText(_ExtAdmisionCancelDto.DO_CODE) & "' "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            TRNS.Commit()
            MyConn.Close()
            blnRowsAffected = True
        Catch ex As Exception
            If TRNS IsNot Nothing Then TRNS.Rollback()
            MyConn.Dispose()
            myOleDbCommand.Dispose()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            blnRowsAffected = False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return blnRowsAffected
    End Function
    ''' <summary>
    ''' Returns the insurance serial and scheme of one visit of a patient. The scheme master is
    ''' outer joined, so a visit without a scheme still returns a row with null scheme fields.
    ''' </summary>
    Public Function GetPtInsuranceScheme(ByVal PtNo As String, ByVal VscSlno As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try

            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()

            myOleDbCommand.Connection = MyConn

            sQuery = "     SELECT visitdetl.vsc_slno,  "

            sQuery &= "        visitdetl.pt_no as PtNo, "
            sQuery &= "        INITCAP (patient.ptc_ptname) PatientName, "
            sQuery &= "        visitmast.INS_SLNO InsCode,"
            sQuery &= "        visitkey.SC_CODE SchemeCode,"
            sQuery &= "        schememast.SCC_DESC SchemeDesc"
            sQuery &= "        FROM visitdetl,visitmast,visitkey,schememast,patient"
            sQuery &= "   WHERE visitdetl.VSC_SLNO = visitmast.VSC_SLNO " & _
                     "         AND visitmast.VSC_SLNOUNIQ=visitkey.VSC_SLNO(+) " & _
                    "         AND visitdetl.pt_no = patient.pt_no "
            sQuery &= "         AND visitmast.pt_no ='" & SqlText(PtNo) & "' "
            sQuery &= "         AND visitmast.vsc_slno ='" & SqlText(VscSlno) & "' "
            sQuery &= "         AND visitkey.SC_CODE=schememast.sc_code(+)"
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Looks up a scheme description by code with ExecuteScalar, which yields the first column of
    ''' the first row. When no scheme matches, the result is Nothing.
    ''' </summary>
    Public Function GetPtInsuranceSchemeDesc(ByVal scCode As String) As String
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim result As String
        Dim SchDesc As String = ""
        Dim sQuery As String = ""
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn
            sQuery = "     SELECT schememast.SCC_DESC SchemeDesc"
            sQuery &= "   FROM schememast"
            sQuery &= "   WHERE schememast.SC_CODE='" & SqlText(scCode) & "' "
            myOleDbCommand.CommandText = sQuery
            SchDesc = myOleDbCommand.ExecuteScalar
            MyConn.Close()
            result = SchDesc
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Lists insurance queries of the session hospital for one audience chosen by CallFrom. "EMR"
    ''' reads IQC_QUERYASKTO 'D' for the session doctor, "CD" reads 'N' for one doctor or the user's
    ''' linked doctors, and "INS" reads 'I'. Unanswered means IQC_QUERYREPLID null or a single
    ''' space. Any other CallFrom leaves the SQL empty; executing it fails and Nothing is returned.
    ''' </summary>
    Public Function GetInsuranceQuery(ByVal CallFrom As String, Optional ByVal DoCode As String = "", Optional ByVal Type As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            If CallFrom = "EMR" Then
                sQuery = "SELECT DISTINCT QUERY.IQC_SLNO, " & _
                          "  QUERY.PT_NO "
                ' Type "Menu" blanks the question text and skips the unanswered filter. DISTINCT
                ' then sees the same constant for every question of a query, so each query appears
                ' once. Otherwise each distinct question text gives its own row.
                If Type = "Menu" Then
                    sQuery += ",'' IQC_QUERYASK,initcap(salutation.sac_alias)|| ' '|| initcap(pat.ptc_ptname) ptc_ptname "
                Else
                    sQuery += ",IQC_QUERYASK ,initcap(salutation.sac_alias)|| ' '|| initcap(pat.ptc_ptname) ptc_ptname "
                End If
                sQuery += "FROM INS_QUERY QUERY,PATIENT PAT,salutation "
                sQuery += "WHERE  PAT.PT_NO=QUERY.PT_NO "
                sQuery &= "AND QUERY.MH_CODE    = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
                sQuery += "AND QUERY.IQC_QUERYASKTO = 'D' "
                sQuery += "AND pat.sa_code = salutation.sa_code (+) "
                sQuery &= "AND QUERY.DO_CODE      = '" & SqlText(HttpContext.Current.Session("DoCode")) & "'"
                If Type <> "Menu" Then
                    sQuery += "AND (QUERY.IQC_QUERYREPLID IS NULL or QUERY.IQC_QUERYREPLID =' ') "
                End If
                sQuery += "ORDER BY QUERY.IQC_SLNO DESC "
            ElseIf CallFrom = "CD" Then
                sQuery = "SELECT DISTINCT QUERY.IQC_SLNO, " & _
                       "  QUERY.PT_NO "
                If Type = "Menu" Then
                    sQuery += ",'' IQC_QUERYASK,initcap(salutation.sac_alias) || ' '|| initcap(pat.ptc_ptname)  PTC_PTNAME "
                Else
                    sQuery += ",'' IQC_QUERYASK,  initcap(salutation.sac_alias) || ' '|| initcap(pat.ptc_ptname)  PTC_PTNAME "
                End If
                sQuery = sQuery & " FROM INS_QUERY QUERY,PATIENT PAT,salutation "
                sQuery += "WHERE  PAT.PT_NO=QUERY.PT_NO "
                sQuery &= "AND QUERY.MH_CODE    = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
                sQuery += "AND  pat.sa_code=salutation.sa_code (+) "
                sQuery += "AND QUERY.IQC_QUERYASKTO = 'N' "
                ' When the session DocName is "All", the doctors are those linked to the session
                ' user in USERDRLINK for this hospital, with user type 'D', an active doctor
                ' status and an outpatient link (UDC_OPIP null or 'O'). Otherwise only DoCode is
                ' used.
                If HttpContext.Current.Session("DocName") = "All" Then
                    sQuery &= "AND QUERY.DO_CODE IN (SELECT B.DO_CODE  from doctor A, USERDRLINK B, Users C,salutation D where A.DO_CODE= B.DO_CODE and B.US_CODE= C.US_CODE(+) and US_TYPE='D' and nvl(A.doc_status,'N')='Y' AND A.SA_CODE = D.SA_CODE(+) and B.US_CODE='" & SqlText(HttpContext.Current.Session("UserCode").Trim()) & "' AND B.UD_MHCODE='" & SqlText(HttpContext.Current.Session("hoCode")) & "' AND nvl(B.UDC_OPIP,'O')='O')"
                Else
                    sQuery += "AND QUERY.DO_CODE      = '" + SqlText(DoCode) + "'"
                End If
                If Type <> "Menu" Then
                    sQuery += "  AND (QUERY.IQC_QUERYREPLID IS NULL or QUERY.IQC_QUERYREPLID =' ') "
                End If
                sQuery += "ORDER BY QUERY.IQC_SLNO DESC "
            ElseIf CallFrom = "INS" Then
                sQuery = "SELECT DISTINCT QUERY.IQC_SLNO, " & _
                       "  QUERY.PT_NO, " & _
                       "  PAT.PTC_PTNAME,IQC_QUERYASK " & _
                       "FROM INS_QUERY QUERY,PATIENT PAT " & _
                       "WHERE  PAT.PT_NO=QUERY.PT_NO "
                sQuery &= "AND QUERY.MH_CODE    = '" & SqlText(HttpContext.Current.Session("hoCode")) & "' "
                ' The "INS" branch always applies the unanswered filter and returns the name
                ' without salutation, whatever Type holds.
                sQuery &= "AND QUERY.IQC_QUERYASKTO = 'I' " & _
                        "AND (QUERY.IQC_QUERYREPLID IS NULL or QUERY.IQC_QUERYREPLID =' ') " & _
                        "ORDER BY QUERY.IQC_SLNO DESC "
            End If

            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Returns every message row of one query for a patient, in sequence order. CallFrom adds the
    ''' same audience filter as GetInsuranceQuery; any other value adds none.
    ''' </summary>
    Public Function GetQueryList(ByVal SLNO As String, ByVal ptNo As String, ByVal CallFrom As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            sQuery &= "SELECT IQC_SLNO, " & _
                "  IQC_QUERYREPLID, " & _
                "  IQC_QUERYASK, " & _
                "  IQN_SEQUENCE, " & _
                "  IQD_ASKEDDATE, " & _
                "  IQC_QUERYTYPE " & _
                "FROM INS_QUERY "
            sQuery = sQuery & "WHERE IQC_SLNO = '" & SqlText(SLNO) & "'"
            sQuery = sQuery & " AND PT_NO   ='" & SqlText(ptNo) & "'"
            If CallFrom = "EMR" Then
                sQuery &= " AND IQC_QUERYASKTO = 'D' "
            ElseIf CallFrom = "CD" Then
                sQuery &= " AND IQC_QUERYASKTO = 'N' "
            ElseIf CallFrom = "INS" Then
                sQuery &= " AND IQC_QUERYASKTO = 'I' "
            End If
            sQuery &= "ORDER BY IQN_SEQUENCE "
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            MyConn.Close()
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Stores a reply to one question of an insurance query, records any attached files and updates
    ''' the request's close state. No transaction is opened, so each statement commits on its own,
    ''' and statements that ran before a failure stay saved.
    ''' </summary>
    Public Function SaveQueryList(ByVal SLNO As String, ByVal SEQ As String, ByVal REPLY As String, ByVal TYPE As String, Optional ByVal FILES As String = "") As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim Arrays() As String
        Dim a As Integer = 0
        Dim result As Boolean
        Dim b As Integer
        Dim slno0 As String
        Dim slno2 As String
        Dim sQuery As String = ""
        slno2 = SEQ
        slno0 = slno2
        Try
            If (Not FILES Is Nothing) Then
                If (FILES <> "") Then
                    Arrays = FILES.Split("~"c)
                    a = Arrays.Length
                End If
            End If
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            sQuery = ""
            ' The reply text, reply time and replying user from the session are written to the one
            ' row matching the query serial and SEQ.
            sQuery &= "UPDATE INS_QUERY " & _
                "SET IQC_QUERYREPLID='" & SqlText(REPLY) & "', " & _
                "  IQD_EDDATE       =SYSDATE, " & _
                "  IQD_REPLIEDDATE  =SYSDATE, " & _
                "  IQC_RUSCODE      ='" & SqlText(HttpContext.Current.Session.Item("UserCode")) & "' "
            sQuery = sQuery & " WHERE IQC_SLNO     ='" & SqlText(SLNO) & "' "
            sQuery = sQuery & " AND IQN_SEQUENCE   ='" & SqlText(SEQ) & "' "
            myOleDbCommand.CommandText = sQuery
            myOleDbCommand.ExecuteNonQuery()

            If (Not FILES Is Nothing) Then
                If (FILES <> "") Then
                    Arrays = FILES.Split("~"c)
                    a = Arrays.Length

                    ' FILES is '~'-separated and the loop stops one element short, which relies on
                    ' a trailing separator: "a.pdf~b.pdf~" splits into three parts and inserts two
                    ' rows. Each file gets an IDN_SEQUENCE counting up from SEQ, while
                    ' IDN_QUERYSEQUENCE stays SEQ.
                    For b = 0 To a - 2

                        sQuery = " Insert into ins_filedetl (IQC_SLNO,IDC_TYPE,IDD_DATE,IDC_STATUS,IDN_SEQUENCE,IDC_FILEPATH,MH_CODE,IDC_Remarks,IDN_QUERYSEQUENCE"
                        sQuery = sQuery & "  ) values('" & SqlText(SLNO) & "','R',sysdate,'E','" & SqlText(slno0) & "','" & SqlText(Arrays(b)) & "','" & SqlText(HttpContext.Current.Session("HOCODE").ToString.Trim) & "','','" & SqlText(slno2) & "' "
                        sQuery = sQuery & " )"
                        myOleDbCommand.CommandText = sQuery
                        myOleDbCommand.ExecuteNonQuery()
                        ' Adding 1 to the string makes Visual Basic convert it to a number and
                        ' back, so "3" becomes "4". SEQ must therefore be numeric text, or the
                        ' conversion throws.
                        slno0 = slno0 + 1
                    Next
                End If
            End If

            sQuery = "UPDATE insprocreqmst "
            ' TYPE "I" sets INC_CLOSE to 'E' and "E" sets it to 'D' on the request whose INC_SLNO
            ' equals the query serial.
            If TYPE = "I" Then
                sQuery &= "SET INC_CLOSE ='E' "
            ElseIf TYPE = "E" Then
                sQuery &= "SET INC_CLOSE ='D' "
            End If
            sQuery = sQuery & " WHERE INC_SLNO     ='" & SqlText(SLNO) & "' "
            myOleDbCommand.CommandText = sQuery
            myOleDbCommand.ExecuteNonQuery()

            MyConn.Close()
            result = True
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = False
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Puts a patient call on the TV display mapped to the session doctor and returns a status
    ''' text. The text is "No TV display room mapped" when the doctor has no mapping, "Displayed on
    ''' TV" after commit, and an empty string on failure.
    ''' </summary>
    Public Function SendTVDisplay(ByVal ptno As String, ByVal ptname As String, ByVal token As String, ByVal GenderAge As String, ByVal DocSession As String) As String
        Dim myAppSettings As New AppSettings()
        Dim MyTable As New DataTable
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim sqlstring As String = ""
        Dim TRNS As OleDbTransaction
        Dim TRNSlno As Long
        Dim Pcnslno As Long
        Dim msg As String

        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            'open the transcation 
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS

            sqlstring = "SELECT TRN_SLNO FROM  TVDispRoomMapping "
            sqlstring = sqlstring & "WHERE TVDispRoomMapping.DO_CODE   = '" & SqlText(HttpContext.Current.Session("DoCode")) & "' "

            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            If (MyTable.Rows.Count > 0) Then
                ' Only the first mapping row is used, and a null TRN_SLNO becomes 0.
                TRNSlno = CType(IIf(IsDBNull(MyTable.Rows(0).Item("TRN_SLNO")), 0, MyTable.Rows(0).Item("TRN_SLNO")), Long)
            Else
                msg = "No TV display room mapped"
                Return msg
            End If
            ' Reset clears both rows and columns, so the next Load builds the table afresh for the
            ' PCNSLNO column instead of merging into the TRN_SLNO schema.
            MyTable.Reset()
            ' The exclusive lock stops other sessions from writing TVPATCALLING until this
            ' transaction ends. No other insert can slip in between the MAX+1 read and this
            ' insert.
            myOleDbCommand.CommandText = "LOCK TABLE TVPATCALLING IN EXCLUSIVE MODE"
            myOleDbCommand.ExecuteNonQuery()
            ' All earlier calls of this doctor are set to 'N' before the new 'Y' row is inserted.
            ' After commit, the new call is the doctor's only row with PCC_STATUS 'Y'.
            sqlstring = " UPDATE TVPATCALLING "
            sqlstring &= "   SET PCC_STATUS = 'N' "
            sqlstring = sqlstring & " WHERE DO_CODE = '" & SqlText(HttpContext.Current.Session("DoCode")) & "' "
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            ' An empty table gives NVL(null,0)+1 = 1; with 41 as the largest number, the new call
            ' gets 42.
            sqlstring = "select NVL(MAX(PCN_SLNO),0)+1 PCNSLNO from TVPATCALLING"
            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            If (MyTable.Rows.Count > 0) Then
                Pcnslno = CType(IIf(IsDBNull(MyTable.Rows(0).Item("PCNSLNO")), 1, MyTable.Rows(0).Item("PCNSLNO")), Long)
            End If

            sqlstring = "    INSERT INTO TVPATCALLING (PCN_SLNO,"
            sqlstring &= "                                 PCC_TYPE,"
            sqlstring &= "                                 DO_CODE,"
            sqlstring &= "                                 TRN_SLNO,"
            sqlstring &= "                                 PT_NO,"
            sqlstring &= "                                 PCC_PATIENTNAME,"
            sqlstring &= "                                 PCC_PGENDERAGE,"
            sqlstring &= "                                 PCC_STATUS,VSN_TOKEN,CS_CODE)"
            sqlstring = sqlstring & "      VALUES ('" & Pcnslno & "',"
            sqlstring &= "                             'DC',"
            sqlstring = sqlstring & "                             '" & SqlText(HttpContext.Current.Session("DoCode")) & "',"
            sqlstring = sqlstring & "                             '" & TRNSlno & "',"
            sqlstring = sqlstring & "                             '" & SqlText(ptno) & "',"
            sqlstring = sqlstring & "                             '" & SqlText(ptname) & "',"
            sqlstring = sqlstring & "                             '" & SqlText(GenderAge) & "',"
            sqlstring = sqlstring & "                             'Y','" & SqlText(token) & "','" & SqlText(DocSession) & "')"
            myOleDbCommand.CommandText = sqlstring
            myOleDbCommand.ExecuteNonQuery()

            TRNS.Commit()
            MyConn.Close()
            msg = "Displayed on TV"
            Return msg
        Catch ex As Exception
            If TRNS IsNot Nothing Then TRNS.Rollback()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            msg = ""
            Return msg
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the visit's VSN_SERIALNO as text. A null serial gives "0"; no matching visit, or a
    ''' failure, gives an empty string.
    ''' </summary>
    Public Function GetVisitSerialNo(ByVal ptno As String, ByVal VisitNo As String) As String
        Dim myAppSettings As New AppSettings()
        Dim MyTable As New DataTable
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim sqlstring As String = ""
        Dim TRNS As OleDbTransaction
        Dim msg As String
        Dim Vsnslno As Long


        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            'open the transcation 
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS

            sqlstring = "SELECT VSN_SERIALNO FROM  visitdetl "
            sqlstring = sqlstring & "WHERE vsc_slno   = '" + SqlText(VisitNo) + "' "
            sqlstring = sqlstring & "and  pt_no   = '" + SqlText(ptno) + "' "
            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            If (MyTable.Rows.Count > 0) Then
                Vsnslno = CType(IIf(IsDBNull(MyTable.Rows(0).Item("VSN_SERIALNO")), 0, MyTable.Rows(0).Item("VSN_SERIALNO")), Long)
                msg = Vsnslno.ToString()

                Return msg
            End If
            msg = ""

            Return msg
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            msg = ""
            Return msg
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the session code CS_CODE of the patient's visit. A null code, no matching row or a
    ''' failure all give an empty string.
    ''' </summary>
    Public Function GetVistDocSession(ByVal ptno As String, ByVal VisitNo As String) As String
        Dim myAppSettings As New AppSettings()
        Dim MyTable As New DataTable
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim sqlstring As String = ""
        Dim TRNS As OleDbTransaction
        Dim sessioncode As String
        Dim msg As String

        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            sClinicalUser = myAppSettings.GetClinicalUser()
            myOleDbCommand.Connection = MyConn

            'open the transcation 
            TRNS = MyConn.BeginTransaction()
            myOleDbCommand.Transaction = TRNS

            sqlstring = "SELECT CS_CODE FROM  visitdetl "
            sqlstring = sqlstring & "WHERE vsc_slno   = '" + SqlText(VisitNo) + "' "
            sqlstring = sqlstring & "and  pt_no   = '" + SqlText(ptno) + "' "
            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            If (MyTable.Rows.Count > 0) Then
                sessioncode = CType(IIf(IsDBNull(MyTable.Rows(0).Item("CS_CODE")), "", MyTable.Rows(0).Item("CS_CODE")), String)
                msg = sessioncode.ToString()
                Return msg
            End If
            msg = ""
            Return msg

        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            msg = ""
            Return msg
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every module name with its short name from MMDYNMODULE. GetAuditLogReport uses the
    ''' same table to turn APPLOG.APC_MODULE into a readable name.
    ''' </summary>
    Public Function GetModule() As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim MyTable As New DataTable
        Dim sQuery As String = ""
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            sQuery = "select MODL_NAME,SHT_NAME from MMDYNMODULE"
            myOleDbCommand.CommandText = sQuery
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function
    ''' <summary>
    ''' Builds an audit report from APPLOG for the whole days from FDate to TDate, newest first.
    ''' Each row adds the module name, the patient's highest ip_no, an action word ('C' Cancel, 'M'
    ''' Modify, otherwise null) and the user name.
    ''' </summary>
    Public Function GetAuditLogReport(ByVal FDate As Date, ByVal TDate As Date, ByVal _Filter As String) As DataTable
        Dim myAppSettings As New AppSettings()
        Dim myOleDbCommand As New OleDbCommand
        Dim MyConn As New OleDbConnection
        Dim MyTable As New DataTable
        Dim sqlstring As String
        Dim result As DataTable
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            ' The date-limited query is wrapped in an outer SELECT so that _Filter can refer to
            ' its computed columns. These include the aliases Module, Action and user, which are
            ' double-quoted and therefore case-sensitive in a filter.
            sqlstring &= "SELECT * FROM ( "
            sqlstring &= " SELECT APC_MODULE, " & _
                        "  (SELECT mmdynmodule.MODL_NAME " & _
                        "  FROM mmdynmodule " & _
                        "  WHERE mmdynmodule.SHT_NAME = applog.APC_MODULE " & _
                        "  ) ""Module"", " & _
                        "  APD_DATE, " & _
                        "  APC_DOCNO, " & _
                        "  APC_TYPE, " & _
                        "  NVL(PT_NO,'') PT_NO, " & _
                        "  (SELECT MAX(ipadmiss.ip_no) ipno " & _
                        "  FROM ipadmiss " & _
                        "  WHERE ipadmiss.PT_NO=applog.PT_NO " & _
                        "  ) IPNO, " & _
                        "  APC_ACTION, " & _
                        "  DECODE(APC_ACTION,'C','Cancel','M','Modify','') ""Action"", " & _
                        "  APC_BEFORE, " & _
                        "  APC_AFTER, " & _
                        "  US_CODE, " & _
                        "  (SELECT users.USC_NAME FROM users WHERE applog.US_CODE= users.US_CODE " & _
                        "  ) ""user"" " & _
                        " FROM applog " & _
                        " WHERE  "
            ' TRUNC drops the time, so both ends are whole days and an entry late on TDate is
            ' still included.
            sqlstring = sqlstring & " TRUNC(applog.APD_DATE) >= TO_DATE('" & FDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlstring = sqlstring & " AND TRUNC(applog.APD_DATE) <= TO_DATE('" & TDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            sqlstring &= " ORDER BY APD_DATE DESC ) "
            sqlstring &= " WHERE "
            sqlstring &= " 1=1 "
            ' _Filter is appended right after 1=1, so it must start with a connector such as " AND
            ' ". An empty filter leaves 1=1 and returns every row in the date range.
            sqlstring &= _Filter.Trim()
            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            result = MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            result = Nothing
        Finally
            MyConn.Close()
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
        Return result
    End Function

#Region "stop consultation data"
    ''' <summary>
    ''' Lists stop-consultation requests that are neither confirmed nor cancelled for a hospital,
    ''' optionally only those dated on consultDate. When the query fails, the error is logged, and
    ''' since the Catch block has no Return, the function returns Nothing.
    ''' </summary>
    Public Function GetStopConsultationDet(ByVal hospCode As String, Optional ByVal consultDate As String = "") As DataTable
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim myClassDbfunctions As New ClassDbFunctions
        Dim MyTable As New DataTable
        Dim sqlstring As String = ""

        Dim tmpDate As Date
        ' cdate is bracketed because CDate is a Visual Basic keyword. The Boolean returned by
        ' ConvertToDate gates the date filter below, and tmpDate is what gets formatted into it.
        Dim [cdate] As Boolean = myClassDbfunctions.ConvertToDate(consultDate, tmpDate, "dd/MM/yyyy")
        Try
            MyConn.ConnectionString = myAppSettings.GetConnectionString()
            MyConn.Open()
            myOleDbCommand.Connection = MyConn
            ' ROW_NUMBER partitioned by the constant 1 treats all rows as one group, numbering
            ' them 1, 2, 3 and on by ASC_SLNO. The query has no ORDER BY of its own for the result
            ' rows.
            sqlstring = " SELECT ROW_NUMBER() over(PARTITION BY 1 ORDER BY  appointmentstoprequest.ASC_SLNO)slno,"
            sqlstring &= " TO_CHAR(appointmentstoprequest.ASD_DATE,'DD/MM/YYYY HH:MI:SS AM') ASD_DATE, "
            sqlstring &= " TO_CHAR(appointmentstoprequest.ASD_FROM,'DD/MM/YYYY HH:MI:SS AM') ASD_FROM, "
            sqlstring &= " TO_CHAR(appointmentstoprequest.ASD_TO,'DD/MM/YYYY HH:MI:SS AM') ASD_TO,"
            sqlstring &= " appointmentstoprequest.ASC_MESSAGE, "
            sqlstring &= " appointmentstoprequest.MH_CODE, "
            sqlstring &= " appointmentstoprequest.DO_CODE, "
            sqlstring &= " VW_DOCTOR.DOC_NAME, "
            sqlstring &= " appointmentstoprequest.ASC_SLNO,appointmentstoprequest.ASC_CANCEL,appointmentstoprequest.ASC_CONFIRM "
            sqlstring &= " FROM appointmentstoprequest, "
            sqlstring &= " VW_DOCTOR "
            sqlstring &= " WHERE VW_DOCTOR.DO_CODE=appointmentstoprequest.DO_CODE "
            sqlstring &= " AND VW_DOCTOR.MH_CODE=appointmentstoprequest.MH_CODE "
            sqlstring &= " AND nvl(appointmentstoprequest.ASC_CONFIRM,'N')='N' and nvl(ASC_CANCEL,'N')='N'"
            ' The date filter spans the whole day from 00:00:00 to 23:59:59. It is added only when
            ' consultDate is non-blank and converted, so a date that cannot be converted means no
            ' date filter rather than an error.
            If Len(Trim(consultDate)) > 0 And Not IsNothing(consultDate) And [cdate] = True Then
                sqlstring &= " and appointmentstoprequest.ASD_DATE between To_date('" & myClassDbfunctions.GetDateString(tmpDate, "dd/MM/yyyy") & " 00:00:00','DD/MM/YYYY hh24:mi:ss') "
                sqlstring &= " and To_date('" & myClassDbfunctions.GetDateString(tmpDate, "dd/MM/yyyy") & " 23:59:59','DD/MM/YYYY hh24:mi:ss') "
            End If
            sqlstring &= " and appointmentstoprequest.MH_CODE='" & SqlText(hospCode) & "' "
            myOleDbCommand.CommandText = sqlstring
            Using MyReader As OleDbDataReader = myOleDbCommand.ExecuteReader
                MyTable.Load(MyReader)
            End Using
            Return MyTable
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Confirms one stop request, recording the confirming user and the database time in a
    ''' transaction. It returns True whenever the update runs, including when no row has that
    ''' ASC_SLNO. The connection and transaction are opened before the Try, so a failure there
    ''' reaches the caller as an exception instead of False.
    ''' </summary>
    Public Function UpdateConsultationStop(ByVal slno As String, ByVal uscode As String) As Boolean
        Dim myAppSettings As New AppSettings()
        Dim MyConn As New OleDbConnection
        Dim myOleDbCommand As New OleDbCommand
        Dim myClassDbfunctions As New ClassDbFunctions
        Dim MyTable As New DataTable
        Dim sqlstring As String = ""
        Dim Trns As OleDbTransaction
        MyConn.ConnectionString = myAppSettings.GetConnectionString()
        MyConn.Open()
        myOleDbCommand.Connection = MyConn
        Trns = MyConn.BeginTransaction()
        myOleDbCommand.Transaction = Trns
        Try
            sqlstring = " update APPOINTMENTSTOPREQUEST "
            sqlstring &= "set ASC_CONFIRM='Y' ,ASC_CONFIRMUSCODE='" & SqlText(uscode) & "',"
            sqlstring &= "ASD_CONFIRMDATE=sysdate where ASC_SLNO='" & SqlText(slno) & "'"
            myOleDbCommand.CommandText = sqlstring
            Dim RowsAffected As Integer = myOleDbCommand.ExecuteNonQuery()
            Trns.Commit()
            MyConn.Close()
            Return True
        Catch ex As Exception
            Trns.Rollback()
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            myOleDbCommand.Dispose()
            MyConn.Dispose()
        End Try
    End Function
#End Region
End Class
