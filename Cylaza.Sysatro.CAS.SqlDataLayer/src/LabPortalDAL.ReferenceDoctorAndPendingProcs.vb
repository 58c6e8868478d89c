' Provides the lab portal's reference doctor insert, pending procedure request lists, saved
' procedure lines, patient details, request cancellation and default billing doctor lookup. Each
' method opens its own OLE DB connection from AppSettings, runs its SQL with positional ? markers,
' and disposes the command and connection in Finally, so no state is shared between calls. The two
' writes run inside a transaction and rethrow wrapped exceptions. The reads log the error and
' return Nothing, or an empty string for the default doctor. Logging and the session-based
' defaults read HttpContext.Current, so these methods expect to run inside a web request.
Imports System.Data.SqlClient
Imports System.Web
Imports System.Web.HttpContext
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class LabPortalDAL


    ''' <summary>
    ''' Inserts one REFDOCTOR row under a code from CDBF.GetMasterMaxNo and returns a one-row table
    ''' of DO_CODE and DOC_NAME. The returned DO_CODE is RetNo as generated and DOC_NAME is the
    ''' caller's original text, while the inserted values are trimmed and upper-cased.
    ''' </summary>
    Public Function SaveReferenceDoctor(ByVal _refDoctorDto As ReferenceDoctorDto) As DataTable
        Dim trSave As OleDb.OleDbTransaction
        Dim dt As DataTable
        Dim dr As DataRow
        Dim appSettings As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim CDBF As New ClassDbFunctions

        Dim RetNo As String = ""
        Dim inserStatementSb As String = ""
        Dim retval As Integer = 0

        dt = New DataTable

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            trSave = dbCon.BeginTransaction()
            dbCommand.Transaction = trSave

            With _refDoctorDto

                ' Insert Statement constructions
                RetNo = CDBF.GetMasterMaxNo(.DOC_NAME.Trim().ToUpper, "REFDOCTOR", "DO_CODE", 4)
                inserStatementSb = " Insert Into REFDOCTOR (DO_CODE,DOC_NAME,DOC_ALIAS,DOC_QUAL,RH_CODE,"
                inserStatementSb += " DOC_MOBILE,DOC_EMAIL,DOC_STATUS,US_CODE) Values "
                inserStatementSb += " ( ?,?,?, "
                ' DOC_STATUS is written as the literal 'Y', so nine columns take only eight
                ' markers.
                inserStatementSb += " ? ,?,?,?,'Y',?   ) "

                dbCommand.CommandText = inserStatementSb
                ' OLE DB binds these by position, so they must stay in the column-list order:
                ' code, name, alias, qualification, RH code, mobile, email, user.
                dbCommand.Parameters.AddWithValue("?", RetNo.Trim().ToUpper)
                dbCommand.Parameters.AddWithValue("?", .DOC_NAME.Trim().ToUpper)
                ' Alias, qualification, RH code and email are trimmed without a null check, so a
                ' null in any of them throws here and the insert is rolled back. Only mobile and
                ' user code fall back to "".
                dbCommand.Parameters.AddWithValue("?", .DOC_ALIAS.Trim().ToUpper)
                dbCommand.Parameters.AddWithValue("?", .DOC_QUAL.Trim().ToUpper())
                dbCommand.Parameters.AddWithValue("?", .RH_CODE.Trim().ToUpper)
                ' The mobile number is stored as given, without trimming or upper-casing.
                dbCommand.Parameters.AddWithValue("?", If(.DOC_MOBILE, ""))
                dbCommand.Parameters.AddWithValue("?", .DOC_EMAIL.Trim().ToUpper())
                dbCommand.Parameters.AddWithValue("?", If(.US_CODE, ""))
                retval = dbCommand.ExecuteNonQuery()

                ' The result gets its columns only when exactly one row was inserted. Otherwise
                ' the transaction still commits and the caller receives a table with no columns or
                ' rows.
                If retval = 1 Then
                    dt.Columns.Add("DO_CODE")
                    dt.Columns.Add("DOC_NAME")
                    dr = dt.NewRow()
                    dr("DO_CODE") = RetNo.ToString()
                    dr("DOC_NAME") = .DOC_NAME.ToString()
                    dt.Rows.Add(dr)
                    dt.AcceptChanges()
                End If

            End With

            trSave.Commit()

            dbCon.Close()

            Return dt

        Catch ex As Exception

            If trSave IsNot Nothing Then trSave.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Oracle constraint names in the message choose the error text, checked in this order.
            ' For the name and alias constraints the caller receives the constraint name itself as
            ' the message, and any other failure becomes "Failed to Save Data.".
            If ex.Message.Contains("PR_REFDOCTOR") Then
                Throw New Exception("Unique Key Violation Found.", ex)
            ElseIf ex.Message.Contains("RFD_DOCNAME") Then
                Throw New Exception("RFD_DOCNAME", ex)
            ElseIf ex.Message.Contains("RFD_DOCALIAS") Then
                Throw New Exception("RFD_DOCALIAS", ex)
            Else
                Throw New Exception("Failed to Save Data.", ex)
            End If

        Finally

            dbCommand.Dispose()
            dbCon.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns uncancelled outpatient procedure requests with patient, doctor and outlet details.
    ''' The caller's filter text is appended as is after the fixed conditions, so it must begin with
    ''' its own " and ...". Any failure, including a null filter, returns Nothing, while no matches
    ''' returns an empty table.
    ''' </summary>
    Public Function LP_PendingProc(ByVal _sFilter As String) As DataTable


        Dim sSql As String = ""
        Dim rsData As DataTable
        Dim appSettings As New AppSettings
        Dim CDBF As New ClassDbFunctions
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbCon As New OleDb.OleDbConnection

        rsData = New DataTable

        Try

            ' A trailing " AND" left by a caller's filter builder is cut off. For example, " and
            ' PT_NO='7' AND" becomes " and PT_NO='7'". An empty filter leaves only the fixed
            ' conditions.
            If Right(_sFilter.ToUpper, 4) = " AND" Then
                _sFilter = _sFilter.Substring(0, _sFilter.Length - 4)
            End If

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            ' Dates come back as dd/mm/yyyy text, ptc_type is always 'OP', and a null priority
            ' reads as 'L'.
            sSql = " select patprocdreqmst.PT_NO, to_char(patprocdreqmst.pRD_DATE,'dd/mm/yyyy') PRD_DATE, INITCAP(OUTLET.OUC_DESC)OUC_DESC ,   "
            sSql += "  patprocdreqmst.pR_SLNO pR_SLNO,initcap(patient.PTC_PTNAME) PTC_PTNAME,   "
            sSql += "   nvl(PRC_PRIORITY,'L')PRC_PRIORITY,'OP' ptc_type,   "
            ' The doctor's salutation alias comes from a scalar subquery and is prefixed to the
            ' name before INITCAP.
            sSql += "  initcap ((select sac_alias from salutation where  "
            sSql += "  salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME, "
            ' A null ordered date falls back to the request date and is formatted with a
            ' twelve-hour clock and AM/PM.
            sSql += " DOCTOR.DO_CODE ,to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE,   "
            ' The outlets column looks up the outlet for LB_CODE, separately from OUC_DESC, which
            ' comes from the joined outlet for OU_CODE.
            sSql += "  SALUTATION.SAC_ALIAS   ,(select INITCAP(OUTLET.OUC_DESC)  from outlet where OUTLET.OU_CODE (+)=PATPROCDREQMST.LB_CODE )outlets ,upper(patient.PTC_REFCLINICPTNO) REFCLINIC_PTNO  "
            sSql += "  FROM patprocdreqmst,patient,doctor,OUTLET,salutation   WHERE    "
            sSql += " patprocdreqmst.PT_NO = patient.PT_NO and  doctor.do_code = patprocdreqmst.do_code   "
            ' The doctor and patient salutation joins are inner joins, so requests whose doctor or
            ' patient salutation has no match are left out. Only the outlet is optional.
            sSql += " and OUTLET.OU_CODE (+)= patprocdreqmst.ou_CODE and PATIENT.SA_CODE = SALUTATION.SA_CODE  "
            sSql += " and  nvl(PRC_CANCEL,'N')='N' "
            sSql += _sFilter
            dbCommand.CommandText = sSql
            Using dRead As OleDb.OleDbDataReader = dbCommand.ExecuteReader
                rsData.Load(dRead)
            End Using
            dbCon.Close()

            Return rsData

        Catch AApBal As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & AApBal.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, AApBal, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the detail lines of one procedure request, filtered by request serial, by the
    ''' hospital code on the procedure view and by the request's RH code.
    ''' </summary>
    Public Function GetSaved_procedures(ByVal prslno As String, ByVal mhcode As String, ByVal rhcode As String) As DataTable


        Dim sSql As String = ""
        Dim rsData As DataTable
        Dim appSettings As New AppSettings
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbCon As New OleDb.OleDbConnection
        Dim CDBF As New ClassDbFunctions

        rsData = New DataTable

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            ' Slno is Rownum and Itemslno is Rownum+1, so the first row fetched gets 1 and 2 and
            ' the third gets 3 and 4. Both follow fetch order because the query has no ORDER BY.
            sSql = " Select Rownum Slno, V.Pd_Code  Procedurecode, "
            sSql += "V.Pdc_Desc  Procedure,Nvl(D.Prn_Qty,0) Units, "
            sSql += " Nvl(V.Pdn_Rate,0)Pdn_Rate,(P.Prd_Date) Prd_Date,  "
            sSql += "  (Rownum+1) Itemslno,P.Pr_Slno  Promastslno, "
            ' The reference doctor and package columns come from outer joins, so they are null
            ' when the request has neither.
            sSql += " P.Pt_No, P.Do_Code, Dc.Doc_Name, D.Pd_Code,RF.DO_CODE RefDocCode,RF.DOC_NAME RefDocName,PM.PK_CODE,PM.PKC_DESC  "
            sSql += " From Patprocdreqmst P ,Patprocdreqdet D ,Vw_Prodescription V,Doctor Dc  ,RefDoctor Rf ,packagemaster PM    "
            sSql += "  Where Nvl( P.Prc_Cancel,'N')='N'   "
            ' The master join is marked outer, but the later P.Pr_Slno = ? test still requires a
            ' matching master row.
            sSql += " and D.Pr_Slno =P.Pr_Slno(+)  and  V.Pd_Code =D.Pd_Code   "
            sSql += "  and Dc.Do_Code =P.Do_Code   and P.pk_code=PM.pk_code(+)   "
            ' Only procedures whose status is 'Y' and lines whose Pac_Mark is not set (null counts
            ' as 'N') are listed.
            sSql += "  And V.Pdc_Status ='Y' And Nvl(D.Pac_Mark,'N')='N' And  P.Pr_Slno = ?  "
            sSql += "And V.Mh_Code =?  "
            sSql += "And P.PRC_RHCODE =? and P.PRC_RFDOCODE = RF.DO_CODE(+)  "

            dbCommand.CommandText = sSql
            ' The markers run serial, hospital, RH code. A null argument binds "", which Oracle
            ' compares as null, so nothing matches and an empty table is returned.
            dbCommand.Parameters.AddWithValue("?", If(prslno, ""))
            dbCommand.Parameters.AddWithValue("?", If(mhcode, ""))
            dbCommand.Parameters.AddWithValue("?", If(rhcode, ""))
            Using dRead As OleDb.OleDbDataReader = dbCommand.ExecuteReader
                rsData.Load(dRead)
            End Using
            dbCon.Close()

            Return rsData

        Catch AApBal As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & AApBal.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, AApBal, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one patient's demographics, type and doctor names. The hospital code defaults to the
    ''' session value "HoCode" when the argument is empty or missing.
    ''' </summary>
    Public Function Load_Patientinfo(ByVal ptno As String, Optional ByVal mhcode As String = "") As DataTable
        Dim sssiql As String = ""
        Dim rsData As DataTable
        Dim appSettings As New AppSettings
        Dim dbCommand As New OleDb.OleDbCommand
        Dim dbCon As New OleDb.OleDbConnection
        Dim CDBF As New ClassDbFunctions

        rsData = New DataTable

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            sssiql = "Select Patient.Ptc_Ptname, "
            sssiql += "Patient.Cu_Code, "
            sssiql += "Patient.Sa_Code, "
            sssiql += "Patient.Ptc_Loadd1, "
            sssiql += "Patient.Ptc_Loadd2, "
            sssiql += "Nvl(Patient.Ptc_Loadd3,'') Ptc_Loadd3, "
            sssiql += "Nvl(Patient.Ptc_Loadd4,'') Ptc_Loadd4, "
            sssiql += "Patient.Ptc_Mobile, "
            sssiql += "Patient.Ptn_Yearage, "
            sssiql += "Patient.Ptn_Monthage, "
            sssiql += "Patient.Ptn_Dayage, "
            sssiql += "Patient.Ptc_Sex, "
            ' Date of birth comes back as dd/MM/yyyy text, where Oracle reads MM as the month.
            sssiql += "to_char(Patient.ptd_dob,'dd/MM/yyyy') ptd_dob , "
            sssiql += "Patient.Ptc_Nationality, "
            sssiql += "Patient.Ptc_Type, "
            sssiql += "Salutation.Sac_Alias, "
            sssiql += "Pattype.Ptc_Desc, "
            sssiql += "Doctor.Doc_Name, "
            ' Multidocname is the name of the patient's Ptc_Ladocode doctor, but only when that
            ' doctor has an active Doctor_Multi row for the hospital. Otherwise it is empty. If
            ' more than one such row exists, Oracle raises an error for the scalar subquery, and
            ' the method returns Nothing.
            sssiql += "Nvl((Select Doctor.Doc_Name From Patient,Doctor_Multi,Doctor "
            sssiql += "Where Patient.Ptc_Ladocode = Doctor.Do_Code "
            sssiql += "And Doctor.Do_Code = Doctor_Multi.Do_Code "
            sssiql += "And Doctor_Multi.Doc_Status = 'Y' "
            sssiql += "And Doctor_Multi.Mh_Code = ? "
            sssiql += "And Patient.Pt_No = ?),'') Multidocname, "
            ' These subqueries are not tied to the outer patient row. They select the patient
            ' again by Pt_No, so the patient number is bound three times in all.
            sssiql += "Nvl((Select Patient.Ptc_Ladocode From Patient,Doctor_Multi,Doctor "
            sssiql += "Where Patient.Ptc_Ladocode = Doctor_Multi.Do_Code "
            sssiql += "And Doctor.Do_Code = Doctor_Multi.Do_Code "
            sssiql += "And Doctor_Multi.Doc_Status = 'Y' "
            sssiql += "And Doctor_Multi.Mh_Code = ? "
            sssiql += "And Patient.Pt_No = ?),'') Multidocode, "
            sssiql += "patient.ptc_email "
            sssiql += "From Patient,Salutation,Pattype,Doctor "
            ' The outer joins keep the patient even without a salutation, patient type or doctor.
            ' Pattype joins only rows whose status is 'Y'.
            sssiql += " Where Salutation.Sa_Code(+) = Patient.Sa_Code "
            sssiql += "And Pattype.Pt_Code(+) = Patient.Pt_Code "
            sssiql += "And Pattype.Ptc_Status(+) = 'Y' "
            sssiql += "And Doctor.Do_Code (+) = Patient.Ptc_Ladocode "
            sssiql += "And Patient.Pt_No = ? "

            dbCommand.CommandText = sssiql
            ' Five markers are bound in SQL order: hospital, patient, hospital, patient, patient.
            ' A missing session key converts to "".
            dbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(mhcode), Convert.ToString(Current.Session("HoCode")), mhcode))
            dbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            dbCommand.Parameters.AddWithValue("?", If(String.IsNullOrEmpty(mhcode), Convert.ToString(Current.Session("HoCode")), mhcode))
            dbCommand.Parameters.AddWithValue("?", If(ptno, ""))
            dbCommand.Parameters.AddWithValue("?", If(ptno, ""))

            Using dRead As OleDb.OleDbDataReader = dbCommand.ExecuteReader
                rsData.Load(dRead)
            End Using
            dbCon.Close()

            Return rsData

        Catch Ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbCon.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Cancels a request by setting PRC_CANCEL to 'Y' rather than deleting it. The pending-request
    ''' queries in this class then drop it through their nvl(PRC_CANCEL,'N')='N' test.
    ''' </summary>
    Public Sub CancelBill(ByVal PR_Slno As String)
        Dim appSettings As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim CDBF As New ClassDbFunctions

        Dim trSave As OleDb.OleDbTransaction

        Dim iSaveCount As Integer = 0
        Dim sSql As String = ""

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            trSave = dbCon.BeginTransaction()
            dbCommand.Transaction = trSave

            sSql = " Update  Patprocdreqmst "
            sSql += " Set PRC_CANCEL='Y'    "
            sSql += "WHERE  Pr_Slno = ?    "

            dbCommand.CommandText = sSql
            dbCommand.Parameters.AddWithValue("?", If(PR_Slno, ""))
            ' A serial that matches no row raises no error, and the empty transaction still
            ' commits.
            dbCommand.ExecuteNonQuery()

            trSave.Commit()
            dbCon.Close()


        Catch ex As Exception

            If trSave IsNot Nothing Then trSave.Rollback()
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to Delete Bill.", ex)

        Finally

            dbCommand.Dispose()
            dbCon.Dispose()

        End Try

    End Sub


    ''' <summary>
    ''' Reads the default billing doctor code of the hospital held in the session key "HoCode".
    ''' </summary>
    Public Function FillDefaultDoctor() As String

        Dim appSettings As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim CDBF As New ClassDbFunctions
        Dim defdoccode As String
        Dim sSql As String = ""
        Dim RetVal As String

        defdoccode = ""

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            sSql = " select MHC_BILL_DEFDOCODE "
            sSql += " from multihospital   "
            sSql += " WHERE  MH_CODE = ? "

            dbCommand.CommandText = sSql
            dbCommand.Parameters.AddWithValue("?", Convert.ToString(Current.Session("HoCode")))

            ' CStr throws on a null column value, and the catch then returns the initial empty
            ' string.
            defdoccode = CStr(dbCommand.ExecuteScalar)

            dbCon.Close()
            RetVal = defdoccode

            Return RetVal

        Catch ex As Exception

            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            RetVal = defdoccode
            Return RetVal

        Finally
            dbCommand.Dispose()
            dbCon.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Lists uncancelled procedure requests for one hospital and RH code whose request date falls
    ''' in the given range, optionally narrowed by patient, name, mobile, reference clinic number,
    ''' sample number or rejection state. It returns Nothing on any error, including a null optional
    ''' argument, which fails at its Trim check.
    ''' </summary>
    Public Function GetPendingProcedureRequestsForSampleGeneration(ByVal Rh_code As String, ByVal Mh_code As String, ByVal dFromDate As Date, ByVal dToDate As Date, _
                                                            Optional ByVal PatientNo As String = "", Optional ByVal PatientName As String = "", Optional ByVal MobileNo As String = "", Optional ByVal RefClinicMRNNo As String = "", Optional ByVal sSmcSlno As String = "", Optional sRejected As String = "") As DataTable


        Dim sSql As String = ""
        Dim rsData As DataTable
        Dim appSettings As New AppSettings
        Dim dbCon As New OleDb.OleDbConnection
        Dim dbCommand As New OleDb.OleDbCommand
        Dim CDBF As New ClassDbFunctions


        rsData = New DataTable

        Try

            dbCon.ConnectionString = appSettings.GetConnectionString()
            dbCon.Open()
            dbCommand.Connection = dbCon

            sSql = " select patprocdreqmst.PT_NO, patprocdreqmst.pRD_DATE,   "
            sSql += "  INITCAP(OUTLET.OUC_DESC)OUC_DESC ,     patprocdreqmst.pR_SLNO pR_SLNO,   "
            ' PtName is the patient's salutation alias, a dot, then the name. If the subquery
            ' finds no alias, Oracle's || treats the null as empty, so only the name remains.
            sSql += "  (SELECT NVL(SALUTATION.SAC_ALIAS,'')||'.'  FROM SALUTATION  WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE)||patient.PTC_PTNAME  PtName,     "
            sSql += "  nvl(PRC_PRIORITY,'L')PRC_PRIORITY,'OP' ptc_type,     initcap ((select sac_alias from salutation    "
            sSql += "  where salutation.sa_code  = doctor.sa_code) || ' ' || doctor.DOC_NAME ) DOC_NAME,  DOCTOR.DO_CODE ,  "
            sSql += "  to_char(nvl(PRD_ORDERED_DATE,patprocdreqmst.pRD_DATE),'dd/mm/yyyy hh:mi:ss AM') PRD_ORDERED_DATE,PATIENT.PTC_MOBILE, "
            ' SampleCount counts joined LPTestStatus rows that have a sample number, and
            ' ActualCount counts all joined rows. For example, three test lines of which two have
            ' SMC_SLNO give 2 and 3.
            sSql += "  Upper(PATIENT.PTC_REFCLINICPTNO) REFCLINICPTNO ,  (select  Count( LPTestStatus.SMC_SLNO )  from Patprocdreqdet, LPTestStatus  "
            sSql += "  where Patprocdreqdet.Pr_Slno =  patprocdreqmst.Pr_Slno and Patprocdreqdet.PRN_ITEMSLNO=LPTestStatus.PRN_ITEMSLNO "
            sSql += "  AND Patprocdreqdet.pr_slno = LPTestStatus.pr_slno  )  SampleCount,  "
            sSql += "  (select  Count( patprocdreqmst.Pr_Slno ) from Patprocdreqdet, LPTestStatus   where Patprocdreqdet.Pr_Slno =  patprocdreqmst.Pr_Slno "
            sSql += "   AND Patprocdreqdet.pr_slno = LPTestStatus.pr_slno  and Patprocdreqdet.PRN_ITEMSLNO=LPTestStatus.PRN_ITEMSLNO   )  ActualCount"
            sSql += "  FROM patprocdreqmst,patient,doctor,OUTLET,salutation   WHERE    "
            sSql += "  patprocdreqmst.PT_NO = patient.PT_NO and  doctor.do_code = patprocdreqmst.do_code   "
            sSql += "  and OUTLET.OU_CODE (+)= patprocdreqmst.ou_CODE and PATIENT.SA_CODE = SALUTATION.SA_CODE  "

            ' Parameters are added right after their markers, so the bound order follows the SQL:
            ' hospital, RH code, then the optional sample number.
            sSql = sSql & "  and nvl(PRC_CANCEL,'N')='N' and  patprocdreqmst.PRC_MHCODE =? and  patprocdreqmst.PRC_RHCODE =? "
            dbCommand.Parameters.AddWithValue("?", If(Mh_code, ""))
            dbCommand.Parameters.AddWithValue("?", If(Rh_code, ""))

            ' The patient number must match exactly. Name, mobile and reference clinic number
            ' match as upper-cased substrings, so % or _ typed by the user act as LIKE wildcards.
            ' These values are inlined with apostrophes doubled and add no markers.
            If PatientNo.Trim.Length <> 0 Then
                sSql = sSql & "                 AND  patient.PT_NO='" & PatientNo.Replace("'", "''") & "'  "
            End If

            ' The length test uses the trimmed value, so a blank-only argument adds no filter. A
            ' non-blank value is inlined untrimmed.
            If PatientName.Trim.Length > 0 Then
                sSql = sSql & "  AND UPPER(patient.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"
            End If

            If MobileNo.Trim.Length > 0 Then
                sSql = sSql & "  AND NVL(UPPER(patient.PTC_MOBILE),UPPER(patient.PTC_MOBILE)) LIKE '%" & MobileNo.ToUpper.Replace("'", "''") & "%'"
            End If

            If RefClinicMRNNo.Trim.Length > 0 Then
                sSql = sSql & "  AND UPPER(patient.PTC_REFCLINICPTNO) LIKE '%" & RefClinicMRNNo.ToUpper.Replace("'", "''") & "%'"
            End If

            If sSmcSlno.Trim.Length > 0 Then
                ' This is the only optional filter that is bound as a parameter. Its marker comes
                ' after the hospital and RH markers and before none, so adding it last keeps the
                ' order right.
                sSql = sSql & "   AND patprocdreqmst.pr_slno in (select pr_slno from  LPTestStatus where SMC_SLNO=?) "
                dbCommand.Parameters.AddWithValue("?", sSmcSlno)
            End If

            ' With "Y", only requests that have a rejected sample (SMC_ACCEPTED 'J') not yet
            ' regenerated are listed. Null SMC_REGENERATED counts as not regenerated.
            If sRejected = "Y" Then
                sSql += "   AND patprocdreqmst.pr_slno in (select pr_slno from  LPSAMPLECOLLECTION where nvl(SMC_ACCEPTED,'N')='J' and nvl(SMC_REGENERATED,'N')='N') "
            End If

            ' Only the date parts are used, widened to 00:00:00 and 23:59:59, so the same day for
            ' both bounds covers that whole day. The invariant culture keeps the dd/MM/yyyy text
            ' matching the TO_DATE mask whatever the server culture.
            sSql = sSql & "  and patprocdreqmst.PRD_DATE between TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss')  And TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  'dd/MM/yyyy hh24:mi:ss')  "


            dbCommand.CommandText = sSql
            Using dRead As OleDb.OleDbDataReader = dbCommand.ExecuteReader
                rsData.Load(dRead)
            End Using
            dbCon.Close()

            Return rsData

        Catch AApBal As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & AApBal.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, AApBal, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbCon.Dispose()
        End Try

    End Function

End Class
