' Reads and writes in-patient and quick-procedure data through OLE DB. It lists VVIP in-patients
' for chosen doctors, fetches admission complaint records, looks up lab and counter codes for an
' outlet, checks billing-counter and rate-display settings, loads procedure units and quick
' results, and posts a quick result through a stored procedure. Every method that opens a
' connection takes the connection string from AppSettings, builds SQL text by concatenation with
' single quotes doubled, and disposes the command and connection in Finally. Errors are logged
' through SaveTextToFile and become Nothing or False, so callers must test the result. Several
' methods read the ASP.NET session, so they need HttpContext.Current.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class InPatientDAL

    ''' <summary>
    ''' Builds a two-level query. The inner level joins the admission to its patient, doctor, bed,
    ''' nurse station, reason and salutation, and adds subqueries for diagnoses, today's rounds and
    ''' infection status. The outer level keeps only rows whose patient type is 'VV'. DoCode and
    ''' nsCode may each hold a comma-separated list of codes.
    ''' </summary>
    Public Function GetEMRVVIPInPatientList(DoCode As String, Gddate As Date, Optional ByVal nsCode As String = "", Optional ByVal PatientType As String = "", Optional ByVal Dishours As String = "", Optional ByVal SFilter As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim oledbConn As New OleDb.OleDbConnection
        Dim oledbComm As New OleDb.OleDbCommand
        Dim oledbSDA As OleDbDataAdapter
        Dim sbSql As String = ""

        dt = New DataTable()

        Try
            oledbConn.ConnectionString = _AppSettings.GetConnectionString
            oledbConn.Open()
            ' sClinicalUser is a class member used as a prefix on the clinical table names in the
            ' subqueries, so it must be set before the SQL is built.
            sClinicalUser = _AppSettings.GetClinicalUser
            oledbComm.Connection = oledbConn

            ' Quotes are doubled before commas become "','", so the quotes added by that second
            ' replace are not doubled again. For example, "N1,N2" becomes N1','N2, which the query
            ' wraps as in ('N1','N2').
            If nsCode <> "" Then
                nsCode = nsCode.Replace("'", "''").Replace(",", "','")
            End If

            ' Same list expansion as for nsCode. "D1,D2" ends up as in ('D1','D2') in the doctor
            ' filter.
            If DoCode <> "" Then
                DoCode = DoCode.Replace("'", "''").Replace(",", "','")
            End If

            sbSql = "select * from (SELECT IPADMISS.ip_no, "
            sbSql = sbSql & "       IPADMISS.pt_no, "
            sbSql = sbSql & "       IPADMISS.do_code Docode, "
            sbSql = sbSql & "       IPADMISS.IPD_DATE, "
            sbSql = sbSql & "       INITCAP (IPADMISS.ptc_ptname) ptname, "
            sbSql = sbSql & "       NURSTATION.nsc_alias, "
            sbSql = sbSql & "       IPADMISS.PTN_YEARAGE, "
            sbSql = sbSql & "       IPADMISS.ptn_monthage, "
            sbSql = sbSql & "       IPADMISS.ptn_dayage, "
            sbSql = sbSql & "       IPADMISS.PTC_SEX, "
            sbSql = sbSql & "       IPADMISS.PTD_DOB, "
            sbSql = sbSql & "       bed.BDC_NO, "
            sbSql = sbSql & "       ADMNREASON.rsc_desc, "
            sbSql = sbSql & "       INITCAP (salutation.sac_alias) sac_alias, "
            sbSql = sbSql & "       ipadmiss.ipc_status, "
            sbSql = sbSql & "       INITCAP (ipadmiss.PTC_LANGUAGE) PTC_LANGUAGE, "
            sbSql = sbSql & "       ipadmiss.PTC_CARETYPE, "
            sbSql = sbSql & "       NULL TRD_DATE, "
            sbSql = sbSql & "       '' cvc_close, "
            sbSql = sbSql & "       '' CV_SLNO, "
            sbSql = sbSql & "       '' TR_SLNO,patient.PTC_PATIENTIMAGENAME PatientPhoto,INITCAP (patient.PTC_NATIONALITY) PTC_NATIONALITY,ipadmiss.ins_slno,ipadmiss.SC_CODE, "
            ' OTHDIAGNOSIS is the trimmed free-text diagnosis from the consult row with the
            ' highest opn_key for this doctor, patient and admission. Rows whose diagnosis is null
            ' are skipped before the maximum is taken.
            sbSql = sbSql & "        ( Select trim(DIAGNOSIS) From " & sClinicalUser & "IPPATIENTCONSULT Where opn_key in (select max(opn_key) from " & sClinicalUser & "IPPATIENTCONSULT where DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND VSC_SLNO= IPADMISS.ip_no and DIAGNOSIS is not null)) OTHDIAGNOSIS, "
            ' Diagnosis joins every ICD entry from the latest diagnosis entry as
            ' description(code). DBMS_LOB.SUBSTR keeps only the first 3000 characters of the
            ' joined text.
            sbSql = sbSql & "        (select  DBMS_LOB.SUBSTR(wm_concat (ICC_DESC||'('|| trim(ic_code)||')'),3000,1) from " & sClinicalUser & "IPDIAGNOSIS,ICDSCODES  where IPDIAGNOSIS.ICD_CODE=ICDSCODES.IC_CODE   and  opn_key in (select max(opn_key) from " & sClinicalUser & "IPDIAGNOSIS where DO_CODE=IPADMISS.DO_CODE AND PT_NO =IPADMISS.PT_NO AND VSC_SLNO=IPADMISS.ip_no)) Diagnosis,"
            ' Counts rounds recorded from midnight to 23:59:59 of the current day on the database
            ' clock for this doctor, patient and admission.
            sbSql = sbSql & "        (select count(*) RoundsCnt from " & sClinicalUser & "ippatientrounds where vsd_date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') and DO_CODE= IPADMISS.DO_CODE AND PT_NO = IPADMISS.PT_NO AND ippatientrounds.IP_NO= IPADMISS.ip_no) RoundsCnt,Doc_Name, "
            ' InfectStatus is 'CN' when the patient's CN status is 'Y'. Otherwise it is 'VL' when
            ' the VL status is 'Y', and 'N' when that status is 'N' or missing. A missing status
            ' row counts as 'N' through nvl. Any other VL value gives null.
            sbSql = sbSql & " decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='CN' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y', 'CN', "
            sbSql = sbSql & "decode(nvl((select pdc_status from pat_dis_status where  pdc_distype='VL' and pat_dis_status.pt_no=IPADMISS.PT_NO),'N'),'Y','VL','N','N')) InfectStatus  ,"
            ' A patient with no type becomes 'NO', so the outer PTTYPE='VV' filter drops that
            ' patient.
            sbSql = sbSql & " nvl(patient.ptc_pttype,'NO') pttype, "
            sbSql = sbSql & "       NURSTATION.Nsc_Desc Nurstation, "
            sbSql = sbSql & " IPADMISS.IPC_DISSUMSTATUS Dissumstatus "
            sbSql = sbSql & "  FROM IPADMISS, "
            sbSql = sbSql & "       ADMNREASON, "
            sbSql = sbSql & "       NURSTATION, "
            sbSql = sbSql & "       bed, "
            sbSql = sbSql & "       salutation, "
            sbSql = sbSql & "       Patient, "
            sbSql = sbSql & "       Doctor "
            sbSql = sbSql & " WHERE     IPADMISS.do_code in ('" & DoCode & "') "
            sbSql = sbSql & "       AND IPADMISS.PT_NO = PATIENT.PT_NO "
            sbSql = sbSql & "       AND IPADMISS.do_code = Doctor.do_code "
            ' With a non-zero Dishours, the query keeps patients still admitted (a null IPD_DISC
            ' counts as SYSDATE) and those discharged within that many hours of the web server's
            ' clock. With Dishours "24" at 10:00 AM, the cutoff is 10:00 AM the previous day. A
            ' non-numeric value makes CDbl throw, and the method returns Nothing.
            If Dishours <> "" AndAlso CDbl(Dishours) <> 0 Then
                ' The invariant culture keeps the AM/PM marker in English so it matches the Oracle
                ' 'am' format mask.
                sbSql = sbSql & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & DateTime.Now.AddHours(-CDbl(Dishours)).ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh:mi:ss am')  "
            Else
                ' With no hours given, the window starts at midnight today: current in-patients
                ' plus anyone discharged today.
                sbSql = sbSql & "       AND NVL (IPD_DISC, SYSDATE) >= TO_DATE ('" & Date.Now.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy')  "
            End If
            sbSql = sbSql & "       AND ipadmiss.bd_code = bed.bd_code "
            sbSql = sbSql & "       AND bed.ns_code = NURSTATION.ns_code "
            sbSql = sbSql & "       AND ipadmiss.rs_code = ADMNREASON.rs_code "
            sbSql = sbSql & "       AND ipadmiss.sa_code = salutation.sa_code "
            ' Limits rows to the hospital code held in the session under "hoCode".
            sbSql = sbSql & "       AND ipadmiss.IPC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("hoCode")), "'", "''") & "'  "
            If nsCode <> "" Then
                sbSql = sbSql & "      And NURSTATION.ns_code in ('" & nsCode & "') "
            End If
            ' The filter sits in an outer query because the pttype alias cannot be referenced in
            ' the WHERE clause of the select that defines it.
            sbSql = sbSql & " ) a where PTTYPE='VV' "
            sbSql = sbSql & "ORDER BY IPD_DATE,Doc_Name "

            oledbComm.CommandText = sbSql
            Using oledbReader As OleDbDataReader = oledbComm.ExecuteReader()
                dt.Load(oledbReader)
            End Using
            oledbConn.Close()

            Return dt

        Catch ex As Exception
            ' On any failure, the method logs the method name and request URL and returns Nothing
            ' instead of an empty table.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oledbComm.Dispose()
            oledbConn.Dispose()
        End Try

    End Function


    ''' <summary>
    ''' Returns every column of the complaint and examination rows, outer-joined to the doctor and
    ''' admission-history settings. When VscSlno is given, rows are picked by admission number.
    ''' Otherwise they are picked by an entry date equal to AdmitDate at midnight.
    ''' </summary>
    Public Function GetPatient_AdmissionTreatmentSummaryGastro(ByVal PatientNo As String, ByVal AdmitDate As DateTime, ByVal VscSlno As String) As DataTable
        Dim dt As New DataTable
        Dim _AppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCommand As New OleDb.OleDbCommand
        Dim sSQL As String = ""

        Try
            oConnection.ConnectionString = _AppSettings.GetConnectionString
            oConnection.Open()
            oCommand.Connection = oConnection
            sClinicalUser = _AppSettings.GetClinicalUser

            sSQL = " select *"
            sSQL += " FROM " & sClinicalUser & "ipcomplaintexam,Doctor," & sClinicalUser & "AdmHistorySettings "
            ' The Oracle (+) outer joins keep a complaint row even when no doctor or settings row
            ' matches; those columns then come back null.
            sSQL += " WHERE ipcomplaintexam.DO_CODE=doctor.do_code(+) "
            sSQL += " AND ipcomplaintexam.edn_slno=AdmHistorySettings.ASN_EDNSLNO(+) "
            If VscSlno <> "" Then
                sSQL += " AND ipcomplaintexam.IP_NO='" + Replace(VscSlno, "'", "''") + "'"
            Else
                sSQL += " AND ipcomplaintexam.ICD_ENTDATE=to_date('" + AdmitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + "','dd/MM/yyyy')"
            End If

            oCommand.CommandText = sSQL

            Using oledbReader As OleDbDataReader = oCommand.ExecuteReader()
                dt.Load(oledbReader)
            End Using

            Return dt

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns cn_labcode from the first NURSEPARAM row for the outlet. A null column gives an
    ''' empty string, because DBNull.ToString returns "". When no row matches, ExecuteScalar yields
    ''' Nothing, ToString throws, and the method logs the error and returns Nothing.
    ''' </summary>
    Public Function GetCounterCode(ByVal OuCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim sCode As String


        Try
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection

            sSql = "SELECT cn_labcode FROM NURSEPARAM WHERE OU_CODE='" & Replace(OuCode, "'", "''") & "'"
            cmCommand.CommandText = sSql
            Dim sCount As String = cmCommand.ExecuteScalar.ToString()
            sCode = sCount
            Return sCode
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same lookup as GetCounterCode but reads OU_LABCODE, with the same empty-string and Nothing
    ''' outcomes.
    ''' </summary>
    Public Function GetlaboucodeCode(ByVal OuCode As String) As String
        Dim _AppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim sCode As String


        Try
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection

            sSql = "SELECT OU_LABCODE FROM NURSEPARAM WHERE OU_CODE='" & Replace(OuCode, "'", "''") & "'"
            cmCommand.CommandText = sSql
            Dim sCount As String = cmCommand.ExecuteScalar.ToString()
            sCode = sCount
            Return sCode
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Works out the auto-verification flag, then calls PROC_QUICKRESULTGENERATION inside an
    ''' anonymous PL/SQL block. It returns True once the block runs without an exception, and False
    ''' after logging any error.
    ''' </summary>
    Public Function SaveQuickResult(Optional ByVal pt_no As String = "", Optional ByVal pd_code As String = "", Optional ByVal Result1 As String = "", Optional ByVal UserCode As String = "", Optional ByVal OuCode As String = "", Optional ByVal cnCode As String = "", Optional ByVal Remarks As String = "", Optional ByVal HoCode As String = "", Optional ByVal Unit As String = "", Optional ByVal ipno As String = "", Optional ByVal VisitNo As String = "", Optional ByVal _Callfrom As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim Proc As String = ""
        Dim caSettingsdal As New CASettingsDAL
        Dim dtparm As DataTable
        Dim nurseparam As New Cylaza.Sysatro.CAS.Core.NurseStationDto
        Dim nursestationdal As New NurseStationDAL
        Dim IsAutoverifiication As String = ""
        Dim dtParams As New DataTable

        Try
            Dim oResult As Boolean
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection
            ' Nurse parameters for the session's OutletCode are loaded on every call, although
            ' only the non-CA branch reads them.
            nurseparam = nursestationdal.GetNurseParam(HttpContext.Current.Session("OutletCode"))
            ' For calls from "CA", the flag comes from the settings of the session's
            ' CACounterCode. If that column is null, the flag stays "" and an empty literal is
            ' passed. If no settings row exists, Rows(0) throws and the method returns False.
            If _Callfrom = "CA" Then
                dtParams = caSettingsdal.LoadParameters(HttpContext.Current.Session("CACounterCode"))
                If (Not IsDBNull(dtParams.Rows(0)("CAC_QUCKRSLTAUTOVERIFICATION"))) Then

                    If dtParams.Rows(0)("CAC_QUCKRSLTAUTOVERIFICATION") = "Y" Then
                        IsAutoverifiication = "Y"
                    Else
                        IsAutoverifiication = "N"
                    End If
                End If
            Else
                ' Any other caller takes the flag from the nurse-station parameter, so it is
                ' always "Y" or "N" here.
                If nurseparam.QUCKRSLTAUTOVERIFCATION = True Then
                    IsAutoverifiication = "Y"
                Else
                    IsAutoverifiication = "N"
                End If
            End If
            ' Arguments go in this order: patient, procedure, result, user, outlet, counter,
            ' remarks, hospital, ipno, Unit, a fixed 'N', then the flag. ipno comes before Unit,
            ' unlike the parameter list of this method. When VisitNo is set, it is passed as a
            ' thirteenth argument; otherwise only twelve are passed.
            If VisitNo <> "" Then
                Proc = " begin  PROC_QUICKRESULTGENERATION('" & Replace(pt_no, "'", "''") & "','" & Replace(pd_code, "'", "''") & "','" & Replace(Result1, "'", "''") & "','" & Replace(UserCode, "'", "''") & "','" & Replace(OuCode, "'", "''") & "','" & Replace(cnCode, "'", "''") & "','" & Replace(Remarks, "'", "''") & "','" & Replace(HoCode, "'", "''") & "','" & Replace(ipno, "'", "''") & "','" & Replace(Unit, "'", "''") & "','N','" & IsAutoverifiication & "','" & Replace(VisitNo, "'", "''") & "')  ; end;"
            Else
                Proc = " begin  PROC_QUICKRESULTGENERATION('" & Replace(pt_no, "'", "''") & "','" & Replace(pd_code, "'", "''") & "','" & Replace(Result1, "'", "''") & "','" & Replace(UserCode, "'", "''") & "','" & Replace(OuCode, "'", "''") & "','" & Replace(cnCode, "'", "''") & "','" & Replace(Remarks, "'", "''") & "','" & Replace(HoCode, "'", "''") & "','" & Replace(ipno, "'", "''") & "','" & Replace(Unit, "'", "''") & "','N','" & IsAutoverifiication & "')  ; end;"
            End If
            sSql = Proc
            cmCommand.CommandText = sSql
            cmCommand.ExecuteNonQuery()
            oResult = True
            Return oResult

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Opens no connection of its own. It reads counter settings for "CA" calls and the outlet's
    ''' rate flag otherwise. It returns True only when the relevant column is exactly "Y". An empty
    ''' table or a null column leaves False.
    ''' </summary>
    Public Function CheckProcRateShowStatus(Optional ByVal _Callfrom As String = "") As Boolean
        Dim caSettingsdal As New CASettingsDAL
        Dim dtParams As New DataTable
        Dim oResult As Boolean

        oResult = False
        If _Callfrom = "CA" Then
            dtParams = caSettingsdal.LoadParameters(HttpContext.Current.Session("CACounterCode"))
            If dtParams.Rows.Count > 0 Then
                If (Not IsDBNull(dtParams.Rows(0)("CAC_SHOWPROCEDURERATE"))) Then
                    If dtParams.Rows(0)("CAC_SHOWPROCEDURERATE") = "Y" Then
                        oResult = True
                    Else
                        oResult = False
                    End If

                End If
            End If
        Else
            Dim nursestationdal As New NurseStationDAL
            ' GetRateShow takes no outlet argument here, and only its first row is examined.
            dtParams = nursestationdal.GetRateShow()
            If dtParams.Rows.Count > 0 Then
                If (Not IsDBNull(dtParams.Rows(0)("OUC_SHOWRATE"))) Then
                    If dtParams.Rows(0)("OUC_SHOWRATE") = "Y" Then
                        oResult = True
                    Else
                        oResult = False
                    End If
                End If
            End If

        End If

        Return oResult

    End Function
    ''' <summary>
    ''' Returns True when at least one billcounter row exists for the outlet. An empty OuCode
    ''' returns False without querying, and so does any error.
    ''' </summary>
    Public Function CheckBillcounter(Optional ByVal OuCode As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""

        Try
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection

            If OuCode <> "" Then
                sSql = " select count(*)  from billcounter where ou_code = '" & Replace(OuCode, "'", "''") & "'"
                cmCommand.CommandText = sSql
                Dim lcount As Integer
                ' The count comes back as a database number and is implicitly converted to Integer
                ' before the comparison.
                lcount = cmCommand.ExecuteScalar()

                If lcount > 0 Then
                    Return True
                Else
                    Return False
                End If
            Else
                Return False
            End If
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the unit names configured for one procedure code in ascending order. The table is
    ''' empty when none exist, and the method returns Nothing on error.
    ''' </summary>
    Public Function LoadProcedureUnits(ByVal PdCode As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim ssSql As String = ""
        Dim sFilter As String = ""
        Dim iPageSize As Integer = 0

        dt = New DataTable()
        Try
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection

            sSql = " SELECT PDC_UNIT FROM PRODESCUNIT where PD_CODE='" & Replace(PdCode, "'", "''") & "' "
            sSql &= " ORDER BY PDC_UNIT ASC"
            cmCommand.CommandText = sSql
            Using oledbReader As OleDbDataReader = cmCommand.ExecuteReader()
                dt.Load(oledbReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()

        End Try
    End Function

    ''' <summary>
    ''' Lists quick results for a hospital, newest first, joined to their test result, procedure
    ''' description and bill. Passing pt_no or ip_no narrows the list to one patient or admission,
    ''' and both can be combined.
    ''' </summary>
    Public Function LoadQuickProcedureList(ByVal HoCode As String, Optional ByVal pt_no As String = "", Optional ByVal ip_no As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As DataTable
        Dim cnConnection As New OleDbConnection
        Dim cmCommand As New OleDbCommand
        Dim sSql As String = ""
        Dim ssSql As String = ""
        Dim sFilter As String = ""
        Dim iPageSize As Integer = 0

        dt = New DataTable()
        Try
            cnConnection.ConnectionString = _AppSettings.GetConnectionString
            cnConnection.Open()
            cmCommand.Connection = cnConnection

            sSql = " SELECT QRC_SLNO,"
            sSql &= "       BILLMAST.BM_NO, "
            sSql &= "       TESTRESULT.BMC_SLNO, TESTRESULT.BMC_CNT, TESTRESULT.TSC_PDCODESUB, "
            sSql &= "       INITCAP(PDC_DESC) PDC_DESC, "
            ' The date is returned as text on a 12-hour clock with AM/PM, so callers receive a
            ' string rather than a date.
            sSql &= "       TO_CHAR (QRD_DATE, 'dd/MM/yyyy hh:mi:ss AM') QRD_DATE, "
            sSql &= "       QUICKRESULTS.PD_CODE, "
            ' The result is joined to its unit and then passed through INITCAP, so "5" with
            ' "mg/dl" comes back as "5 Mg/Dl".
            sSql &= "       INITCAP(QUC_RESULT || ' '|| "
            sSql &= "       TESTRESULT.TSC_UNITS)  QUC_RESULT, "
            ' NVL turns missing checked, entered and cancelled flags into 'N', so callers only see
            ' 'Y' or 'N'.
            sSql &= "       QRC_REMARK ,NVL(TSC_CHECKED,'N') CHECKED,NVL(TSC_ENTERED,'N') ENTERED,NVL(QRC_CANCEL,'N') CANCELLED"
            sSql &= "       FROM QUICKRESULTS, TESTRESULT, PRODESCRIPTION "
            sSql &= "       ,BILLMAST "
            sSql &= "       WHERE QUICKRESULTS.PD_CODE = PRODESCRIPTION.PD_CODE "
            sSql &= "       AND QUICKRESULTS.BMC_SLNO = BILLMAST.BMC_SLNO"
            sSql &= "       AND TESTRESULT.BMC_SLNO = QUICKRESULTS.BMC_SLNO "
            sSql &= "       AND TESTRESULT.PD_CODE = QUICKRESULTS.PD_CODE "
            ' Only active procedures that are not groups, are marked for quick results and have
            ' normal type 'N' are listed.
            sSql &= "       AND PDC_STATUS='Y' AND PDC_GROUP = 'N' AND PDC_QUICKRESULT='Y' AND  PDC_NORMTYPE='N'"
            sSql &= "       AND QUICKRESULTS.MH_CODE = '" & Replace(HoCode, "'", "''") & "' "
            If pt_no <> "" Then
                sSql &= "       AND QUICKRESULTS.PT_NO = '" & Replace(pt_no, "'", "''") & "' "
            End If
            If ip_no <> "" Then
                sSql &= "       AND QUICKRESULTS.IP_NO = '" & Replace(ip_no, "'", "''") & "' "
            End If
            ' The qualified column name sorts by the stored date rather than the formatted text
            ' alias, so the order stays chronological across days.
            sSql &= " ORDER BY QUICKRESULTS.QRD_DATE DESC"
            cmCommand.CommandText = sSql
            Using oledbReader As OleDbDataReader = cmCommand.ExecuteReader()
                dt.Load(oledbReader)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmCommand.Dispose()
            cnConnection.Dispose()

        End Try
    End Function

End Class
