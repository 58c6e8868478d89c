' Reads admission, visit, consultation, transfer and room records from an Oracle database through
' OLE DB. Most methods return a DataTable; IsMigratedData returns a single flag string. Each
' method creates an AppSettings object and opens its own connection from that object's connection
' string. It then appends SQL text while adding positional '?' parameters in the exact order they
' appear, and disposes the command and connection in Finally. Several methods write the class
' member sClinicalUser, which is concatenated into table names as a prefix. On any exception a
' method logs through SaveTextToFile and returns Nothing, so callers must tell Nothing apart from
' an empty table.
Imports System.Data
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core
Imports System.Web
Imports FentaVo.Sysatro.CAS.Core.ApptAdminDATA
Partial Public Class InPatientDAL

#Region "Get DischargeRequest Details"
    ''' <summary>
    ''' Returns every column of the DISREQUESTDETL rows for the given ipno that have no CANCEL_DATE.
    ''' A Nothing ipno is bound as an empty string rather than as a null parameter.
    ''' </summary>
    Public Function GetDischargeRequestDetails(ByVal ipno As String) As DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim cmdText As String = ""
        Try

            ' Stores the clinical-user prefix in the class member sClinicalUser, where later calls
            ' on this instance can see it.
            sClinicalUser = obj.GetClinicalUser()
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            cmdText = " SELECT * from DISREQUESTDETL Where IP_NO = ? AND CANCEL_DATE is null "
            ' OLE DB ignores the parameter name and binds by position, so each AddWithValue must
            ' follow the order of the '?' markers in the final text.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))

            cmd.CommandText = cmdText

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            ' The connection is closed here on success, and Dispose in Finally closes it on the
            ' error path too.
            conn.Close()
            Return dt
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this message is built
            ' from the current web request.
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "GetCurrentDate"
    ''' <summary>
    ''' Asks the database server, not the web server, for its current time, so all callers share one
    ''' clock. Dual yields exactly one row, so the table holds a single CurrentDate text value in
    ''' 12-hour dd/MM/yyyy form with an AM/PM suffix.
    ''' </summary>
    Public Function GetCurrentDate(Optional ByVal HoCode As String = "") As DataTable
        Dim Dt_tr As DataTable = New DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            cmdText = "SELECT To_Char(Sysdate,'dd/MM/yyyy hh:mi:ss AM') CurrentDate From Dual "

            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt_tr.Load(dr)
            End Using

            Return Dt_tr
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "IP Room Rent "
    ''' <summary>
    ''' Lists the bed occupancy rows in RMALL for one ipno and mhcode, with bed number and room type
    ''' description. Rows come back with the patient's own beds first and, within each group, the
    ''' latest occupancy first.
    ''' </summary>
    Public Function GetPatientRommRentDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim Dt_IP As New DataTable
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            cmdText = "SELECT RM.RMC_MHCODE ,RM.RMC_RTCODE,RM.BD_CODE, "
            cmdText = cmdText + "  BD.BDC_NO,NVL(RMC_RELESETYPE,'')RMC_RELESETYPE, "
            cmdText = cmdText + "  RM.RM_SLNO, "
            cmdText = cmdText + "  RT.rtc_desc, "
            ' RMD_RELESEDATEDet keeps the raw release date, so it is null while a bed is still
            ' occupied.
            cmdText = cmdText + "  TO_CHAR(RM.RMD_OCCUPDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_OCCUPDATE ,TO_CHAR(RM.RMD_RELESEDATE,'dd/mm/yyyy hh:mi:ss AM') AS RMD_RELESEDATEDet, "
            ' The second RMD_RELESEDATE column substitutes sysdate for a missing release date. An
            ' open occupancy therefore shows the current server time, which lets elapsed time be
            ' measured up to now.
            cmdText = cmdText + "  TO_CHAR(NVL(RM.RMD_RELESEDATE,sysdate),'dd/MM/yyyy hh:mi:ss AM')RMD_RELESEDATE ,'0' RDN_DISCOUNTPER,RM.RMC_OCCUPBY, "
            cmdText = cmdText + "  CASE "
            cmdText = cmdText + "    WHEN RM.RMC_OCCUPBY='P' "
            cmdText = cmdText + "    THEN 'PATIENT' "
            cmdText = cmdText + "    WHEN RM.RMC_OCCUPBY='B' "
            cmdText = cmdText + "    THEN 'BYSTANDER' "
            ' CASE has no ELSE, so an RMC_OCCUPBY other than 'P' or 'B' yields a null PATIENTTYPE.
            ' Days, Rent and RDN_DISCOUNTPER are constant text, so each row carries these columns
            ' already set to zero.
            cmdText = cmdText + "  END AS PATIENTTYPE, '0' Days,'0.00' Rent "
            cmdText = cmdText + "FROM  "
            cmdText = cmdText + "  RMALL RM , "
            cmdText = cmdText + "  BED BD, "
            cmdText = cmdText + "  ROOMTYPE RT "
            cmdText = cmdText + " where "
            cmdText = cmdText + "RM.BD_CODE    = BD.BD_CODE "
            ' The (+) marks an Oracle outer join, so an occupancy whose room type code has no
            ' ROOMTYPE row is kept with a null rtc_desc. The BED join is inner and drops rows
            ' without a matching bed.
            cmdText = cmdText + "AND RM.RMC_RTCODE    =RT.RT_CODE(+) "
            cmdText = cmdText + "AND RM.IP_NO      = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmdText = cmdText + "AND RM.RMC_MHCODE = ? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' GROUP BY covers every non-constant selected column, so it only merges rows that are
            ' identical in all of them, acting like DISTINCT.
            cmdText = cmdText + "GROUP BY RM.RMC_MHCODE , "
            cmdText = cmdText + "  BD.BDC_NO, "
            cmdText = cmdText + "  RM.RM_SLNO, "
            cmdText = cmdText + "  RT.rtc_desc, "
            cmdText = cmdText + "  RM.RMD_OCCUPDATE, "
            cmdText = cmdText + "  RM.RMD_RELESEDATE, "
            cmdText = cmdText + "  RM.RMC_OCCUPBY,RM.RMC_RTCODE,RM.BD_CODE,RMC_RELESETYPE  "
            ' Sorting RMC_OCCUPBY descending puts 'P' rows ahead of 'B' rows.
            cmdText = cmdText + " ORDER BY RMC_OCCUPBY DESC,RM.RMD_OCCUPDATE DESC  "
            cmd.CommandText = cmdText

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt_IP.Load(dr)
            End Using
            Return Dt_IP
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "GetTransferredDoctorDetails"
    ''' <summary>
    ''' Returns the doctor transfer history for one ipno and mhcode, newest TRD_DATE first. It
    ''' resolves both doctors' names, both doctors' specialities and the name of the user who
    ''' recorded the transfer.
    ''' </summary>
    Public Function GetTransferredDoctorDetails(ByVal ipno As String, ByVal mhcode As String) As DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim dt As New DataTable
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            cmdText = "SELECT T.TRD_DATE, "
            cmdText = cmdText + "  T.TR_CRDOCODE, "
            cmdText = cmdText + "  T.TR_NWDOCODE, "
            cmdText = cmdText + " d1.DOC_NAME CRDOCTOR, "
            cmdText = cmdText + " d2.DOC_NAME NWDOCTOR, "
            cmdText = cmdText + " S1.SPC_DESC crntSpec, "
            cmdText = cmdText + " S2.SPC_DESC newSpec, "
            cmdText = cmdText + " U.USC_NAME USERNAME "
            cmdText = cmdText + "FROM  "
            cmdText = cmdText + " TRANSFERDOC T , "
            cmdText = cmdText + "  Doctor d1, "
            cmdText = cmdText + "  Doctor d2 ,"
            cmdText = cmdText + "  SPECIALITY S1,"
            cmdText = cmdText + "  SPECIALITY S2, "
            cmdText = cmdText + "  USERS U "
            cmdText = cmdText + " where "
            ' These are inner joins, so a transfer row is dropped whenever either doctor, either
            ' speciality or the recording user has no matching row.
            cmdText = cmdText + "T.TR_CRDOCODE=d1.DO_CODE  "
            cmdText = cmdText + "AND T.TR_NWDOCODE    =d2.DO_CODE "
            cmdText = cmdText + "AND S1.SP_CODE=d1.SP_CODE "
            cmdText = cmdText + "AND S2.SP_CODE=d2.SP_CODE "
            cmdText = cmdText + "AND  U.US_CODE = T.US_CODE "
            ' The ipno and mhcode parameters are added in the same order as their markers in the
            ' text.
            cmdText = cmdText + "AND T.IP_NO    = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            cmdText = cmdText + "AND T.MH_CODE    = ? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmdText = cmdText + " ORDER BY T.TRD_DATE DESC "

            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "GetNSOPDiagnosisList"
    ''' <summary>
    ''' Returns the outpatient diagnoses recorded for one PtNo, newest visit first. Each row carries
    ''' the consulting doctor, the ICD code and its description, and the PRIMARY value exposed as
    ''' STATUS.
    ''' </summary>
    Public Function GetNSOPDiagnosisList(ByVal PtNo As String) As DataTable
        Dim DtTriage As DataTable = New DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim Query As String = ""
        ' A local named sClinicalUser hides the class member, so this method does not change the
        ' value other methods read.
        Dim sClinicalUser As String = ""
        Try
            conn.ConnectionString = obj.GetConnectionString()
            sClinicalUser = obj.GetClinicalUser()
            conn.Open()
            cmd.Connection = conn
            Query = "SELECT "
            Query = Query & "   T1.DO_CODE,  "
            ' Scalar subqueries yield null when no row matches. If a code matched more than one
            ' row, Oracle would raise an error and the method would log it and return Nothing.
            Query = Query & "  (SELECT  "
            Query = Query & "  T3.DOC_NAME"
            Query = Query & "   FROM DOCTOR T3 "
            Query = Query & "  WHERE T1.DO_CODE = T3.DO_CODE) "
            Query = Query & "   AS DOCNAME, "
            Query = Query & "  T1.VSD_DATE, "
            Query = Query & "  T2.DG_CODE, "
            Query = Query & " T2.icd_code,"
            Query = Query & "   (SELECT  "
            Query = Query & "   icc_desc "
            Query = Query & "   FROM icdscodes "
            Query = Query & "  WHERE icdscodes.ic_code = T2.icd_code) "
            Query = Query & "  AS DIAGNOSIS, "
            Query = Query & "  T2.ICD_CODE AS ICD_CODE, "
            Query = Query & "  T2.PRIMARY AS STATUS "
            ' The prefix is concatenated, not bound, because table names cannot be sent as
            ' parameters. Its value must form a valid prefix directly in front of the table name.
            Query = Query & "  FROM " & sClinicalUser & "OPPATIENTCONSULT T1, "
            Query = Query & "   " & sClinicalUser & "OPDIAGNOSIS T2 "
            ' Diagnoses are tied to consultations on both OPN_KEY and VSC_SLNO.
            Query = Query & "  WHERE T1.OPN_KEY = T2.OPN_KEY "
            Query = Query & "  AND T1.VSC_SLNO=T2.VSC_SLNO "

            Query = Query & "  AND T1.PT_NO = ? "
            cmd.Parameters.AddWithValue("?", If(PtNo, ""))
            Query = Query & "  ORDER BY T1.VSD_DATE DESC "
            cmd.CommandText = Query
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                DtTriage.Load(dr)
            End Using
            Return DtTriage
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Surgery Details Get"
    ''' <summary>
    ''' MAX without GROUP BY always returns exactly one row, so the table has one SurDate value. For
    ''' an _ipNo with no patsurgery rows that value is DBNull rather than an empty table.
    ''' </summary>
    Public Function GetSurgeryDate(ByVal _ipNo As String) As DataTable
        Dim dt As New DataTable
        Dim obj As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim cmdText As String = ""
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            cmdText = "SELECT max(srd_date) SurDate From  patsurgery where ip_no=? "
            cmd.Parameters.AddWithValue("?", If(_ipNo, ""))
            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using

            Return dt
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Get outlet ip"
    ''' <summary>
    ''' Returns the OU_CODE rows from IPPARAM for the given mhcode, which is zero rows when none
    ''' match.
    ''' </summary>
    Public Function GetOutletIp(ByVal mhcode As String) As DataTable
        Dim dtIpami As DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        dtIpami = New DataTable
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            cmdText = "SELECT OU_CODE FROM IPPARAM WHERE MH_CODE =?"
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dtIpami.Load(dr)
            End Using
            Return dtIpami
        Catch ex As Exception
            obj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region


