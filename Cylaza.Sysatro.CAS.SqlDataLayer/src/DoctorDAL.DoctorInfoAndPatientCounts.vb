' Reads doctor-related data from an Oracle database through OLE DB and returns each result as a
' DataTable. It covers doctor lookups by department, speciality, code or name, a doctor's
' visit-type rate, and per-doctor counts and lists for the current day. Every method has the same
' shape: open a fresh connection from AppSettings.GetConnectionString, build one SQL string by
' concatenation with single quotes doubled, load the reader into a new DataTable, and dispose the
' command and connection in Finally. On any exception the method logs through
' AppSettings.SaveTextToFile and returns Nothing, so callers must tell Nothing apart from an empty
' table. The daily queries limit rows to the hospital code in the session under "HoCode" and to
' the database's current date.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class DoctorDAL

#Region "Other Methods"

    ''' <summary>
    ''' Lists the lead doctors of a department's SPECDOCMST rows, each paired with every assistant
    ''' in the matching SPECDOCDET rows. Doctor is joined twice, as MainDoc for the lead and AsstDoc
    ''' for the assistant, so a lead appears once per assistant. The assistant's type comes from
    ''' DOCTYPE, while maindocDesc is read straight from the master row. A lead with no detail rows,
    ''' or an assistant whose dt_code has no DOCTYPE row, is dropped by the inner joins. No ORDER BY
    ''' is applied.
    ''' </summary>
    Public Function EMR_GetDoctorUnderSpaciality(ByVal DPCODE As String, Optional ByVal Sp_Code As String = "") As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            oconn.ConnectionString = Appset.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn

            strQuery = "select SPECDOCMST.do_code maindocode,MainDoc.doc_name maindocname,SPECDOCMST.doc_qual mainDocQual,SPECDOCMST.DTC_DESC maindocDesc,"
            strQuery += " SPECDOCDET.do_code AsstDocode,AsstDoc.DOC_NAME AsstDocname,AsstDoc.doc_qual asstDocQual,DOCTYPE.dtc_desc asstDocTYPE "
            strQuery += " from SPECDOCMST,SPECDOCDET,Doctor MainDoc,Doctor AsstDoc,DOCTYPE where SPECDOCMST.sdn_slno= SPECDOCDET.sdn_slno and "
            strQuery += " maindoc.do_code= SPECDOCMST.do_code and AsstDoc.do_code=SPECDOCDET.do_code and "
            ' Doubling each single quote keeps the value inside the SQL string literal; for
            ' example O'B is sent as 'O''B'.
            strQuery += " AsstDoc.dt_code=doctype.dt_code and SPECDOCMST.DP_code='" & Replace(DPCODE, "'", "''") & "' "

            ' An empty Sp_Code leaves the speciality unfiltered, so every setup in the department
            ' comes back. The trailing space from the previous fragment lets this AND clause
            ' attach.
            If Sp_Code <> "" Then
                strQuery = strQuery + "and SPECDOCMST.SP_code='" & Replace(Sp_Code, "'", "''") & "' "
            End If

            ocmd.CommandText = strQuery

            ' Load reads every row before Using closes the reader, so the table keeps its data
            ' after the connection is disposed in Finally.
            Using reader = ocmd.ExecuteReader
                oDataTable.Load(reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            ' The log message is built from the reflected class and method names plus
            ' HttpContext.Current.Request.RawUrl, so it relies on running inside a web request.
            ' The Nothing returned next is the only failure signal callers receive.
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposing here closes the connection on both the return path and the exception path.
            ocmd.Dispose()
            oconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active doctors (doc_status 'Y') in the session's hospital that share the speciality
    ''' of doctor DoCode, including DoCode, sorted by doc_name and optionally narrowed by a name
    ''' substring. The speciality comes from a scalar subquery on vw_doctor. If the subquery matches
    ''' no row, the comparison is null and the table is empty. If it matches more than one row,
    ''' Oracle raises an error, which lands in Catch and yields Nothing.
    ''' </summary>
    Public Function GetAllDoctorsFromSpeciality(ByVal DoCode As String, Optional ByVal sFilter As String = "")
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            oconn.ConnectionString = Appset.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn

            strQuery = "select * from vw_doctor"
            ' Inside the subquery, the session hospital code narrows the vw_doctor rows for DoCode
            ' before its sp_code is taken.
            strQuery = strQuery & " where sp_code=(select sp_code from vw_doctor where do_code='" & Replace(DoCode, "'", "''") & "' "
            strQuery = strQuery & " and mh_code='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "')"

            ' The outer query applies the same hospital code again, so only doctors of that
            ' hospital are returned.
            strQuery = strQuery & " and mh_code='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "' and doc_status='Y'"

            ' sFilter is uppercased and wrapped in % wildcards: "ram" becomes LIKE '%RAM%' and
            ' matches any doc_name containing RAM. An empty filter adds no clause.
            If sFilter.Length > 0 Then
                strQuery = strQuery & " AND doc_name LIKE '%" & sFilter.ToUpper.Replace("'", "''") & "%'"
            End If

            strQuery = strQuery & " order by doc_name"

            ocmd.CommandText = strQuery

            Using reader = ocmd.ExecuteReader
                oDataTable.Load(reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the visit type VisitType, with its description, alias and VSC_CONSULT, only when it
    ''' is active (VSC_STATUS 'Y') and visirate has a row linking it to doctor Docode. An empty
    ''' table means either the type is inactive or the doctor has no rate row for it. Several
    ''' visirate rows for the same doctor and type would repeat the row, which is the only case
    ''' where the ORDER BY matters.
    ''' </summary>
    Public Function LoadDailyVisitAdmitDoc(ByVal Docode As String, ByVal VisitType As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            oconn.ConnectionString = Appset.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn

            strQuery = "SELECT VISITYPE.VS_CODE,VISITYPE.VSC_DESC,VISITYPE.VSC_ALIAS,VISITYPE.VSC_CONSULT,visirate.DO_CODE FROM VISITYPE,visirate "
            strQuery = strQuery + " WHERE VISITYPE.VSC_STATUS = 'Y' AND visirate.VS_CODE = VISITYPE.VS_CODE "
            strQuery = strQuery + " AND visirate.DO_CODE = '" & Replace(Docode, "'", "''") & "' AND visirate.VS_CODE = '" & Replace(VisitType, "'", "''") & "' "
            strQuery = strQuery + " ORDER BY VISITYPE.VSC_DESC ASC "
            ocmd.CommandText = strQuery

            Using reader = ocmd.ExecuteReader
                oDataTable.Load(reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns code, name, department description, speciality description and department code for
    ''' one doctor. It joins doctor.Sp_Code to speciality, then speciality.Dp_Code to department.
    ''' These are inner joins, so a doctor whose speciality or department row is missing gives an
    ''' empty table rather than a row with blanks. No hospital filter is applied here.
    ''' </summary>
    Public Function GetDoctorInfo(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            oconn.ConnectionString = Appset.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn

            strQuery += " SELECT doctor.Do_Code, "
            strQuery += "   doctor.Doc_Name, "
            strQuery += "   Department.Dpc_Desc,speciality.spc_desc,Department.Dp_Code "
            strQuery += " FROM doctor, "
            strQuery += "   speciality, "
            strQuery += "   department "
            strQuery += " WHERE Doctor.Sp_Code   = Speciality.Sp_Code "
            strQuery += " AND Speciality.Dp_Code = Department.Dp_Code "
            ' DoCode is trimmed before quoting, so " D01 " looks up D01. A Nothing DoCode throws
            ' inside Try and the method returns Nothing.
            strQuery += " AND doctor.Do_Code ='" + DoCode.Trim.Replace("'", "''") + "' "

            ocmd.CommandText = strQuery

            Using Reader = ocmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oconn.Dispose()
            ocmd.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts one doctor's uncancelled appointments (advbookblck) and visits (visitdetl) for today
    ''' in the session's hospital. Each UNION ALL branch fills its own column and puts 0 in the
    ''' other, and the outer SUM folds the two rows into one. With 3 appointments and 5 visits, the
    ''' inner rows (3,0) and (0,5) sum to (3,5). COUNT(*) always yields a row, so the result is one
    ''' row, (0,0) on an empty day.
    ''' </summary>
    Public Function GetAppConsult(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += "SELECT SUM(APMNTCNT) APMNTCNT, "
            strQuery += "  SUM(VISITCNT) VISITCNT "
            strQuery += "FROM "
            strQuery += "  (SELECT COUNT(*) APMNTCNT, "
            strQuery += "    0 VISITCNT "
            strQuery += "  FROM advbookblck "
            ' The window runs from trunc(SYSDATE), midnight of the database's current date, to
            ' 23:59:59 of that date, built through to_char and to_date. At 14:30 it covers
            ' midnight through 23:59:59 of that day, by the database clock rather than the web
            ' server's.
            strQuery += "  WHERE advbookblck.ptd_date  between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  AND advbookblck.DO_CODE            ='" + DoCode.Trim.Replace("'", "''") + "' "
            ' NVL turns a null cancel flag into 'N', so rows never flagged are counted. Only rows
            ' with Adc_Cancel 'N' or null pass.
            strQuery += "  AND NVL(Adc_Cancel,'N')            = 'N' "
            strQuery += "  AND advbookblck.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strQuery += "  UNION ALL "
            strQuery += "  SELECT 0 APMNTCNT, "
            strQuery += "    COUNT(*) VISITCNT "
            strQuery += "  FROM visitdetl "
            strQuery += "  WHERE Vsd_Date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  AND Do_Code            ='" + DoCode.Trim.Replace("'", "''") + "' "
            strQuery += "  AND NVL(Vsc_Cancel,'N')='N' "
            strQuery += "  AND visitdetl.MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strQuery += "  )"

            cmd.CommandText = strQuery

            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts today's surgeries in the session's hospital where Src_Chdocode is the given doctor,
    ''' returned as one row with SURGCNT (0 when none match).
    ''' </summary>
    Public Function GetSurgeryCount(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += "SELECT COUNT(*) SURGCNT "
            strQuery += "FROM patsurgery "
            strQuery += "WHERE Srd_Date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "AND Src_Chdocode         ='" + DoCode.Trim.Replace("'", "''") + "' "
            ' Here a row is excluded only when Src_Cancel is 'C'. NVL matters because a bare null
            ' <> 'C' is unknown in SQL and would drop uncancelled rows whose flag is null.
            strQuery += "AND NVL(Src_Cancel,'N') <> 'C'"
            strQuery += " AND patsurgery.PTC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"

            cmd.CommandText = strQuery

            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts today's admissions by Ipd_Date for the doctor in the session's hospital, returned as
    ''' one row with ADMITCNT; COUNT(*) gives 0 rather than no row when nothing matches.
    ''' </summary>
    Public Function getAdmittedPatient(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += " SELECT COUNT(*) ADMITCNT "
            strQuery += " FROM ipadmiss "
            strQuery += " WHERE ipadmiss.Ipd_Date between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strQuery += " AND ipadmiss.Do_Code            ='" + DoCode.Trim.Replace("'", "''") + "' "
            ' Only admissions whose Ipc_Status is 'N' or null are counted; any other status value
            ' is left out.
            strQuery += " AND NVL(ipadmiss.Ipc_Status,'N')='N'"
            strQuery += " AND ipadmiss.IPC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"

            cmd.CommandText = strQuery

            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists today's panic-flagged test results (Tsc_Panic 'Y') in the session's hospital whose
    ''' bill belongs to the doctor. Each row includes patient name, entry time, test description,
    ''' result, normal range bounds and the normal-type and text columns. The doctor is matched
    ''' through Testresult.Bmc_Slno to Billmast.Do_Code, not through a column on the result itself.
    ''' No ORDER BY is applied.
    ''' </summary>
    Public Function GetPanicValueDetails(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += " SELECT testresult.Pt_No, "
            strQuery += "   Patient.Ptc_Ptname, "
            strQuery += "   Testresult.TSD_ENTDATE, "
            strQuery += "   Prodescription.Pdc_Desc, "
            strQuery += "   Testresult.Tsn_Result, "
            strQuery += "   Testresult.Tsn_From_Norm, "
            strQuery += "   Testresult.Tsn_To_Norm ,"
            strQuery += " Billmast.Do_Code ,"
            strQuery += " Testresult.TSC_NORMTYPE, "
            strQuery += " TESTRESULT.TSC_NORMAL, "
            strQuery += " TESTRESULT.TSC_RESULT "
            strQuery += " FROM testresult, "
            strQuery += "   patient, "
            strQuery += "   prodescription, "
            strQuery += " Billmast "
            strQuery += " WHERE testresult.Tsc_Panic   ='Y' "
            strQuery += " AND Testresult.Pt_No         = Patient.Pt_No "
            ' The (+) makes Prodescription an Oracle outer join, so a result whose TSC_PDCODESUB
            ' has no description row is still returned with a null Pdc_Desc. The patient and bill
            ' joins stay inner and drop unmatched results.
            strQuery += " AND Testresult.TSC_PDCODESUB = Prodescription.Pd_Code(+) "
            strQuery += " AND Testresult.TSD_ENTDATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += " AND Testresult.Bmc_Slno=Billmast.Bmc_Slno "
            strQuery += " AND Billmast.Do_Code='" & DoCode.Trim.Replace("'", "''") & "' "
            strQuery += " AND testresult.TSC_MHCODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "

            cmd.CommandText = strQuery

            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists today's VIP and VVIP patients for the doctor in the session's hospital. It combines
    ''' outpatient visits (VISITMAST joined to VISITDETL, tagged 'OP') with inpatient admissions
    ''' (IPADMISS, tagged 'IP'). DISTINCT works within each branch, so several visit detail rows for
    ''' one patient collapse to one row. UNION ALL keeps a patient who both visited and was admitted
    ''' as two rows, one OP and one IP.
    ''' </summary>
    Public Function GetVIPPatientDetails(ByVal DoCode As String) As DataTable
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += "SELECT * "
            strQuery += "FROM "
            ' TRUNC drops the time, so DISTINCT compares by date rather than by visit time. Both
            ' branches take only today, so every DATES value is equal and the final ORDER BY
            ' leaves the row order unspecified.
            strQuery += "  ( SELECT DISTINCT TRUNC(VISITMAST.VSD_DATE) DATES, "
            strQuery += "    VISITMAST.PT_NO, "
            strQuery += "    PATIENT.PTC_PTNAME, "
            ' DECODE maps VI to VIP and VV to VVIP. The IN filter admits only those two codes, so
            ' PATIENTTYPE is never null here.
            strQuery += "    DECODE(PTC_PTTYPE,'VI','VIP','VV','VVIP') PATIENTTYPE, "
            strQuery += "    'OP' IPOP "
            strQuery += "  FROM VISITMAST, "
            strQuery += "    VISITDETL, "
            strQuery += "    PATIENT "
            strQuery += "  WHERE VISITMAST.PT_NO   =PATIENT.PT_NO "
            strQuery += "  AND PATIENT.PTC_PTTYPE IN ('VI','VV') "
            strQuery += "  AND VISITMAST.VSD_DATE between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            strQuery += "  AND VISITMAST.VSC_SLNO  =VISITDETL.VSC_SLNO "
            ' For outpatients the doctor is matched on VISITDETL and the hospital on VISITMAST;
            ' the inpatient branch uses IPADMISS for both.
            strQuery += "  AND VISITDETL.DO_CODE   ='" + DoCode.Trim.Replace("'", "''") + "' "
            strQuery += "  AND visitmast.MH_CODE  ='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strQuery += "  UNION ALL "
            strQuery += "  SELECT DISTINCT TRUNC(IPADMISS.IPD_DATE) DATES, "
            strQuery += "    IPADMISS.PT_NO, "
            strQuery += "    PATIENT.PTC_PTNAME, "
            strQuery += "    DECODE(PTC_PTTYPE,'VI','VIP','VV','VVIP') PATIENTTYPE, "
            strQuery += "    'IP' IPOP "
            strQuery += "  FROM IPADMISS, "
            strQuery += "    PATIENT "
            strQuery += "  WHERE IPADMISS.PT_NO    = PATIENT.PT_NO "
            strQuery += "  AND PATIENT.PTC_PTTYPE IN ('VI','VV') "
            strQuery += "  AND IPADMISS.IPD_DATE  between trunc(SYSDATE) and to_date(to_char(sysdate,'dd/MM/yyyy') || ' 23:59:59','dd/MM/yyyy hh24:mi:ss') "
            strQuery += "  AND IPADMISS.DO_CODE    ='" + DoCode.Trim.Replace("'", "''") + "' "
            strQuery += "  AND ipadmiss.IPC_MHCODE    ='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "
            strQuery += "  ) "
            strQuery += "ORDER BY DATES DESC"

            cmd.CommandText = strQuery

            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns doctor details with department, speciality and salutation
    ''' </summary>
    ''' <param name="DoCode">DoCode blank get all the Doctors</param>
    ''' <param name="DocName">DoctorName blank get all the Doctors</param>
    ''' <returns>Datatable of Doctors info</returns>
    Public Function GetDoctorInfoList(Optional ByVal DoCode As String = "", Optional ByVal DocName As String = "") As DataTable
        ' Doctor, speciality and department are inner joins, while salutation is an Oracle outer
        ' join. A doctor with no matching SA_CODE therefore still appears, with nvl defaulting
        ' SalutAlias to 'Dr'. With both filters blank, every doctor that has a speciality and
        ' department is returned, unordered and with no hospital restriction.
        Dim Appset As New AppSettings
        Dim oDataTable As New DataTable
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strQuery As String = ""

        Try
            conn.ConnectionString = Appset.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            strQuery += " SELECT doctor.Do_Code, "
            strQuery += "   doctor.Doc_Name, "
            strQuery += "   Department.Dpc_Desc, Department.Dp_Code,Speciality.Sp_Code,nvl(salutation.SAC_ALIAS,'Dr') SalutAlias "
            strQuery += " FROM doctor, "
            strQuery += "   speciality, "
            strQuery += "   department,salutation "
            strQuery += " WHERE Doctor.Sp_Code   = Speciality.Sp_Code "
            strQuery += " AND Speciality.Dp_Code = Department.Dp_Code "
            strQuery += " and Doctor.SA_CODE = salutation.SA_CODE(+) "
            ' DoCode is uppercased and trimmed for an exact match, so " d01 " finds D01. Passing
            ' Nothing instead of the default blank throws here, inside Try, and the method returns
            ' Nothing.
            If DoCode.Trim.Length > 0 Then
                strQuery += " AND doctor.Do_Code ='" + DoCode.ToUpper.Trim.Replace("'", "''") + "' "
            End If
            ' DocName is uppercased, trimmed and wrapped in % wildcards for a substring match.
            ' When both filters are given they combine with AND, so a row must satisfy both.
            If DocName.Trim.Length > 0 Then
                strQuery += " AND doctor.Doc_Name LIKE '%" + DocName.ToUpper.Trim.Replace("'", "''") + "%' "
            End If
            cmd.CommandText = strQuery
            Using Reader = cmd.ExecuteReader
                oDataTable.Load(Reader)
            End Using
            Return oDataTable
        Catch ex As Exception
            Appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            conn.Dispose()
            cmd.Dispose()
        End Try

    End Function
#End Region


End Class
