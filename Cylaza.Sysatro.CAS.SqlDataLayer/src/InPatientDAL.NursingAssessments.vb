' Read-only queries behind in-patient nursing and EMR pages: initial assessment, pain assessments
' and their medicines, the blood sugar chart, Braden risk reassessment by date and category,
' per-admission record counts and checklist settings. Each method opens its own OleDb connection
' from AppSettings, runs one statement, loads the reader into a DataTable, and disposes the
' command and connection in Finally. Positional ? markers are bound in the order parameters are
' added; OleDb ignores the "@..." names given to them. Errors are logged with the request URL and
' become a Nothing return. GetIPBARDENdates returns the BR_DATE values that
' GetIPBARDENcategoryScore takes as input, and GetIPpainAssessment returns the pan_slno and
' pan_cnt pair that GetIPpainMedicines filters on.
Imports Cylaza.Sysatro.CAS.DataLayer
Imports Cylaza.Sysatro.CAS.CoreEntities
Imports System.Data.OleDb
Imports System.Web


Partial Public Class InPatientDAL

#Region "12-Feb-2022"
    ''' <summary>
    ''' Only referenceData "admission" or the empty default builds a query; any other value leaves
    ''' the SQL empty, so executing it fails and the method logs the error and returns Nothing.
    ''' </summary>
    Public Function GetIPinitialAssessment(InPatientCode As String, Optional referenceData As String = "") As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sdr As OleDbDataReader
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            Select Case referenceData
                Case "admission", ""
                    ' Double-quoted aliases keep the exact mixed-case column names in the
                    ' DataTable, because unquoted aliases come back upper-cased.
                    sql = "select initcap(nvl(NAC_ADMDIAGNOSIS,'')) ""AdmissionDiagoniseDesc"", "
                    sql = sql + "initcap(nvl(NAC_MEDSURGHIST,'')) ""PreHistoryDesc"", "
                    sql = sql + "initcap(nvl(NAC_DISDIAGNOSIS,'')) ""DischargeDiagoniseDesc"", "
                    ' 'Dr. '||doc_name is never null, so when no doctor matches the outer join NVL
                    ' leaves just the prefix "Dr. ". NAC_VITALS 'R' reads Regular and any other
                    ' value Special, and the Y/N fields read Yes only for 'Y'.
                    sql = sql + "initcap(nvl(NAC_AMBSTATUS,'')) ""NAC_AMBSTATUS"", initcap(nvl(NAC_APPEARANCE,'')) ""NAC_APPEARANCE"", initcap(nvl(NAC_ALLERGY,'')) ""NAC_ALLERGY"", initcap(nvl(NAC_INFECT,'')) ""NAC_INFECT"", initcap(nvl(NAC_ISOLATION,'')) ""NAC_ISOLATION"", initcap(nvl(NAC_RESTRAINT,'')) ""NAC_RESTRAINT"",  " +
                        "initcap(nvl('Dr. '||D.doc_name,'')) ""NAC_ORDDOCODE"", initcap(nvl(NAC_CONSENTOF,'')) ""NAC_CONSENTOF"", initcap(nvl(NAC_VULNER,'')) ""NAC_VULNER"", initcap(nvl(NAN_BRADENSCORE,'')) ""NAN_BRADENSCORE"", initcap(nvl(NAN_PAINSCORE,'')) ""NAN_PAINSCORE"", initcap(nvl(NAC_ORIENTEDTO,'')) ""NAC_ORIENTEDTO"", initcap(nvl(NAN_COMASCORE,'')) ""NAN_COMASCORE"", initcap(nvl(NAC_NUTRITYPE,'')) ""NAC_NUTRITYPE"", initcap(nvl(NAC_NUTRICAT,'')) ""NAC_NUTRICAT"", initcap(nvl(NAC_NUTRICATREM,'')) ""NAC_NUTRICATREM"", " +
                        "NAC_FEED ""NAC_FEED"", NAC_HYGIENE ""NAC_HYGIENE"", NAC_ELIMINATION ""NAC_ELIMINATION"", NAC_REHABPATTERN ""NAC_REHABPATTERN"", initcap(decode(NAC_VITALS,'R','Regular','Special')) ""NAC_VITALS"", initcap(decode(NAC_FLUIDBAL,'Y','Yes', 'No')) ""NAC_FLUIDBAL"", initcap(nvl(NAC_RECREATION,'')) ""NAC_RECREATION"", initcap(nvl(NAC_HABITS,'')) ""NAC_HABITS"", initcap(nvl(NAC_PRESENCEOF,'')) ""NAC_PRESENCEOF"", initcap(nvl(NAC_VALUABLES,'')) ""NAC_VALUABLES"", initcap(decode(NAC_EDUCATE,'Y','Yes', 'No')) ""NAC_EDUCATE"", initcap(nvl(NAC_EDUCATEREM,'')) ""NAC_EDUCATEREM"", initcap(decode(NAC_REFERAL,'Y','Yes', 'No')) ""NAC_REFERAL"", initcap(nvl(NAC_REFDET,'')) ""NAC_REFDET"" ,initcap(USERS.USC_REALNAME) USER_NAME "
                    ' The doctor join is outer but the USERS join is inner, so an assessment whose
                    ' NAC_USCODE has no user row returns nothing.
                    sql += "from IPINITIALASSESSMENT, doctor d ,USERS Where IPINITIALASSESSMENT.NAC_ORDDOCODE=D.DO_CODE(+) and IP_NO=? AND IPINITIALASSESSMENT.NAC_USCODE=USERS.US_CODE "
                    ' A Nothing InPatientCode is bound as an empty string.
                    cmd.Parameters.AddWithValue("@IP_NO", If(InPatientCode, ""))
            End Select
            cmd.CommandText = sql
            sdr = cmd.ExecuteReader()
            Using sdr
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
#End Region
#Region "13-Feb-2022"
    ''' <summary>
    ''' Returns every detail entry of the admission's pain assessments with the recording user's
    ''' name, splits the taken time into dd/MM/yyyy date and 24-hour time columns, and orders by
    ''' pan_cnt; an intervention score of 0 or null shows blank.
    ''' </summary>
    Public Function GetIPpainAssessment(InPatientCode As String) As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            sql = "Select  A.pan_slno,B.pan_cnt,B.pad_takendate pad_takendate,to_char(B.pad_takendate,'DD/MM/YYYY') Date1,to_char(B.pad_takendate,'hh24:mi') Time1,B.pan_PainScore,B.pad_takentimeIntervention pad_takentimeIntervention, DECODE(B.pan_PainScoreIntervention, 0, '',null, '',  B.pan_PainScoreIntervention) pan_PainScoreIntervention,B.pac_complication,initcap(C.USC_NAME) USC_NAME " +
            " From IPPainAssessmentmst A,IPPainAssessmentdet B,Users C where   A.pan_slno=B.pan_slno and A.pac_uscode=C.US_CODE" +
            " And A.IP_NO=? Order By B.pan_cnt"
            cmd.Parameters.AddWithValue("@IP_NO", If(InPatientCode, ""))
            cmd.CommandText = sql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the medicines recorded for one pain assessment entry, numbered from 1 upward in Sl by
    ''' description order.
    ''' </summary>
    Public Function GetIPpainMedicines(pan_slno As Int32, pan_cnt As Int32) As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sdr As OleDbDataReader
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            ' Both integers are written into the SQL as quoted literals instead of being bound, so
            ' this command carries no parameters.
            sql = "Select ROW_NUMBER() OVER(ORDER BY B.ITC_DESC ASC) AS Sl,   A.it_code, initcap(B.ITC_DESC) ITC_DESC From  IPPainAssessmentMed A, Meddesc B  Where A.pan_slno='" & pan_slno & "' And A.pan_cnt='" & pan_cnt & "' And A.It_code=B.it_code  Order By  B.ITC_DESC ASC"
            cmd.CommandText = sql
            sdr = cmd.ExecuteReader()
            Using sdr
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
#End Region


#Region "18-Feb-2022"
    ''' <summary>
    ''' Returns the admission's blood sugar chart newest first, with the recording user's name and
    ''' the verifying user's name from a scalar subquery, which is null when no verifier is set.
    ''' TIME_TYPE codes become meal-time labels, an unlisted code becomes null, and TIME_TYPECODE
    ''' keeps the raw code.
    ''' </summary>
    Public Function GetIPBloodSugarDetails(InPatientCode As String) As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            sql = " select U.USC_NAME,B.PAN_SLNO SlNo, B.BSC_DATE BSC_DATE, Decode(B.TIME_TYPE,'BB','Before B Fast','AB','After B Fast','BL','Before Lunch','AL','After Lunch','BD','Before Dinner','AD','After Dinner') TIME_TYPE,B.TIME_TYPE TIME_TYPECODE, B.RES_TIME, B.BLOOD_SUGAR, B.URINE_KETO, B.INSU_TYPE, B.INSU_DOSE, B.US_CODE, " +
                " (SELECT USC_NAME FROM USERS WHERE US_CODE=B.BSC_VERIFYUSCODE) VERFIEDUSER "
            sql += " from  BLOOD_SU_CHART B,USERS U where B.IP_NO=? AND   B.US_CODE=U.US_CODE   ORDER BY B.BSC_DATE desc"
            ' Trim is called directly, so a Nothing InPatientCode raises inside the Try and the
            ' method returns Nothing after logging.
            cmd.Parameters.AddWithValue("@IP_NO", InPatientCode.Trim())
            cmd.CommandText = sql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
#End Region
#Region "23-Feb-2022"
    ''' <summary>
    ''' Returns each distinct Braden reassessment date of the admission once, newest first.
    ''' </summary>
    Public Function GetIPBARDENdates(InPatientCode As String) As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            sql = "select distinct BR_DATE from BARDENRISKREASSEMENT where IP_NO=? order by BR_DATE desc"
            cmd.Parameters.AddWithValue("@IP_NO", InPatientCode.Trim())
            cmd.CommandText = sql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Fetches scores for one Braden row description on a given date and shift. ColName picks the
    ''' columns: BRN_DESC returns BRN_score, TURNDESC the six turn-interval scores T2 to T12, and
    ''' NUR_DESC a flag shown as one HTML character reference for 'Y' and another for anything else.
    ''' </summary>
    Public Function GetIPBARDENcategoryScore(InPatientCode As String, BR_DATE As Date, shift As String, DESC As String, ColName As String) As DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sdr As OleDbDataReader
        Dim sql As String = ""
        Dim dt As New DataTable
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            ' ColName reaches the SQL text only after matching one of these three literals, so the
            ' inserted column name is always one of them; any other value leaves sql empty with no
            ' parameters, and execution fails into the Nothing return.
            If ColName = "BRN_DESC" Then
                ' BR_DATE is formatted with the invariant culture as dd/MM/yyyy and parsed back
                ' with the same mask, so the comparison is against midnight of that day whatever
                ' the server culture; only rows stored at that exact time match.
                sql = "select distinct " & ColName.Trim() & ", BRN_score from BARDENRISKREASSEMENT where IP_NO=? and trim(upper(shift))=? and BR_DATE =to_date('" & BR_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and " & ColName.Trim() & "=?"
            ElseIf ColName = "TURNDESC" Then
                sql = "select distinct " & ColName.Trim() & ", T2_SCORE,T4_SCORE,T6_SCORE,T8_SCORE,T10_SCORE,T12_SCORE from BARDENRISKREASSEMENT where IP_NO=? and trim(upper(shift))=? and BR_DATE =to_date('" & BR_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and " & ColName.Trim() & "=?"
            ElseIf ColName = "NUR_DESC" Then
                sql = "select distinct " & ColName.Trim() & ", decode(NUR_score,'Y','&#x2714;','&#x2717;') NUR_score from BARDENRISKREASSEMENT where IP_NO=? and trim(upper(shift))=? and BR_DATE =to_date('" & BR_DATE.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') and " & ColName.Trim() & "=?"
            End If
            If sql <> "" Then
                ' Parameters follow the marker order IP_NO, shift, description. The shift is
                ' trimmed but not upper-cased here, while the column is upper-cased in SQL, so
                ' callers must pass it in upper case for it to match.
                cmd.Parameters.AddWithValue("@IP_NO", InPatientCode.Trim())
                cmd.Parameters.AddWithValue("@SHIFT", shift.Trim())
                cmd.Parameters.AddWithValue("@DESC", DESC.Trim())
            End If
            cmd.CommandText = sql
            sdr = cmd.ExecuteReader()
            Using sdr
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
#End Region

#Region "25-Feb-2022"
    ''' <summary>
    ''' Returns, for each admission of the patient, counts of records in clinical and nursing
    ''' tables. When the patient has no admissions, a single row with ip_no '0' comes back instead,
    ''' holding zero for every count except lab and radiology results, which belong to the patient
    ''' rather than an admission.
    ''' </summary>
    Public Function GetPatientRecordData(ByVal PatientNo As String) As DataTable
        Dim dtTable As New DataTable
        Dim objsettings4 As New AppSettings
        Dim sqlcon3 As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sql As String = ""
        Try
            sqlcon3.ConnectionString = objsettings4.GetConnectionString()
            sqlcon3.Open()
            cmd.Connection = sqlcon3
            ' The clinical user prefix is stored in the class-level sClinicalUser field and placed
            ' before the clinical table names; the nursing tables further down are referenced
            ' without it.
            sClinicalUser = objsettings4.GetClinicalUser()
            sql = "  select a.ip_no, "
            sql = sql & "(select count(ahn_key)  from " & sClinicalUser & "Admissionhistory where ahc_ptype='IP' and  Admissionhistory.vsc_slno=a.ip_no) HisExam, "
            sql = sql & "(select count(opn_key) from " & sClinicalUser & "ippatientinvgst where ippatientinvgst.vsc_slno=a.ip_no) ipinvgstOrdercnt, "
            sql = sql & "(select count(opn_key) from " & sClinicalUser & "ipmedicinepresc where ipmedicinepresc.vsc_slno=a.ip_no) ipMedOrdercnt, "
            sql = sql & "(select count(opn_key)  from " & sClinicalUser & "ippatientrounds where ippatientrounds.ip_no=a.ip_no) ProgressDrcnt, "
            sql = sql & "(select count(opn_key)  from " & sClinicalUser & "ipcomplaintexam where ipcomplaintexam.ip_no=a.ip_no) EMRDynamicPage, "
            sql = sql & "(select count(DFC_SLNO)  from " & sClinicalUser & "dynformdatamast where dynformdatamast.IP_NO=a.ip_no and dynformdatamast.DFC_FORMTYPE not in('NurseAssessment','Consultation')) DynamicPageOther, "
            sql = sql & "(select count(ip_no)  from IPINITIALASSESSMENT where IPINITIALASSESSMENT.ip_no=a.ip_no) InitialAssesscnt, "
            sql = sql & "(select count(PAN_SLNO)  from BARDENRISKREASSEMENT where BARDENRISKREASSEMENT.ip_no=a.ip_no) BradenRiskcnt, "
            sql = sql & "(select count(PAN_SLNO)  from IPPainAssessmentmst where IPPainAssessmentmst.ip_no=a.ip_no) PainAssesscnt,  "
            sql = sql & "(select count(ITN_SLNO)  from InfusionTransfusion where InfusionTransfusion.ip_no=a.ip_no) InfusionFormcnt, "
            sql = sql & "(select count(PAN_SLNO)  from BLOOD_SU_CHART where BLOOD_SU_CHART.ip_no=a.ip_no) BloodSugarcnt, "
            sql = sql & "(select count(NT_SLNO)  from PATNURSNOTES where PATNURSNOTES.ip_no=a.ip_no) ProgressNursecnt, "
            sql = sql & "(select count(IP_NO)  from Drug_schedule where  Drug_schedule.ip_no=a.ip_no) MedSheetcnt, "
            sql = sql & "(select count(VT_SLNO)  from PATVITALSIGNS where  PATVITALSIGNS.ip_no=a.ip_no) VitalSignscnt,  "
            ' Lab and radiology counts filter only on patient number, so every admission row
            ' repeats the same totals; the pre-cath count filters on both patient and admission.
            sql = sql & "(select count(BMC_SLNO) from  testresult where PT_NO = ? and TSC_CHECKED = 'Y' and TSC_ENTERED='Y') LabResultCnt ,"
            sql = sql & "(select count(SCAN_NO) from  scanresult where SCAN_CHECKED = 'Y' and SCAN_ENTERED='Y' and TSC_PDCODESUB is null and PT_NO = ? ) RadResultCnt, "
            sql = sql & "(select count(PIN_SLNO) from  PRECATHINVGSTCHECKLIST_INVGST where  PT_NO = ? AND PRECATHINVGSTCHECKLIST_INVGST.IP_NO=a.ip_no ) PreCathInvgstCnt, "
            sql = sql & "(select count(SLNO) from  inoutsum where  inoutsum.IPNO=a.ip_no ) InoutCount, "
            sql = sql & "(SELECT COUNT(SD_SLNO) FROM specialdiet WHERE NVL (sdc_cancel, 'N') = 'N' AND specialdiet.ip_no = a.ip_no) Npocnt,"
            sql = sql & "(SELECT COUNT(DIETBOOKINGMAST.DB_SLNO) FROM DIETBOOKINGDETL,DIETBOOKINGMAST,DietType,CanSupplytime WHERE DIETBOOKINGDETL.DB_SLNO  = DIETBOOKINGMAST.DB_SLNO AND dietbookingdetl.dt_code    = DietType.dt_code AND dietbookingdetl.cs_code    = CanSupplytime.cs_code AND DBC_BILLED ='N' AND DIETBOOKINGDETL.DBC_STOP   ='Y' AND DIETBOOKINGDETL.DBC_CANCEL ='C' AND DIETBOOKINGMAST.IP_NO=a.ip_no) Stopdietcnt"

            sql = sql + " from "
            sql = sql + "(select ip_no from ipadmiss where pt_no=? order by ipd_date desc) a "
            ' The second branch is guarded by NOT EXISTS on the patient's admissions, so exactly
            ' one of the two halves yields rows; UNION ALL pairs their columns by position, not by
            ' alias.
            sql = sql + "      UNION ALL "
            sql = sql + "SELECT '0' ip_no, "
            sql = sql + "       0 HisExam, "
            sql = sql + "       0 ipinvgstOrdercnt, "
            sql = sql + "       0 ipMedOrdercnt, "
            sql = sql + "       0 ProgressDrcnt, "
            sql = sql + "       0 DynamicPageOther, "
            sql = sql + "       0 EMRDynamicPage, "
            sql = sql + "       0 InitialAssesscnt, "
            sql = sql + "       0 BradenRiskcnt, "
            sql = sql + "       0 PainAssesscnt, "
            sql = sql + "       0 InfusionFormcnt, "
            sql = sql + "       0 BloodSugarcnt, "
            sql = sql + "       0 ProgressNursecnt, "
            sql = sql + "       0 MedSheetcnt, "
            sql = sql + "       0 VitalSignscnt, "
            sql = sql + "       (SELECT COUNT (BMC_SLNO) "
            sql = sql + "          FROM testresult "
            sql = sql + "         WHERE     PT_NO = ? "
            sql = sql + "               AND TSC_CHECKED = 'Y' "
            sql = sql + "               AND TSC_ENTERED = 'Y') "
            sql = sql + "          LabResultCnt, "
            sql = sql + "       (SELECT COUNT (SCAN_NO) "
            sql = sql + "          FROM scanresult "
            sql = sql + "         WHERE     SCAN_CHECKED = 'Y' "
            sql = sql + "               AND SCAN_ENTERED = 'Y' "
            sql = sql + "               AND TSC_PDCODESUB IS NULL "
            sql = sql + "               AND PT_NO = ?) "
            sql = sql + "          RadResultCnt, "
            sql = sql + "       0 PreCathInvgstCnt, "
            sql = sql + "       0 InoutCount, "
            sql = sql + "       0 Npocnt,"
            sql = sql + "       0 Stopdietcnt "
            sql = sql + "  FROM DUAL "
            sql = sql + " WHERE NOT EXISTS "
            sql = sql + "          (SELECT ip_no "
            sql = sql + "             FROM ipadmiss "
            sql = sql + "            WHERE pt_no = ?) "
            sql = sql + "  "

            ' Seven markers appear in text order: lab, radiology, pre-cath, the admissions view,
            ' lab, radiology and NOT EXISTS. Each gets the same patient number, so adding or
            ' removing a marker means changing this count.
            For p As Integer = 1 To 7
                cmd.Parameters.AddWithValue("@PT_NO" & p, If(PatientNo, ""))
            Next
            cmd.CommandText = sql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dtTable.Load(sdr)
            End Using
            Return dtTable
        Catch ex As Exception
            objsettings4.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon3.Dispose()
        End Try
    End Function
#End Region
#Region "M.L00000087-EMR Pages Revamp"
    ''' <summary>
    ''' Returns every row of checklistsettings with name, short name and code, unfiltered and in no
    ''' set order, or Nothing after logging on error.
    ''' </summary>
    Public Function GetChecklist() As DataTable
        Dim objsettings3 As New AppSettings
        Dim sqlcon As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sql As String = ""
        Try
            sqlcon.ConnectionString = objsettings3.GetConnectionString()
            sqlcon.Open()
            cmd.Connection = sqlcon
            sql = "select CKS_NAME, CKS_SHORTNAME, CK_CODE from checklistsettings"
            cmd.CommandText = sql
            Using sdr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(sdr)
            End Using
            Return dt
        Catch ex As Exception
            objsettings3.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            sqlcon.Dispose()
        End Try
    End Function
#End Region
End Class
