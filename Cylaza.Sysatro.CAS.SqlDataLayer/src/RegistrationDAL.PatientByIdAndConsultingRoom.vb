' Reads outpatient registration data from an Oracle database through OLE DB and returns each
' result as a DataTable loaded from a data reader. GetPatientById first reads a payroll flag for
' the hospital code held in the web session, then builds one wide patient query whose select list
' and join filters change with its optional arguments. GetServiceWisePatient searches patients by
' service number, GetDoctorsConsultingRoom lists scheduled consulting rooms for a date, and
' GetOpDocCategory reads discount codes for a scheme and doctor. Each method opens and disposes
' its own connection and shares no state with the others. Because OLE DB binds "?" markers by
' position, each method adds its parameters in the same order as the markers appear in the final
' SQL text.
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Math
Imports System.Web
Imports Cylaza.Sysatro.CAS.SqlDataLayer.ClsCommonServiceDAL
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns the registration row for PatientId with lookup descriptions, address parts, receipt
    ''' amounts and optional visit details. A non-empty vscslno adds four visit columns, rpcslno
    ''' picks a given receipt instead of the patient's own, and a non-empty mode drops the
    ''' active-customer filter. Parameters are bound in this order: four copies of vscslno if it is
    ''' given, then rpcslno if it is given, then PatientId.
    ''' </summary>
    Public Function GetPatientById(ByVal PatientId As String, Optional ByVal type As String = "", Optional ByVal IPNO As String = "", Optional ByVal rpcslno As String = "", Optional ByVal mode As String = "", Optional ByVal vscslno As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oCon As New OleDbConnection()
        Dim sSQL As String = ""
        ' Starts at "N" and is replaced below by the payroll flag, which decides whether the
        ' employee-name subquery goes into the select list.
        Dim HlEmpFlag As String = "N"
        Dim dt As New DataTable

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            ' NVL turns a null OPC_PAYROLL into "N". If no row matches the hospital, ExecuteScalar
            ' returns Nothing, the comparison with "Y" below is false, and the empty EmpName
            ' branch is taken.
            sSQL = " select nvl(OPC_PAYROLL,'N') OPC_PAYROLL from vw_opparam where  MH_CODE=?"
            ' The hospital code comes from the session key "HoCode". Convert.ToString turns a
            ' missing session value into an empty string.
            oCmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
            oCmd.CommandText = sSQL
            HlEmpFlag = oCmd.ExecuteScalar()
            ' The same command object is reused for the patient query, so this parameter must be
            ' removed. Otherwise it would be bound to the first "?" of the next statement.
            oCmd.Parameters.Clear()

            ' The select list is assembled fragment by fragment, and each fragment ends in a
            ' comma. The EmpName item appended after the visit block has no comma, so it closes
            ' the list before FROM.
            sSQL = " SELECT E.HO_CODE PT_MH_CODE, "
            sSQL = sSQL & "       A.SA_CODE SalutationCode, "
            sSQL = sSQL & "       ptc_guardian, "
            sSQL = sSQL & "       ptc_mothername, "
            sSQL = sSQL & "       ptc_fathername, "
            sSQL = sSQL & "       A.st_code, "
            sSQL = sSQL & "       st.ST_DESC, "
            sSQL = sSQL & "       A.FIRSTNAME, "
            sSQL = sSQL & "       A.MIDDLENAME PtMiddleName, "
            sSQL = sSQL & "       A.LASTNAME PtLastName, "
            sSQL = sSQL & "       A.PT_NO PT_NO, "
            sSQL = sSQL & "       A.PTC_MRDSERNO,"
            sSQL = sSQL & "       A.PTD_DATE PTD_DATE, "
            sSQL = sSQL & "       A.PTC_MRDSERNO,"
            sSQL = sSQL & "       B.SAC_ALIAS PTC_TITLE, "
            sSQL = sSQL & "       A.PTC_PTNAME PTC_PTNAME, "
            sSQL = sSQL & "       A.PTC_TYPE, "
            sSQL = sSQL & "       A.PTC_SEX PTC_SEX, "
            sSQL = sSQL & "       A.PTD_DOB PTD_DOB, "
            sSQL = sSQL & "       NVL (A.PTN_DAYAGE, 0) PTN_DAYAGE, "
            ' Builds a readable age from its three parts and skips any part that is zero or null.
            ' For 5 years, 0 months and 3 days it yields "5Y 3D " with a trailing space; an
            ' all-zero age gives null, because Oracle treats '' as null.
            sSQL = sSQL & "          DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
            sSQL = sSQL & "       || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
            sSQL = sSQL & "       || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D ') "
            sSQL = sSQL & "          AS PtAge, "
            sSQL = sSQL & "       NVL (A.PTN_MONTHAGE, 0) PTN_MONTHAGE, "
            sSQL = sSQL & "       NVL (A.PTN_YEARAGE, 0) PTN_YEARAGE, "
            sSQL = sSQL & "       A.PTC_SERVNO PTC_SERVNO, "
            sSQL = sSQL & "       A.PTC_LOADD1 PTC_LOADD1, "
            sSQL = sSQL & "       A.PTC_LOADD2 PTC_LOADD2, "
            sSQL = sSQL & "       A.PTC_LOADD3 PTC_LOADD3, "
            sSQL = sSQL & "       A.PTC_LOADD4 PTC_LOADD4, "
            sSQL = sSQL & "       A.PTC_LOPIN PTC_LOPIN, "
            sSQL = sSQL & "       A.PTC_PRADD1 PTC_PRADD1, "
            sSQL = sSQL & "       A.PTC_PRADD2 PTC_PRADD2, "
            sSQL = sSQL & "       A.PTC_PRADD3 PTC_PRADD3, "
            sSQL = sSQL & "       A.PTC_PRADD4 PTC_PRADD4, "
            sSQL = sSQL & "       A.PTC_PRPIN PRPIN, "
            sSQL = sSQL & "       A.PTC_KINCONTACTNO, "
            sSQL = sSQL & "       A.PTC_FAX FAX, "
            sSQL = sSQL & "       A.NC_CODE NATIONALCODE, "
            sSQL = sSQL & "       A.OR_CODE ORGANISATIONCODE, "
            sSQL = sSQL & "       A.PTC_PRPHONE PRPHONE, "
            sSQL = sSQL & "       A.RL_CODE RELIGIONCODE, "
            sSQL = sSQL & "       A.RG_CODE REGIONCODE, "
            sSQL = sSQL & "       A.BG_CODE BLOODGROUPCODE, "
            sSQL = sSQL & "       L.BGC_NAME BLOODGROUP, "
            ' Appends the Rh sign to the group name: type "P" adds "+", "N" adds "-" and any other
            ' value adds nothing. For example, group "B" with "P" shows "B +".
            sSQL = sSQL & "       L.BGC_NAME|| ' '|| DECODE (L.BGC_RHTYPE,'P', '+',(DECODE (L.BGC_RHTYPE, 'N', '-', ''))) BLGROUP, "
            sSQL = sSQL & "       L.BGC_RHTYPE BGTYPE, "
            sSQL = sSQL & "       A.PTC_FOREIGNER FOREIGNER, "
            sSQL = sSQL & "       A.CT_CODE CT_CODE, "
            sSQL = sSQL & "       A.PTC_LOPHONE PTC_LOPHONE, "
            sSQL = sSQL & "       A.PTC_MOBILE PTC_MOBILE, "
            sSQL = sSQL & "       A.PTC_EMAIL PTC_EMAIL, "
            sSQL = sSQL & "       C.RGC_DESC REGION, "
            sSQL = sSQL & "       D.RLC_DESC RELIGION, "
            sSQL = sSQL & "       A.PTD_RENW PTD_RENW, "
            sSQL = sSQL & "       A.PTD_OLDRNW PTD_OLDRNW, "
            sSQL = sSQL & "       F.USC_NAME UserName, "
            sSQL = sSQL & "       A.PTD_EDDATE PTD_EDDATE, "
            sSQL = sSQL & "       A.PTC_INSURANCE PTC_INSURANCE, "
            sSQL = sSQL & "       A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY, "
            sSQL = sSQL & "       A.PTC_FOREIGNER PTC_FOREIGNER, "
            sSQL = sSQL & "       A.PTC_NATIONALITY PTC_NATIONALITY, "
            sSQL = sSQL & "       A.PTC_LANGUAGE PTC_LANGUAGE, "
            sSQL = sSQL & "       A.PTC_ALERT PTC_ALERT, "
            sSQL = sSQL & "       A.PTC_ALERTREM PTC_ALERTREM, "
            sSQL = sSQL & "       A.PTC_CIVILCARDNO PTC_CIVILCARDNO, "
            ' PTC_ACTIVE is a constant "Y" in every returned row and is not read from the patient
            ' table.
            sSQL = sSQL & "       'Y' PTC_ACTIVE, "
            sSQL = sSQL & "       G.MSC_DESC MARRITALSTATUS, "
            sSQL = sSQL & "       A.MS_CODE MaritalCode, "
            sSQL = sSQL & "       A.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSQL = sSQL & "       H.IS_DESC SourceOfInformation, "
            sSQL = sSQL & "       A.IS_CODE SOURCEINFOCODE, "
            sSQL = sSQL & "       I.OCC_DESC Occupation, "
            sSQL = sSQL & "       A.OC_CODE OccupationCode, "
            sSQL = sSQL & "       A.ptc_relation NextOfKin, "
            sSQL = sSQL & "       A.RE_CODE RELATIONCODE, "
            sSQL = sSQL & "       K.REC_DESC KinRelation, "
            sSQL = sSQL & "       J.DOC_NAME LastVisitedDoctor, "
            sSQL = sSQL & "       NVL (A.Ptc_alert, 'N') PtAlert, "
            sSQL = sSQL & "       NVL (A.ptc_alertrem, '') PtAlertRemarks, "
            sSQL = sSQL & "       O.ORC_DESC ORGANISATION, "
            sSQL = sSQL & "       A.PT_CODE AS PTCODE, "
            sSQL = sSQL & "       A.PTC_EMPID EmployeeID, "
            sSQL = sSQL & "       A.ptc_docname RefDoctor, "
            sSQL = sSQL & "       A.ptc_hosname RefFrom, "
            sSQL = sSQL & "       A.ptc_desig PtDesignation, "
            sSQL = sSQL & "       A.PTC_PRADD5 PTC_PRADD5, "
            sSQL = sSQL & "       A.DO_CODE, "
            sSQL = sSQL & "       A.VSC_SLNO, "
            sSQL = sSQL & "      A. RPC_SLNO, "
            sSQL = sSQL & "       A.PT_CODE, "
            sSQL = sSQL & "       A.PTC_PTTYPE, "
            sSQL = sSQL & "       A.PTN_REGFEE, "
            sSQL = sSQL & "       A.PTN_TOTAL, "
            sSQL = sSQL & "       SC.SC_CODE, "
            sSQL = sSQL & "       A.CU_CODE, "
            sSQL = sSQL & "       CT.CUC_NAME, "
            sSQL = sSQL & "       SC.SCC_DESC, "
            sSQL = sSQL & "       A.PTC_PTTYPE, "
            sSQL = sSQL & "       A.PTC_FILETYPE, "
            sSQL = sSQL & "       A.PTC_FATHERNAME, "
            sSQL = sSQL & "       A.PTC_MOTHERNAME, "
            ' Ptpay adds Rpn_Cash, Rpn_Card and Rpn_Cheque, treating each null as zero; 100 cash,
            ' a null card amount and 50 by cheque give 150.
            sSQL = sSQL & "       RP.RP_NO ,A.PTC_ENT,A.PTN_RELAGE,A.PTC_RELSEX,A.PTN_ANNINCOME,A.PTC_CNCODE,A.VT_CODE,PTC_IDENTIFICATIONMARK,(Nvl(Rpn_Cash,0) + Nvl(Rpn_Card,0)+Nvl(Rpn_Cheque,0)) Ptpay, "
            sSQL = sSQL & "       A.TK_CODE,T.TKC_DESC,A.PTC_DTCODE,A.PTC_PRTKCODE,A.PTC_PRDTCODE,A.PTC_PRSTCODE,A.PTC_PRRGCODE, "
            ' Scalar subqueries turn the district code and the PR-prefixed taluk, district, state
            ' and region codes into descriptions. Each yields null when its code has no match, and
            ' Oracle raises an error if a code matches more than one row.
            sSQL = sSQL & "       (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = A.PTC_DTCODE) DT_DESC,"
            sSQL = sSQL & "       (SELECT TKC_DESC FROM TALUK WHERE TALUK.TK_CODE = A.PTC_PRTKCODE) PRTKC_DESC,"
            sSQL = sSQL & "       (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = A.PTC_PRDTCODE) PRDT_DESC,"
            sSQL = sSQL & "       (SELECT ST_DESC FROM STATE WHERE STATE.ST_CODE = A.PTC_PRSTCODE) PRST_DESC,"
            sSQL = sSQL & "       (SELECT RGC_DESC FROM REGION WHERE REGION.RG_CODE = A.PTC_PRRGCODE) PRRGC_DESC, "
            sSQL = sSQL & "       rp.Rpc_Arslno,A.PTC_SPOUSE,A.PTC_RETIRED,A.PTC_OFFPHONE,A.SRM_ED_VC_RELATION, "
            sSQL = sSQL & "       (SELECT REC_DESC FROM RELATION WHERE RELATION.RE_CODE = A.SRM_ED_VC_RELATION) Emprelation, "
            sSQL = sSQL & "       A.PTC_GUARD_RECODE,(SELECT REC_DESC FROM RELATION WHERE RELATION.RE_CODE = A.PTC_GUARD_RECODE) Guardrelation,"
            sSQL = sSQL & "       Ptc_Spouseoccode,(Select Occ_Desc From Occupation Where A.Ptc_Spouseoccode = Occupation.Oc_Code) SpouseOccupation, "
            ' Applies the same blood-group and Rh formatting as BLGROUP to the spouse's blood
            ' group code.
            sSQL = sSQL & "       Ptc_Spousebgcode,(Select Bgc_Name|| ' '|| Decode (Bgc_Rhtype,'P', '+',(Decode (Bgc_Rhtype, 'N', '-', ''))) Blgroup From Bloodgroup Where A.Ptc_Spousebgcode = Bloodgroup.Bg_Code) SpouseBlood,"
            sSQL = sSQL & "       Ptc_Rhstatus, Ptc_Spouserhstatus,Ptn_Marriageage,Ptn_Spousemarriageage, Ptc_Qualification, Ptc_Spousequalifiation, Ptc_Custapprovalno,"
            sSQL = sSQL & "       Ptd_Custapprovaldt, A.Ptc_Offempid, Ag_Code,(Select Agc_Name From Agents Where A.Ag_Code = Agents.Ag_Code) AgentName,"
            ' Finds the receipt's staff member by comparing trimmed aliases, so surrounding spaces
            ' in Rpc_Empcode do not block a match. CreditAmt reads a null credit as zero.
            sSQL = sSQL & "       rp.Rpc_Staffcredit,rp.Rpc_Empcode,(Select Emc_Alias || ' ' || Emc_Name From Employmast Where Trim(Emc_Alias) = Trim(rp.Rpc_Empcode)) EmcName,Nvl(Rpn_Credit,0) CreditAmt ,"
            sSQL = sSQL & "       ( SELECT PTC_DESC FROM pattype WHERE pattype.pt_code=A.pt_code ) ptc_desc,"
            sSQL = sSQL & "       (SELECT DOC_NAME FROM DOCTOR WHERE DOCTOR.DO_CODE=A.DO_CODE) FIRSTDOCTOR ,"
            ' Follows the first doctor's speciality to its department to get the department
            ' description.
            sSQL = sSQL & "             (select dpc_desc from department,speciality,doctor where doctor.sp_code=speciality.sp_code"
            sSQL = sSQL & "     and speciality.dp_code=department.dp_code and doctor.do_code=A.do_code) departmentdesc, "
            sSQL = sSQL & " A.ptc_ptmobilenccode ptMobcountrycode,A.LG_CODE,A.PTC_REFCLINICPTNO,A.ptc_vaccination,(select VACCINATION from immunization where imm_slno=A.ptc_vaccination) VaccinationDesc,  "
            ' Each visit subquery has its own "?", so vscslno is added once per subquery, four
            ' times in all. These markers appear in the text before the WHERE clause, which is why
            ' they are bound ahead of rpcslno and PatientId.
            If vscslno <> "" Then
                sSQL = sSQL & "       (SELECT VSN_TOKEN FROM VISITDETL WHERE  VISITDETL.PT_NO = A.PT_NO  AND VISITDETL.vsc_slno =?) TOKENNO, "
                oCmd.Parameters.AddWithValue("?", vscslno)
                sSQL = sSQL & "       (SELECT DOC_NAME FROM VISITDETL,DOCTOR WHERE VISITDETL.DO_CODE=DOCTOR.DO_CODE AND  VISITDETL.PT_NO = A.PT_NO AND VISITDETL.vsc_slno =?) DOCTORNAME, "
                oCmd.Parameters.AddWithValue("?", vscslno)
                sSQL = sSQL & "       (SELECT vsd_date FROM VISITMAST WHERE   VISITMAST.PT_NO = A.PT_NO AND VISITMAST.vsc_slno =?) VISITDATETIME , "
                oCmd.Parameters.AddWithValue("?", vscslno)
                sSQL = sSQL & "       (SELECT DECODE(VSC_ENT,'V','RE VISIT','NEW VISIT')  FROM VISITDETL WHERE   VISITDETL.PT_NO = A.PT_NO AND VISITDETL.vsc_slno =?) VISIttype, "
                oCmd.Parameters.AddWithValue("?", vscslno)
            End If

            ' Only when payroll is enabled for the hospital is the employee name read from
            ' Payemploymast. Otherwise a constant empty column is selected, so an EmpName column
            ' exists either way.
            If HlEmpFlag = "Y" Then
                ' Matches the patient's employee ID to the trimmed employee alias and skips
                ' employees whose Eml_Active is "F" or whose status is "R". A null status counts
                ' as "S" and is kept.
                sSQL = sSQL & "(Select Emc_Alias || ' ' || Emc_Name From Payemploymast Employmast Where Trim(Emc_Alias) = Trim(A.Ptc_Empid) And Employmast.Eml_Active <> 'F' And Nvl(Employmast.Emc_Res_Sus_Status,'S') <> 'R') EmpName "
            Else
                sSQL = sSQL & " '' EmpName "
            End If

            sSQL = sSQL & "  FROM PATIENT A, "
            sSQL = sSQL & "       SALUTATION B, "
            sSQL = sSQL & "       REGION C, "
            sSQL = sSQL & "       RELIGION D, "
            sSQL = sSQL & "       HOSPITAL E, "
            sSQL = sSQL & "       USERS F, "
            sSQL = sSQL & "       MSTATUS G, "
            sSQL = sSQL & "       introductionsource H, "
            sSQL = sSQL & "       occupation I, "
            sSQL = sSQL & "       doctor J, "
            sSQL = sSQL & "       relation K, "
            sSQL = sSQL & "       BLOODGROUP L, "
            sSQL = sSQL & "       ORGANISATION O, "
            sSQL = sSQL & "       state st, "
            sSQL = sSQL & "       customer ct, "
            sSQL = sSQL & "       schememast sc, "
            sSQL = sSQL & "       receiptmast rp, "
            sSQL = sSQL & "       TALUK T"
            ' Oracle (+) outer joins keep the patient row when a lookup code is null or unmatched,
            ' leaving that lookup's columns null.
            sSQL = sSQL & " WHERE     A.SA_CODE = B.SA_CODE(+) "
            sSQL = sSQL & "       AND A.RG_CODE = C.RG_CODE(+) "
            sSQL = sSQL & "       AND A.RL_CODE = D.RL_CODE(+) "
            sSQL = sSQL & "       AND A.US_CODE = F.US_CODE(+) "
            sSQL = sSQL & "       AND A.MS_CODE = G.MS_CODE(+) "
            sSQL = sSQL & "       AND A.IS_CODE = H.IS_CODE(+) "
            sSQL = sSQL & "       AND A.OC_CODE = I.OC_CODE(+) "
            sSQL = sSQL & "       AND A.RE_CODE = K.RE_CODE(+) "
            sSQL = sSQL & "       AND A.PTC_LADOCODE = J.DO_CODE(+) "
            sSQL = sSQL & "       AND A.BG_CODE = L.BG_CODE(+) "
            sSQL = sSQL & "       AND A.TK_CODE = T.TK_CODE(+) "
            sSQL = sSQL & "       AND A.OR_CODE = O.OR_CODE(+) "
            sSQL = sSQL & "       AND E.HO_CODE(+) = A.PTC_MHCODE "
            sSQL = sSQL & "       AND st.st_code(+) = A.st_code "
            sSQL = sSQL & "       AND CT.CU_CODE(+) = A.CU_CODE "
            sSQL = sSQL & "       AND SC.SC_CODE(+) = A.SC_CODE "
            ' Putting (+) on the status test makes it part of the outer join, so an inactive
            ' scheme blanks the scheme columns instead of removing the patient row.
            sSQL = sSQL & "       And Sc.Scc_Status(+) = 'Y' "
            ' With mode empty, an inactive customer likewise leaves CUC_NAME null. Any non-empty
            ' mode returns the customer name whatever its status.
            If mode = "" Then
                sSQL = sSQL & "       And Ct.Cuc_Status(+) = 'Y' "
            End If
            ' When rpcslno is given, the receipt is picked by that serial number and is not tied
            ' to A.RPC_SLNO; without (+), no row comes back if that receipt does not exist.
            ' Otherwise the patient's own receipt is outer-joined.
            If rpcslno <> "" Then
                sSQL = sSQL & "       and RP.RPC_SLNO =?  "
                oCmd.Parameters.AddWithValue("?", rpcslno)
            Else
                sSQL = sSQL & "       and RP.RPC_SLNO (+)= A.RPC_SLNO  "
            End If
            ' PatientId is bound last because its marker is the last one in the text. A Nothing
            ' PatientId is sent as an empty string.
            sSQL = sSQL & "       AND A.PT_NO = ? "
            oCmd.Parameters.AddWithValue("?", If(PatientId, ""))
            oCmd.CommandText = sSQL
            ' The Using block closes the reader once Load has read every row, before the
            ' connection is closed.
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt
        Catch ex As Exception
            ' Logs the declaring class, the method name, the exception message and the raw request
            ' URL taken from HttpContext.Current.Request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception becomes the inner exception, so callers get the message
            ' "Failed " with the cause attached.
            Throw New Exception("Failed ", ex)
        Finally
            ' Dispose runs on both success and failure, so the connection is released even when an
            ' exception skips the Close call.
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns patients of hospital mhcode whose service number matches ptcservno, ordered by
    ''' service number. The starting flag selects a prefix match; otherwise the text may appear
    ''' anywhere in the number.
    ''' </summary>
    Public Function GetServiceWisePatient(ByVal ptcservno As String, ByVal mhcode As String, Optional ByVal starting As Boolean = False) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oCon As New OleDbConnection()
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            sSQL = "  SELECT PATIENT.PT_NO, "
            sSQL = sSQL & "         PATIENT.PTD_DATE, "
            sSQL = sSQL & "         INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            ' Spells out the sex code; any code other than M, F, T and O, including null, is shown
            ' as "Other".
            sSQL = sSQL & "         decode(PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, "
            sSQL = sSQL & "         PATIENT.PTC_LOADD1, "
            sSQL = sSQL & "         PATIENT.PTC_LOADD2, "
            sSQL = sSQL & "         PATIENT.PTC_LOADD3, "
            sSQL = sSQL & "         PATIENT.PTC_LOADD4, "
            sSQL = sSQL & "         PATIENT.PTC_LOPIN, "
            sSQL = sSQL & "         PATIENT.PTC_LOPHONE, "
            sSQL = sSQL & "         SALUTATION.SAC_ALIAS, "
            sSQL = sSQL & "         PATIENT.SA_CODE, "
            sSQL = sSQL & "         PATIENT.PTC_SERVNO "
            sSQL = sSQL & "    FROM PATIENT, SALUTATION "
            ' This is an inner join, so patients whose salutation code is null or unmatched are
            ' left out.
            sSQL = sSQL & "   WHERE     patient.sa_code = salutation.sa_code "
            ' For ptcservno "12", starting gives the pattern "12%", which matches "123" but not
            ' "512", while the default "%12%" matches both. An empty or Nothing ptcservno gives
            ' "%" or "%%", which matches every non-null service number.
            If starting Then
                sSQL = sSQL & "         AND (PATIENT.PTC_SERVNO LIKE ?) "
                oCmd.Parameters.AddWithValue("?", ptcservno & "%")
            Else
                sSQL = sSQL & "    AND (PATIENT.PTC_SERVNO LIKE ?) "
                oCmd.Parameters.AddWithValue("?", "%" & ptcservno & "%")
            End If
            sSQL = sSQL & "         AND PATIENT.PTC_MHCODE = ? "
            ' The hospital code is bound after the LIKE pattern because its marker follows that
            ' pattern in the text; Nothing is sent as an empty string.
            oCmd.Parameters.AddWithValue("?", If(mhcode, ""))
            sSQL = sSQL & "ORDER BY PATIENT.PTC_SERVNO ASC "
            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the consulting rooms scheduled on do_date for one OPD of hospital doc_mhcode whose
    ''' room description contains searchval, optionally for a single doctor. After a failure it logs
    ''' the error and returns the table as it stands rather than raising an exception.
    ''' </summary>
    Public Function GetDoctorsConsultingRoom(ByVal do_date As DateTime, ByVal doc_mhcode As String, ByVal opdccode As String, ByVal searchval As String, Optional ByVal docode As String = "") As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oCon As New OleDbConnection()
        Dim sSQL As String = ""
        Dim lstusergroup As New List(Of UserGroupDto)
        Dim objdb As New ClassDbFunctions
        Dim dt As New DataTable

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            ' The label joins the OPD description, the consultation window and the room name. For
            ' example, OPD "General" from 09:00 to 13:00 in room "Room 1" gives
            ' "General(09:00AM-01:00PM)-Room 1"; HH is the 12-hour hour and AM prints AM or PM as
            ' the time requires.
            sSQL = "SELECT OPDMASTER.OPDC_DESC ||'(' || TO_CHAR(DOCAPPSCHEDULEMAST.DOD_CON_FROM,'HH:MIAM') || '-' || " & _
                 " TO_CHAR(DOCAPPSCHEDULEMAST.DOD_CON_TO,'HH:MIAM') ||')-' " & _
                 "                   ||CONSULTINGROOMMASTER.CRC_DESC CRC_DESC,"

            ' Links the schedule header to its detail lines, the OPD and the consulting room with
            ' inner joins, and keeps only detail lines whose DOC_CANCEL is "N".
            sSQL = sSQL & "docappscheduledetl.crc_code,docappschedulemast.opdc_code,DOCAPPSCHEDULEDETL.DO_CODE ,CONSULTINGROOMMASTER.CRC_DESC consultdesc  " & _
                "From docappschedulemast,docappscheduledetl,CONSULTINGROOMMASTER,OPDMASTER " & _
                "Where docappschedulemast.doc_slno = DOCAPPSCHEDULEDETL.DOC_SLNO and  " & _
                "DOCAPPSCHEDULEMAST.OPDC_CODE = OPDMASTER.OPDC_CODE AND  " & _
                "DOCAPPSCHEDULEDETL.CRC_CODE = CONSULTINGROOMMASTER.CRC_CODE and  " & _
                "DOCAPPSCHEDULEDETL.DOC_CANCEL = 'N' AND "


            ' The date is written into the SQL text, so it adds no "?" marker. The format passed
            ' to GetDateString and the to_date mask are both dd/MM/yyyy and must stay the same.
            sSQL = sSQL + "docappscheduledetl.dod_date = to_date('" + objdb.GetDateString(do_date, "dd/MM/yyyy") + "','dd/MM/yyyy') and  "

            ' Parameters are bound in marker order: hospital code, OPD code, search pattern, then
            ' the doctor code when one is given.
            sSQL = sSQL + "DOCAPPSCHEDULEMAST.MH_CODE = " & "?" & " " & "and docappschedulemast.opdc_code = " + "?" + " "
            oCmd.Parameters.AddWithValue("?", If(doc_mhcode, ""))
            oCmd.Parameters.AddWithValue("?", If(opdccode, ""))
            ' An empty searchval gives "%%", which matches every non-null room description.
            sSQL = sSQL + " AND (CRC_DESC LIKE ?)"
            oCmd.Parameters.AddWithValue("?", "%" & searchval & "%")

            ' The doctor filter is applied only when docode is given; left at its default, rooms
            ' for all doctors are returned.
            If docode <> "" Then
                sSQL = sSQL + " and DOCAPPSCHEDULEDETL.DO_CODE=? "
                oCmd.Parameters.AddWithValue("?", If(docode, ""))
            End If

            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After logging, the method returns the table as it stands and raises no exception.
            Return dt
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the discount authority and discount category codes, with their descriptions, from
    ''' the doctor fee records for scheme schemeCode, doctor doCode and hospital doc_mhcode.
    ''' </summary>
    Public Function GetOpDocCategory(ByVal doc_mhcode As String, ByVal schemeCode As String, ByVal doCode As String) As DataTable
        Dim objAppSettings As AppSettings = New AppSettings()
        Dim oCmd As New OleDbCommand()
        Dim oCon As New OleDbConnection()
        Dim sSQL As String = ""
        Dim dt As New DataTable

        Try
            oCon.ConnectionString = objAppSettings.GetConnectionString()
            oCon.Open()
            oCmd.Connection = oCon
            sSQL = "   SELECT schemeopdocfee.DOC_DACODE,schemeopdocfee.DOC_DCCODE ,DISCOUNTAUTHORITY.DAC_DESC,DISCOUNTCATEGORY.DCC_DESC "

            sSQL = sSQL & "    FROM schemeopdocfee,DISCOUNTCATEGORY  ,DISCOUNTAUTHORITY  "
            ' These are inner joins, so a fee record whose category or authority code has no match
            ' is not returned.
            sSQL = sSQL & "   WHERE DISCOUNTCATEGORY.DC_code=schemeopdocfee.DOC_DCCODE "
            sSQL = sSQL & "   AND DISCOUNTAUTHORITY.DA_CODE=schemeopdocfee.DOC_DACODE "
            ' Each parameter is added right after its marker, which keeps the binding order
            ' (scheme, doctor, hospital) the same as in the text; a Nothing argument is sent as an
            ' empty string.
            sSQL = sSQL & "  AND schemeopdocfee.SC_CODE = ? "
            oCmd.Parameters.AddWithValue("?", If(schemeCode, ""))
            sSQL = sSQL & "  AND schemeopdocfee.DO_CODE = ? "
            oCmd.Parameters.AddWithValue("?", If(doCode, ""))
            sSQL = sSQL & "  AND schemeopdocfee.DOC_MHCODE = ? "
            oCmd.Parameters.AddWithValue("?", If(doc_mhcode, ""))

            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                dt.Load(oReader)
            End Using
            oCon.Close()
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Logs and rethrows the same way as GetPatientById and GetServiceWisePatient, with the
            ' original exception kept as the inner exception.
            Throw New Exception("Failed ", ex)
        Finally
            oCmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

End Class