#Region "GetPatient visit Details"

    ''' <summary>
    ''' Lists the non-cancelled visits of one patient, newest first, optionally narrowed to one
    ''' visit number and one exact visit time. With CallFrom "PR", visits by doctors in
    ''' doctorHideSettings are left out, except those of DoctorCode.
    ''' </summary>
    Public Function GetPatientVisitListData(ByVal PatientNo As String, Optional ByVal DoctorCode As String = "", Optional ByVal VisitSlNo As String = "", Optional ByVal VisitDateTime As String = "", Optional CallFrom As String = "") As DataTable
        Dim Dt_PatVisit As DataTable = New DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim CentralHospital As String = ""
        ' _hideDocs stays "N" in this method, so the hide filter below depends only on CallFrom.
        Dim _hideDocs As String = "N"
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = obj.GetClinicalUser()
            ' The "PR" path runs a separate scalar query on the same command before any parameters
            ' are added. If HOSPITAL has no rows, ExecuteScalar returns Nothing, ToString throws,
            ' and the method logs and returns Nothing.
            If CallFrom = "PR" Then
                cmdText = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
                cmd.CommandText = cmdText
                CentralHospital = cmd.ExecuteScalar().ToString()
                cmdText = ""
                If DoctorCode = "" Then
                    ' An empty DoctorCode falls back to the session's "DoCode", so the logged-in
                    ' doctor's own visits survive the hide filter.
                    DoctorCode = HttpContext.Current.Session("DoCode")
                End If
            End If
            cmdText = " SELECT  visitdetl.VSC_SLNO  VisitSlNo, Visitmast.VSD_DATE  VisitDateTime,visitdetl.do_code DoCode, initcap(Doctor.DOC_NAME) DoctorName,"
            ' RestrictedDoc is 'Y' when the visit's doctor has any doctorHideSettings row, so
            ' callers can still flag such visits when the filter is not applied.
            cmdText = cmdText & "case when (SELECT count(*) FROM " & sClinicalUser & "doctorHideSettings WHERE do_code=visitdetl.Do_CODE)>0 then 'Y' else 'N' end RestrictedDoc, "
            cmdText = cmdText & "  DPC_DESC  DEPARTMENTName, nvl(Visitmast.emergency_visit, 'N') EmergencyVisit, visitdetl.mh_code   MhCode ,mhc_desc "
            cmdText = cmdText & "  FROM Visitmast, visitdetl, Doctor, Speciality, Department , multihospital"
            cmdText = cmdText & "  WHERE Visitmast.vsc_slno=visitdetl.vsc_slno    "
            cmdText = cmdText & "     AND visitdetl.do_code       = Doctor.DO_CODE "
            cmdText = cmdText & "     AND Doctor.SP_CODE          = Speciality.SP_CODE "
            cmdText = cmdText & "     AND Speciality.DP_CODE = DEPARTMENT.DP_CODE "
            cmdText = cmdText & " AND Multihospital.mh_code=visitdetl.mh_code(+)"
            If VisitSlNo <> "" Then
                ' Optional filters are appended together with their parameters, so the bound order
                ' always matches the text. For example, VisitSlNo set, no time, CallFrom "PR" and
                ' DoctorCode "D1" binds VisitSlNo, then "D1", then PatientNo.
                cmdText = cmdText & " AND visitdetl.vsc_slno = ? "
                cmd.Parameters.AddWithValue("?", VisitSlNo)
            End If
            If VisitDateTime <> "" Then
                ' VisitDateTime must be text in dd/MM/yyyy with a 24-hour hh24:mi:ss time, because
                ' Oracle parses it with that mask. A different layout makes to_date fail and the
                ' method return Nothing.
                cmdText = cmdText & " AND Visitmast.VSD_DATE = to_date(?, 'dd/MM/yyyy hh24:mi:ss') "
                cmd.Parameters.AddWithValue("?", VisitDateTime)
            End If
            If CallFrom = "PR" AndAlso _hideDocs = "N" Then
                cmdText = cmdText & " and   visitdetl.do_code not in(select do_code from " & sClinicalUser & "doctorHideSettings  "
                If DoctorCode <> "" Then
                    ' Without a DoctorCode the subquery excludes every hidden doctor. With one,
                    ' that doctor is kept out of the exclusion list.
                    cmdText = cmdText & " where do_code<>? "
                    cmd.Parameters.AddWithValue("?", DoctorCode)
                End If
                cmdText = cmdText & "  ) "
            End If
            ' "in (?)" binds one value, so PatientNo is compared as a single string; a
            ' comma-separated list would not be split into several patients.
            cmdText = cmdText & "     AND visitdetl.VSC_CANCEL is null  AND visitdetl.PT_NO in (?) ORDER BY Visitmast.VSD_DATE DESC "
            cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt_PatVisit.Load(dr)
            End Using
            Return Dt_PatVisit
        Catch ex As Exception
            ' This log line omits the request URL and passes Nothing in place of the exception
            ' object.
            obj.SaveTextToFile("InPatientDAL : Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "GetOPConsultationData"
    ''' <summary>
    ''' Returns the outpatient consultation rows for one patient, visit number and doctor. Rows are
    ''' limited by hidden-consultation rules that depend on the doctor in the session.
    ''' </summary>
    Public Function GetOPConsultationData(ByVal PatientNo As String, ByVal DoctorCode As String, ByVal VisitSlNo As String, Optional ShowRestrictTS As Boolean = False) As DataTable
        Dim dt_OPConsult As DataTable = New DataTable
        Dim obj As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""
        Dim _docCode As String
        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = obj.GetClinicalUser()
            ' A missing session value leaves _docCode as Nothing. VB compares Nothing equal to "",
            ' so the exception clause below is skipped, and the later binding turns it into an
            ' empty string.
            _docCode = HttpContext.Current.Session("DoCode")
            cmdText = " SELECT OPN_KEY OPN_KEY, OPC_DISPOSAL OPC_DISPOSAL, oppatientconsult.VSC_SLNO  VisitSlNo,oppatientconsult.do_code  DoCode, "
            cmdText = cmdText & " opc_mhcode MhCode,initcap(Doctor.DOC_NAME) DoctorName  "
            cmdText = cmdText & " FROM  " & sClinicalUser & "oppatientconsult, doctor "
            cmdText = cmdText & " WHERE  oppatientconsult.do_code=doctor.do_code "
            ' With ShowRestrictTS False, consultations by doctors listed in doctorHideSettings are
            ' removed, except those of the session doctor.
            If ShowRestrictTS = False Then
                cmdText = cmdText & " and oppatientconsult.do_code not in(select do_code from " & sClinicalUser & "doctorHideSettings"
                If _docCode <> "" Then
                    cmdText = cmdText & " where do_code<>? "
                    cmd.Parameters.AddWithValue("?", _docCode)
                End If
                cmdText = cmdText & ") "
            End If
            ' A consultation flagged as hidden is returned only to the doctor who owns it. For
            ' example, with OPC_HIDDENCONSULTATION 'Y', a row by doctor D2 appears only when the
            ' session doctor is D2.
            cmdText = cmdText & " and (NVL(OPC_HIDDENCONSULTATION,'N')='N' or oppatientconsult.do_code=?) "
            cmd.Parameters.AddWithValue("?", If(_docCode, ""))
            cmdText = cmdText & " and oppatientconsult.vsc_slno = ? "
            ' The bound order is: the session doctor for the exclusion (only when it applies), the
            ' session doctor again, VisitSlNo, DoctorCode and PatientNo, matching the markers in
            ' the text.
            cmd.Parameters.AddWithValue("?", If(VisitSlNo, ""))
            cmdText = cmdText & " and oppatientconsult.do_code = ? "
            cmd.Parameters.AddWithValue("?", If(DoctorCode, ""))
            cmdText = cmdText & " and oppatientconsult.PT_NO=? "
            cmd.Parameters.AddWithValue("?", If(PatientNo, ""))
            cmd.CommandText = cmdText
            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt_OPConsult.Load(dr)
            End Using
            Return dt_OPConsult
        Catch ex As Exception
            obj.SaveTextToFile("InPatientDAL : Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Discharged Patient Back Date Nursing Notes Validation"

    ''' <summary>
    ''' Returns the BD_CODE rows recorded in IPADMISS for one Ip_No; an unknown Ip_No gives an empty
    ''' table, not Nothing.
    ''' </summary>
    Public Function GetPatientBedCode(ByVal Ip_No As String) As DataTable


        Dim Dt_DischargeDate As DataTable = New DataTable
        Dim obj As New AppSettings()

        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim cmdText As String = ""

        Try
            conn.ConnectionString = obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            cmdText = "  SELECT BD_CODE "
            cmdText = cmdText + "    FROM   "
            cmdText = cmdText + "    IPADMISS "
            cmdText = cmdText + "    where   "
            cmdText = cmdText + "    (IPADMISS.IP_NO = ?)"
            cmd.Parameters.AddWithValue("?", If(Ip_No, ""))

            cmd.CommandText = cmdText

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader()
                Dt_DischargeDate.Load(dr)
            End Using

            Return Dt_DischargeDate
        Catch ex As Exception
            obj.SaveTextToFile("InPatientDAL ; Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally

            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

#End Region

#Region "Audit Data check for Ip/OP Senario"
    ''' <summary>
    ''' Returns "Y" when either source holds migrated data for the admission, otherwise "N", and
    ''' Nothing on error.
    ''' </summary>
    Public Function IsMigratedData(ByVal pt_no As String, ByVal ip_no As String) As String
        Dim Obj As New AppSettings()
        Dim cmdText As String = ""
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim IsMigrated As String = ""
        Try
            conn.ConnectionString = Obj.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sClinicalUser = Obj.GetClinicalUser()
            ' ip_no is bound to vsc_slno in the consultation count, so the admission number is
            ' matched against the consultation's visit number. The subquery opened here closes
            ' only after the UNION ALL branch appended below.
            cmdText = "select decode(sum(cnt),0,'N','Y') from (select count(opn_key) cnt from " & sClinicalUser & "IPPatientConsult where pt_no=? AND vsc_slno = ? and NVL(Ipc_Migrateddata,'N')='Y'"
            cmd.Parameters.AddWithValue("?", If(pt_no, ""))
            cmd.Parameters.AddWithValue("?", If(ip_no, ""))
            ' Each COUNT yields a number even with no rows, so the sum is never null and DECODE
            ' always gives 'N' or 'Y'. For example, 0 consultations plus 3 nursing notes sums to
            ' 3, which gives 'Y'.
            cmdText = cmdText & " union all select count(NT_SLNO) cnt from PatNursNotes where  ip_no=? and ntc_datafrom='MG')"
            ' The three parameters bind in the order pt_no, ip_no, ip_no, matching the three
            ' markers.
            cmd.Parameters.AddWithValue("?", If(ip_no, ""))
            cmd.CommandText = cmdText
            ' ExecuteScalar returns an Object that is converted implicitly to String on
            ' assignment.
            IsMigrated = cmd.ExecuteScalar()
            conn.Close()
            Return IsMigrated
        Catch ex As Exception
            Obj.SaveTextToFile("" & Me.GetType().Name & " - Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name & ", Exception Name: " & ex.Message & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region


End Class
