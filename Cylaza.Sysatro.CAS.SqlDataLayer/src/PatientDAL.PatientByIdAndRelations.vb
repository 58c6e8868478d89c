' Reads patient data from an Oracle database over OLE DB and returns each result as a DataTable.
' The queries cover a full patient profile joined to many lookup tables, the most recent visit,
' the patient's merged relations, and passport details. Each query method builds its own
' connection from AppSettings and puts together SQL text with positional ? markers. It adds
' parameters in the same order as those markers and loads the reader into a new DataTable. On any
' exception it logs through AppSettings.SaveTextToFile and returns Nothing. No state is shared
' between calls, and the last two methods only forward their arguments to other members of the
' class.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class PatientDAL

    ''' <summary>
    ''' Builds one of two column sets. Type "IP" reads name, sex, age and local address from the
    ''' admission row P and adds bed, admission, discharge and nurse station columns. Any other Type
    ''' reads those fields from the PATIENT row A and adds FIRSTNAME, SA_CODE and Do_Code. Callers
    ''' that read columns by name must know which branch ran. Returns Nothing on failure, so check
    ''' for Nothing as well as for zero rows.
    ''' </summary>
    Public Function GetPatientById(ByVal PatientId As String, Optional ByVal Type As String = "", Optional ByVal IPNO As String = "", Optional ByVal VisitNo As String = "", Optional ByVal DoCode As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlQry As String = ""
        Try
            ' The connection is opened before any branch runs, so a bad connection string goes
            ' straight to the Catch and yields Nothing.
            objOleConnection.ConnectionString = _AppSettings.GetConnectionString
            objOleConnection.Open()
            objOleCommand.Connection = objOleConnection
            If Type = "IP" Then
                sqlQry = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,"
                sqlQry += " A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO,NVL(A.PTC_CRLIMITPTNO, A.PT_NO) PTC_CRLIMITPTNO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE,  " ' PTC_CRLIMITPTNO , created for Emirates ID 
                sqlQry += " initcap(replace(B.sac_alias,'.','')|| '. ' ||P.PTC_PTNAME) PTC_PTNAME,A.PTC_PTNAME PatientName, A.PTC_TYPE,P.PTC_SEX,"
                ' Any sex code other than M, F, T or O, including null, falls to the final default
                ' and shows as Other.
                sqlQry += " decode(P.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"
                sqlQry += "  P.PTD_DOB PTD_DOB, nvl(P.PTN_DAYAGE,0) PTN_DAYAGE,  "
                ' Each part turns into an empty string when its age value is zero or null, and
                ' Oracle concatenation skips the null parts. For example, 5 years, 0 months and 3
                ' days gives "5Y 3D ", with a trailing space.
                sqlQry += "   decode(nvl(P.PTN_YEARAGE,0),0,'',P.PTN_YEARAGE ||'Y ') || decode(nvl(P.PTN_MONTHAGE,0),0,'',P.PTN_MONTHAGE || 'M ') || decode(nvl(P.PTN_DAYAGE,0),0,'',P.PTN_DAYAGE ||'D ') as PtAge,"
                sqlQry += " nvl(P.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(P.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, P.PTC_LOADD1 PTC_LOADD1,  "
                sqlQry += " P.PTC_LOADD2 PTC_LOADD2, P.PTC_LOADD3 PTC_LOADD3, P.PTC_LOADD4 PTC_LOADD4, P.PTC_LOPIN PTC_LOPIN,  "
                sqlQry += " A.PTC_PRADD1 PTC_PRADD1, "
                sqlQry += " A.PTC_PRADD2  PTC_PRADD2, "
                sqlQry += " A.PTC_PRADD3 PTC_PRADD3, "
                sqlQry += " A.PTC_PRADD4 PTC_PRADD4, "
                sqlQry += " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
                sqlQry += " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
                sqlQry += " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
                sqlQry += " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
                sqlQry += " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
                sqlQry += " D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
                sqlQry += " A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
                sqlQry += " A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
                sqlQry += " A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
                sqlQry += "       SC.SC_CODE, "
                sqlQry += "       SC.SCC_DESC, "
                sqlQry += " 'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
                sqlQry += " H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
                sqlQry += " K.REC_DESC KinRelation,(Select Occ_Desc From Occupation Where A.Ptc_Spouseoccode = Occupation.Oc_Code) SpouseOccupation, "
                sqlQry += "   INITCAP((SELECT REPLACE(SAC_ALIAS,'.','') FROM SALUTATION WHERE SALUTATION.SA_CODE  = J.SA_CODE) || '. ' || J.DOC_NAME ) LastVisitedDoctor,J.Doc_Name, "
                sqlQry += " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
                ' DOCCODE comes from the admission row, while doctorcode is the doctor joined
                ' through the patient's PTC_LADOCODE, so the two can differ.
                sqlQry += " A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5 ,P.BD_CODE bedcode,P.IPD_DATE ADMITDATE,A.PT_CODE, A.BG_CODE,A.PTC_PTTYPE,A.Ptc_Type,A.PTN_REGFEE, P.IP_NO,P.DO_CODE DOCCODE,J.Do_Code doctorcode,P.IPD_DISC DDate, A.PTC_MRDSERNO,NVL(V.INC_DESC,'') InsuranceName,NVL(V.INC_PAYERID,'') PayerID,NVL(R.NSC_DESC,'') NurStation  "
                sqlQry += " ,to_char(A.PTD_DATE,'dd/MM/yyyy') RegDate,NVL(P.INS_SLNO,'') INS_SLNO,NVL(cf.CFC_PASSPORTNO,'') PassportNo,NVL(cf.CFC_ISSUEPLACE,'') PassportIssuePlace,NVL(cf.CFD_PASSPORTEXPIRY,'') PassportExpiry,Initcap(pattype.PTC_DESC) PTC_DESC,OPRACK.RKC_DESC,A.RK_CODE,district.DT_DESC,NVL(sc.scc_onlineappointmentfee,'Y')scc_onlineappointmentfee "
                ' The select list, the FROM list and the WHERE filters each gain visit pieces
                ' under the same VisitNo test. All three must change together, or the SQL will
                ' name an alias that is not in FROM.
                If VisitNo <> "" Then
                    sqlQry += ", vs.vsc_slno VSC_SLNO , NVL(vsdtl.BK_SLNO,'') BK_SLNO "
                End If
                ' Uses the old comma-join style. Joins marked (+) in the WHERE clause are Oracle
                ' outer joins, so a missing lookup row leaves its columns null instead of dropping
                ' the patient.
                sqlQry += " FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, " &
                          " schememast sc,"
                sqlQry += " relation K ,BLOODGROUP L,ORGANISATION O,IPADMISS P,state st,INSURANCEMASTER V,NURSTATION R,BED S,OPRACK,Pattype,district  "
                sqlQry += " ,cform cf"
                ' visitmast and visitdetl join to the patient only through the VSC_SLNO filters
                ' added further down. Each visitdetl row for that visit, or for that doctor when
                ' DoCode is given, returns its own copy of the patient row.
                If VisitNo <> "" Then
                    sqlQry += ", visitmast vs, visitdetl vsdtl"
                End If
                sqlQry += " Where   "
                sqlQry += " A.SA_CODE=B.SA_CODE(+)  "
                sqlQry += " and A.RG_CODE=C.RG_CODE(+)  "
                sqlQry += " and A.RL_CODE=D.RL_CODE(+)   "
                sqlQry += " and A.US_CODE=F.US_CODE(+)  "
                sqlQry += " and A.MS_CODE=G.MS_CODE(+)   "
                sqlQry += " and A.IS_CODE=H.IS_CODE(+)   "
                sqlQry += " and A.OC_CODE=I.OC_CODE(+)  "
                sqlQry += " and A.RE_CODE = K.RE_CODE(+)  "
                sqlQry += " and A.PTC_LADOCODE = J.DO_CODE(+) "
                sqlQry += " and A.BG_CODE = L.BG_CODE(+) "
                sqlQry += " and A.OR_CODE = O.OR_CODE(+) "
                sqlQry += " and E.HO_CODE(+) = A.PTC_MHCODE "
                ' This is an inner join, so this branch returns nothing for a patient with no
                ' IPADMISS row. When IPNO is empty, each admission of the patient gives one row.
                sqlQry += " and A.PT_NO = P.PT_NO "
                sqlQry += " and A.PT_CODE = Pattype.PT_CODE(+) "
                sqlQry += " and st.st_code(+) = A.st_code "
                sqlQry += " AND A.IN_CODE = V.IN_CODE(+) "
                sqlQry += " AND OPRACK.RK_CODE(+) = A.RK_CODE "
                sqlQry += " AND district.DT_CODE(+) = A.Ptc_Dtcode "
                sqlQry += "       AND SC.SC_CODE(+) = A.SC_CODE "
                ' Putting the status test inside the outer join means a scheme whose status is not
                ' 'Y' is treated as absent. SC columns then come back null, and
                ' scc_onlineappointmentfee falls back to 'Y'.
                sqlQry += "       And Sc.Scc_Status(+) = 'Y' "
                ' The bed and nurse station joins are inner joins, so an admission with no bed or
                ' an unmatched nurse station removes the row.
                sqlQry += " AND P.bd_code = S.bd_code "
                sqlQry += " AND S.ns_code = R.ns_code "
                ' OLE DB binds ? markers by position, not by name. Every AddWithValue call must
                ' follow the order in which its marker appears in sqlQry, and the "@" names play
                ' no part in binding. A null PatientId is sent as an empty string instead of
                ' Nothing.
                sqlQry += " and A.PT_NO=?"
                objOleCommand.Parameters.AddWithValue("@PatientId", If(PatientId, String.Empty))
                ' The optional IPNO filter narrows the result to a single admission. Its parameter
                ' comes second, right after PatientId.
                If IPNO <> "" Then
                    sqlQry += " and P.IP_NO=?"
                    objOleCommand.Parameters.AddWithValue("@IPNO", IPNO)
                End If

                ' The cform join has no marker, so adding it here does not shift the parameter
                ' order.
                sqlQry += " AND A.PT_NO=cf.PT_NO(+) "

                ' VisitNo is added twice because visitmast and visitdetl each need their own
                ' filter, and each ? needs its own parameter.
                If VisitNo <> "" Then
                    sqlQry += " and vs.VSC_SLNO=?"
                    objOleCommand.Parameters.AddWithValue("@VisitNo", VisitNo)
                    sqlQry += " and vsdtl.VSC_SLNO=?"
                    objOleCommand.Parameters.AddWithValue("@VisitNo2", VisitNo)
                    ' The doctor filter applies only inside a visit filter. A DoCode passed
                    ' without a VisitNo is ignored.
                    If DoCode <> "" Then
                        sqlQry += " and vsdtl.DO_CODE=?"
                        objOleCommand.Parameters.AddWithValue("@DoCode", DoCode)
                    End If
                End If
            Else
                ' In the non-IP branch the personal fields come from PATIENT alone, so a patient
                ' with no admission still returns a row.
                sqlQry = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,A.FIRSTNAME ,"
                sqlQry += " A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO,NVL(A.PTC_CRLIMITPTNO, A.PT_NO) PTC_CRLIMITPTNO, A.PTD_DATE PTD_DATE, B.SA_CODE SA_CODE, B.SAC_ALIAS PTC_TITLE,  " ' PTC_CRLIMITPTNO , created for Emirates ID 
                sqlQry += " initcap(replace(B.sac_alias,'.','')|| '. ' ||A.PTC_PTNAME) PTC_PTNAME,A.PTC_PTNAME PatientName, A.PTC_TYPE,A.PTC_SEX, "
                sqlQry += " decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') Gender,"
                sqlQry += " A.PTD_DOB PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  "
                sqlQry += " decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
                sqlQry += " nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  "
                sqlQry += " A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "
                sqlQry += " A.PTC_PRADD1 PTC_PRADD1, "
                sqlQry += " A.PTC_PRADD2  PTC_PRADD2, "
                sqlQry += " A.PTC_PRADD3 PTC_PRADD3, "
                sqlQry += " A.PTC_PRADD4 PTC_PRADD4, "
                sqlQry += " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
                sqlQry += " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
                sqlQry += " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
                sqlQry += " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
                sqlQry += " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
                sqlQry += " D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
                sqlQry += " A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
                sqlQry += " A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
                sqlQry += " A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
                sqlQry += "       SC.SC_CODE, "
                sqlQry += "       SC.SCC_DESC, "
                sqlQry += " 'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
                sqlQry += " H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
                sqlQry += "   K.REC_DESC KinRelation,(Select Occ_Desc From Occupation Where A.Ptc_Spouseoccode = Occupation.Oc_Code) SpouseOccupation, "
                sqlQry += "   INITCAP((SELECT REPLACE(SAC_ALIAS,'.','') FROM SALUTATION WHERE SALUTATION.SA_CODE  = J.SA_CODE) || '. ' || J.DOC_NAME ) LastVisitedDoctor,J.Doc_Name, "
                sqlQry += " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
                ' Do_Code prefers the code stored on the patient and falls back to the joined
                ' doctor's code when that is null.
                sqlQry += " A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5,Nvl(A.DO_CODE,J.Do_Code) Do_Code,J.Do_Code doctorcode,A.BG_CODE,A.VSC_SLNO,A.RPC_SLNO,A.PT_CODE,A.PTC_PTTYPE,A.PTN_REGFEE,A.PTN_TOTAL,A.PTC_INHOUSE, A.PTC_MRDSERNO,NVL(V.INC_DESC,'') InsuranceName,NVL(V.INC_PAYERID,'') PayerID "
                ' Unlike the IP branch, PassportExpiry here is formatted as text with a date, a
                ' 12-hour time and AM/PM.
                sqlQry += " ,to_char(A.PTD_DATE,'dd/MM/yyyy') RegDate,NVL(cf.CFC_PASSPORTNO,'') PassportNo, NVL(cf.CFC_ISSUEPLACE,'') PassportIssuePlace,NVL(to_char(cf.CFD_PASSPORTEXPIRY,'dd/MM/yyyy hh:mi:ss AM'),'') PassportExpiry,Initcap(pattype.PTC_DESC) PTC_DESC,OPRACK.RKC_DESC,A.RK_CODE,district.DT_DESC,NVL(sc.scc_onlineappointmentfee,'Y')scc_onlineappointmentfee "
                ' Only visitdetl is used in this branch, so the visit filter is one marker and one
                ' parameter, not two.
                If VisitNo <> "" Then
                    sqlQry += ", NVL(vsdtl.BK_SLNO,'') BK_SLNO "
                End If
                sqlQry += " FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, " &
                          " schememast sc,"
                sqlQry += "  relation K ,BLOODGROUP L,ORGANISATION O,state st,INSURANCEMASTER V,OPRACK,Pattype,district "
                sqlQry += " , " &
                          "cform cf"
                If VisitNo <> "" Then
                    sqlQry += ", visitdetl vsdtl"
                End If
                sqlQry += " Where   "
                sqlQry += " A.SA_CODE=B.SA_CODE(+)  "
                sqlQry += " and A.RG_CODE=C.RG_CODE(+)  "
                sqlQry += " and A.RL_CODE=D.RL_CODE(+)   "
                sqlQry += " and A.US_CODE=F.US_CODE(+)  "
                sqlQry += " and A.MS_CODE=G.MS_CODE(+)   "
                sqlQry += " and A.IS_CODE=H.IS_CODE(+)   "
                sqlQry += " and A.OC_CODE=I.OC_CODE(+)  "
                sqlQry += " and A.RE_CODE = K.RE_CODE(+)  "
                sqlQry += " and A.PT_CODE = Pattype.PT_CODE(+) "
                sqlQry += " and A.PTC_LADOCODE = J.DO_CODE(+) "
                sqlQry += " and A.BG_CODE = L.BG_CODE(+) "
                sqlQry += " and A.OR_CODE = O.OR_CODE(+) "
                sqlQry += " and E.HO_CODE(+) = A.PTC_MHCODE "
                sqlQry += " and st.st_code(+) = A.st_code "
                sqlQry += " AND A.IN_CODE = V.IN_CODE(+) "
                sqlQry += " AND OPRACK.RK_CODE(+) = A.RK_CODE "
                sqlQry += " AND district.DT_CODE(+) = A.Ptc_Dtcode "
                sqlQry += "       AND SC.SC_CODE(+) = A.SC_CODE "
                sqlQry += "       And Sc.Scc_Status(+) = 'Y' "
                ' The single marker receives PatientId as one bound value.
                sqlQry += " and A.PT_NO IN (?) "
                objOleCommand.Parameters.AddWithValue("@PatientId", If(PatientId, String.Empty))

                sqlQry += " AND A.PT_NO=cf.PT_NO(+) "

                ' The parameter order here is PatientId, then VisitNo, then DoCode, matching the
                ' order the markers were appended.
                If VisitNo <> "" Then
                    sqlQry += " and vsdtl.VSC_SLNO=?"
                    objOleCommand.Parameters.AddWithValue("@VisitNo", VisitNo)
                    If DoCode <> "" Then
                        sqlQry += " and vsdtl.DO_CODE=?"
                        objOleCommand.Parameters.AddWithValue("@DoCode", DoCode)
                    End If
                End If
            End If

            ' CommandText is set only after every branch has finished, because the parameters were
            ' already added while the text was being built.
            objOleCommand.CommandText = sqlQry
            ' The Using block closes the reader before the connection is closed. DataTable.Load
            ' reads every row while the reader is still open.
            Using objDataReader As OleDbDataReader = objOleCommand.ExecuteReader()
                dt.Load(objDataReader)
            End Using
            ' Close is reached only on success. The Finally block still disposes the connection
            ' when an exception skips this line.
            objOleConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' current request's raw URL. Afterwards the method returns Nothing instead of
            ' rethrowing.
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Both objects are disposed on every path, including the early Return inside Try and
            ' the Return in Catch.
            objOleCommand.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the visitmast row whose VSC_SLNO is the patient's highest. A patient with no visits
    ''' makes max return null, which matches no row, so the table is empty.
    ''' </summary>
    Public Function GetPatientLstVisitDetl(ByVal PntNo As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlQry As String = ""
        Try
            objOleConnection.ConnectionString = _AppSettings.GetConnectionString
            objOleConnection.Open()
            objOleCommand.Connection = objOleConnection
            ' A null VSD_DATE is replaced by a fixed date in the year 8000, so callers always get
            ' a date value in this column.
            sqlQry = "Select nvl(VSD_DATE,to_date('01/01/8000','dd/MM/yyyy')) VSD_DATE,"
            sqlQry += " VSC_SLNO from visitmast where VSC_SLNO =(select max(VSC_SLNO) "
            sqlQry += " from visitmast where pt_no =?)"
            objOleCommand.Parameters.AddWithValue("@PntNo", If(PntNo, String.Empty))
            objOleCommand.CommandText = sqlQry
            Using objDataReader As OleDbDataReader = objOleCommand.ExecuteReader()
                dt.Load(objDataReader)
            End Using
            objOleConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCommand.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient's own name first, with an empty relation and the given number as
    ''' PTC_SUBPTNO. UNION ALL then appends every patient merged under it as a sub-patient, with the
    ''' relation code spelled out.
    ''' </summary>
    Public Function GetPatientRelations(ByVal PatientId As String, Optional ByVal Self As String = "N") As DataTable
        Dim _AppSettings As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlQry As String = ""
        Try
            objOleConnection.ConnectionString = _AppSettings.GetConnectionString
            objOleConnection.Open()
            objOleCommand.Connection = objOleConnection
            ' The same PatientId is bound three times because each ? is filled by position. The
            ' first marker sits in the select list, so its parameter must be added before the FROM
            ' and WHERE markers.
            sqlQry = " SELECT PTC_PTNAME, '' PTC_RELATION, ? PTC_SUBPTNO "
            objOleCommand.Parameters.AddWithValue("@SubPtNo", If(PatientId, String.Empty))
            sqlQry += " FROM patient WHERE pt_no = ? UNION ALL  "
            objOleCommand.Parameters.AddWithValue("@PtNo", If(PatientId, String.Empty))

            sqlQry += " SELECT patient.PTC_PTNAME,  "
            ' DECODE has no default here, so a relation code not in this list comes back as null.
            sqlQry += "   DECODE (patientmergedetl.PTC_RELATION, 'HB', 'Husband', 'UL', 'Uncle'," ' PTC_RELATION Values for UAE
            sqlQry += " 'CD', 'Child','SF', 'self', 'WF', 'Wife', 'MT', 'Mother', 'FT', 'Father', 'DR', 'Donor', 'SG', 'Surrogate')   PTC_RELATION,  "
            sqlQry += " patientmergedetl.PTC_SUBPTNO  FROM patientmergedetl, patient  "
            sqlQry += "    WHERE patientmergedetl.PTC_SUBPTNO = patient.PT_No      AND PTC_MAINPTNO = ? "
            objOleCommand.Parameters.AddWithValue("@MainPtNo", If(PatientId, String.Empty))
            ' When Self is "Y", only the merged half is limited to 'SF' rows. The first SELECT
            ' still returns the patient's own row.
            If Self = "Y" Then
                sqlQry += " and patientmergedetl.PTC_RELATION='SF'"
            End If
            objOleCommand.CommandText = sqlQry
            Using objDataReader As OleDbDataReader = objOleCommand.ExecuteReader()
                dt.Load(objDataReader)
            End Using
            objOleConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCommand.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads every CFORM row for the patient. Zero rows means no passport record, and several rows
    ''' are all returned.
    ''' </summary>
    Public Function LoadPassportDetails(PatientId As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim objOleConnection As New OleDbConnection
        Dim objOleCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sqlQry As String = ""
        Try
            objOleConnection.ConnectionString = _AppSettings.GetConnectionString
            objOleConnection.Open()
            objOleCommand.Connection = objOleConnection
            sqlQry = " Select  "
            sqlQry += "CFC_NATIONALTY NATIONALITY, "
            sqlQry += "CFC_PASSPORTNO PASSNO, "
            sqlQry += "CFC_ISSUEPLACE ISSUEPLACE, "
            sqlQry += "CFD_ISSUEDDATE ISSUEDDATE, "
            sqlQry += " CFD_PASSPORTEXPIRY PASSPORTEXPIRY, "
            sqlQry += " CFC_DOCNO DOCNO, "
            sqlQry += " CFD_DOCDATE DOCDATE, "
            sqlQry += " CFD_DOCEXPIRY DOCEXPIRY, "
            sqlQry += " CFC_REMARKS REMARKS, "
            sqlQry += " CFD_EDDATE EDITDATE, "
            sqlQry += "CFC_DOCISSUE DOCISSUE,"
            sqlQry += " DATA_TRANSFER, "
            sqlQry += " TC_CODE "
            sqlQry += " From CFORM "
            ' Only one marker is used, so one parameter is added, with a null PatientId sent as an
            ' empty string.
            sqlQry += "WHERE PT_NO=? "
            objOleCommand.Parameters.AddWithValue("@PatientId", If(PatientId, String.Empty))
            objOleCommand.CommandText = sqlQry
            Using objDataReader As OleDbDataReader = objOleCommand.ExecuteReader()
                dt.Load(objDataReader)
            End Using
            objOleConnection.Close()
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleCommand.Dispose()
            objOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Forwards to GetDatatable with three empty string arguments and returns its result unchanged.
    ''' </summary>
    Public Function GetPatientAsDt() As DataTable
        Return GetDatatable("", "", "")
    End Function

    ''' <summary>
    ''' Turns the criteria into a where-condition string with GetFilterConditions first, then passes
    ''' it with the doctor code and paging values to GetDatatablePagination. If not supplied,
    ''' pageIndex defaults to 1 and pageSize to 25.
    ''' </summary>
    Public Function GetPatientAsDtPagination(_Criteria As Criteria, Optional DoctorCode As String = "", Optional pageIndex As Integer = 1, Optional pageSize As Integer = 25) As DataTable
        Dim whereConditions As String
        whereConditions = GetFilterConditions(_Criteria)
        Return GetDatatablePagination(whereConditions, DoctorCode, pageIndex, pageSize)
    End Function
End Class
