' Reads patient details, recent visits, file categories and attached patient files from an Oracle
' database over OleDb, and records newly attached files. Each method opens its own connection from
' AppSettings.GetConnectionString, builds SQL text with positional ? placeholders, and loads the
' result into a DataTable. OleDb binds parameters by position, so each method adds its parameters
' in the same order as their placeholders appear in the final SQL text. Every method disposes its
' command and connection in Finally. On any exception the error is logged through
' AppSettings.SaveTextToFile together with the current request URL, which assumes a live web
' request. After logging, the readers return Nothing and the writer returns False.
Imports System.Data.SqlClient
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.HMS
Partial Public Class LabResultDAL
   ''' <summary>
   ''' Returns the patient row or rows for PatientId, with lookup descriptions added through Oracle
   ''' (+) outer joins. The result has a different column set when Type is "IP", so callers must
   ''' read only the columns of the branch they asked for.
   ''' </summary>
   Public Function GetPatientByIdforLb(ByVal PatientId As String, Optional ByVal Type As String = "", Optional ByVal IPNO As String = "") As DataTable
      Dim appset As New AppSettings
      Dim oConnection As New OleDb.OleDbConnection
      Dim oCommand As New OleDb.OleDbCommand
      Dim ordDetDataTable As New DataTable
      Dim strsql As String = ""
      Try

         oConnection.ConnectionString = appset.GetConnectionString
         oConnection.Open()
         oCommand.Connection = oConnection
         ' The comparison is exact and case-sensitive. Any other value, including the default ""
         ' or "ip", takes the outpatient branch.
         If Type = "IP" Then

            strsql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,"
            strsql = strsql + "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO,NVL(A.PTC_CRLIMITPTNO, A.PT_NO) PTC_CRLIMITPTNO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
            strsql = strsql + "P.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, P.PTC_SEX PTC_SEX, P.PTD_DOB PTD_DOB, nvl(P.PTN_DAYAGE,0) PTN_DAYAGE,  "
            ' Builds the age text from the admission's age parts and leaves out any part that is
            ' zero. For example, year 5, month 0 and day 3 gives '5Y ' + '' + '3D ' = '5Y 3D '.
            ' This works because Oracle treats '' as NULL in concatenation.
            strsql = strsql + "   decode(nvl(P.PTN_YEARAGE,0),0,'',P.PTN_YEARAGE ||'Y ') || decode(nvl(P.PTN_MONTHAGE,0),0,'',P.PTN_MONTHAGE || 'M ') || decode(nvl(P.PTN_DAYAGE,0),0,'',P.PTN_DAYAGE ||'D ') as PtAge,"
            strsql = strsql + "nvl(P.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(P.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, P.PTC_LOADD1 PTC_LOADD1,  "
            strsql = strsql + "P.PTC_LOADD2 PTC_LOADD2, P.PTC_LOADD3 PTC_LOADD3, P.PTC_LOADD4 PTC_LOADD4, P.PTC_LOPIN PTC_LOPIN,  "
            strsql = strsql + " A.PTC_PRADD1 PTC_PRADD1, "
            strsql = strsql + " A.PTC_PRADD2  PTC_PRADD2, "
            strsql = strsql + " A.PTC_PRADD3 PTC_PRADD3, "
            strsql = strsql + " A.PTC_PRADD4 PTC_PRADD4, "
            strsql = strsql + " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
            strsql = strsql + " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
            strsql = strsql + " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
            strsql = strsql + " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
            strsql = strsql + "A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
            strsql = strsql + "D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
            strsql = strsql + "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
            strsql = strsql + "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
            strsql = strsql + "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
            strsql = strsql + "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
            strsql = strsql + "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
            strsql = strsql + " K.REC_DESC KinRelation, J.DOC_NAME LastVisitedDoctor,   "
            strsql = strsql + " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
            strsql = strsql + "A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5 ,P.BD_CODE bedcode,P.IPD_DATE ADMITDATE,A.PT_CODE, A.BG_CODE,A.PTC_PTTYPE,A.Ptc_Type,A.PTN_REGFEE, P.IP_NO,P.DO_CODE DOCCODE,P.IPD_DISC DDate, A.PTC_MRDSERNO,NVL(V.INC_DESC,'') InsuranceName,NVL(V.INC_PAYERID,'') PayerID,NVL(R.NSC_DESC,'') NurStation  "
            strsql = strsql + "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O,IPADMISS P,state st,INSURANCEMASTER V,NURSTATION R,BED S  "
            strsql = strsql + "Where   "
            strsql = strsql + "A.SA_CODE=B.SA_CODE(+)  "
            strsql = strsql + "and A.RG_CODE=C.RG_CODE(+)  "
            strsql = strsql + "and A.RL_CODE=D.RL_CODE(+)   "
            strsql = strsql + "and A.US_CODE=F.US_CODE(+)  "
            strsql = strsql + "and A.MS_CODE=G.MS_CODE(+)   "
            strsql = strsql + "and A.IS_CODE=H.IS_CODE(+)   "
            strsql = strsql + "and A.OC_CODE=I.OC_CODE(+)  "
            strsql = strsql + " and A.RE_CODE = K.RE_CODE(+)  "
            strsql = strsql + " and A.PTC_LADOCODE = J.DO_CODE(+) "
            strsql = strsql + " and A.BG_CODE = L.BG_CODE(+) "
            strsql = strsql + " and A.OR_CODE = O.OR_CODE(+) "
            ' These three joins have no (+), so they are inner joins. A patient without an
            ' IPADMISS row, or whose admission bed has no BED or NURSTATION match, yields no rows
            ' in this branch.
            strsql = strsql + " and A.PT_NO = P.PT_NO "
            strsql = strsql + " and st.st_code(+) = A.st_code "
            strsql = strsql + " AND A.IN_CODE = V.IN_CODE(+) "
            strsql = strsql + " AND P.bd_code = S.bd_code "
            strsql = strsql + " AND S.ns_code = R.ns_code "
            ' The single placeholder binds one value. A Nothing PatientId is sent as "", which
            ' matches no patient.
            strsql = strsql + "and A.PT_NO IN(?)"
            oCommand.Parameters.AddWithValue("PT_NO", If(PatientId, ""))
            strsql = strsql + " and E.HO_CODE(+) = A.PTC_MHCODE "
            ' With no IPNO, every admission of the patient is returned, one row each. IP_NO is
            ' bound second because its ? comes after the PT_NO one in the text.
            If IPNO <> "" Then
               strsql = strsql + "and P.IP_NO=?"
               oCommand.Parameters.AddWithValue("IP_NO", IPNO)
            End If
         Else
            ' In this branch the name, sex, birth date, age and local address come from PATIENT
            ' itself instead of IPADMISS. Visit and registration columns such as VSC_SLNO,
            ' RPC_SLNO and PTN_TOTAL are included, but bed, admission and nursing-station columns
            ' are not.
            strsql = " SELECT E.HO_CODE PT_MH_CODE,A.SA_CODE SalutationCode,ptc_guardian,ptc_mothername,ptc_fathername,A.st_code,st.ST_DESC,A.FIRSTNAME ,"
            strsql = strsql + "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO,NVL(A.PTC_CRLIMITPTNO, A.PT_NO) PTC_CRLIMITPTNO, A.PTD_DATE PTD_DATE, B.SA_CODE SA_CODE, B.SAC_ALIAS PTC_TITLE,  "
            strsql = strsql + "A.PTC_PTNAME PTC_PTNAME, A.PTC_TYPE, A.PTC_SEX PTC_SEX, A.PTD_DOB PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  "
            strsql = strsql + "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            strsql = strsql + "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  "
            strsql = strsql + "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "
            strsql = strsql + "   A.PTC_PRADD1 PTC_PRADD1, "
            strsql = strsql + " A.PTC_PRADD2  PTC_PRADD2, "
            strsql = strsql + " A.PTC_PRADD3 PTC_PRADD3, "
            strsql = strsql + " A.PTC_PRADD4 PTC_PRADD4, "
            strsql = strsql + " A.PTC_PRPIN PRPIN, A.PTC_KINCONTACTNO,"
            strsql = strsql + " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE, "
            strsql = strsql + " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
            strsql = strsql + " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_NAME BLOODGROUP,L.BGC_ALIAS BLGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
            strsql = strsql + "A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, A.PTC_EMAIL PTC_EMAIL, C.RGC_DESC REGION,  "
            strsql = strsql + "D.RLC_DESC RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
            strsql = strsql + "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
            strsql = strsql + "A.PTC_FOREIGNER PTC_FOREIGNER, A.PTC_NATIONALITY PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
            strsql = strsql + "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
            strsql = strsql + "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
            strsql = strsql + "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, I.OCC_DESC Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
            strsql = strsql + " K.REC_DESC KinRelation, J.DOC_NAME LastVisitedDoctor,   "
            strsql = strsql + " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,O.ORC_DESC ORGANISATION,A.PT_CODE as PTCODE,A.PTC_EMPID EmployeeID, "
            strsql = strsql + "A.ptc_docname RefDoctor, A.ptc_hosname RefFrom, A.ptc_desig PtDesignation, A.PTC_PRADD5 PTC_PRADD5,A.DO_CODE,VSC_SLNO,RPC_SLNO,A.PT_CODE,A.PTC_PTTYPE,A.PTN_REGFEE,A.PTN_TOTAL,A.PTC_INHOUSE, A.PTC_MRDSERNO,NVL(V.INC_DESC,'') InsuranceName,NVL(V.INC_PAYERID,'') PayerID "
            strsql = strsql + "FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,HOSPITAL E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O,state st,INSURANCEMASTER V  "
            strsql = strsql + "Where   "
            strsql = strsql + "A.SA_CODE=B.SA_CODE(+)  "
            strsql = strsql + "and A.RG_CODE=C.RG_CODE(+)  "
            strsql = strsql + "and A.RL_CODE=D.RL_CODE(+)   "
            strsql = strsql + "and A.US_CODE=F.US_CODE(+)  "
            strsql = strsql + "and A.MS_CODE=G.MS_CODE(+)   "
            strsql = strsql + "and A.IS_CODE=H.IS_CODE(+)   "
            strsql = strsql + "and A.OC_CODE=I.OC_CODE(+)  "
            strsql = strsql + " and A.RE_CODE = K.RE_CODE(+)  "
            strsql = strsql + " and A.PTC_LADOCODE = J.DO_CODE(+) "
            strsql = strsql + " and A.BG_CODE = L.BG_CODE(+) "
            strsql = strsql + " and A.OR_CODE = O.OR_CODE(+) "
            strsql = strsql + " and st.st_code(+) = A.st_code "
            strsql = strsql + " AND A.IN_CODE = V.IN_CODE(+) "
            strsql = strsql + "   and A.PT_NO IN(?)"
            oCommand.Parameters.AddWithValue("PT_NO", If(PatientId, ""))
            strsql = strsql + " and E.HO_CODE(+) = A.PTC_MHCODE "
         End If
         ' The command text is set only after every clause has been appended, so the placeholder
         ' order is final at this point.
         oCommand.CommandText = strsql
         Using oDataReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
            ordDetDataTable.Load(oDataReader)
         End Using
         oConnection.Close()
         Return ordDetDataTable
      Catch ex As Exception
         appset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         ' Returns Nothing rather than an empty table, so callers must tell a failure apart from
         ' "no patient found".
         Return Nothing
      Finally
         oCommand.Dispose()
         oConnection.Dispose()
      End Try
   End Function
   ''' <summary>
   ''' Returns the latest non-cancelled visit of a patient in the hospital held in the session. The
   ''' table has one row with VSC_SLNO and VSD_DATE, or no rows when the patient has no such visit.
   ''' </summary>
   Public Function GetLastVisitNo(ByVal ptcode As String) As DataTable
      Dim appset As New AppSettings
      Dim oConnection As New OleDb.OleDbConnection
      Dim oCommand As New OleDb.OleDbCommand
      Dim ordDetDataTable As New DataTable
      Dim strsql As String = ""
      Try

         oConnection.ConnectionString = appset.GetConnectionString
         oConnection.Open()
         oCommand.Connection = oConnection
         strsql = " SELECT VSC_SLNO,  "
         strsql = strsql + "       VSD_DATE  "
         strsql = strsql + "FROM   (SELECT ROW_NUMBER()  "
         strsql = strsql + "                 OVER(  "
         ' Ranks visits newest first. On a date tie the higher serial wins: visits 10 and 12 on
         ' the same day give 12 the rank 1.
         strsql = strsql + "                   ORDER BY VSD_DATE DESC, VSC_SLNO DESC) SLNO,  "
         strsql = strsql + "               VSC_SLNO,  "
         strsql = strsql + "               VSD_DATE  "
         strsql = strsql + "        FROM   VISITMAST  "
         strsql = strsql + "        WHERE  PT_NO = ?  "
         oCommand.Parameters.AddWithValue("PT_NO", ptcode.Trim)
         ' Cancelled visits, marked by a non-null VSC_CANCEL, are never ranked, so the latest one
         ' can't be returned.
         strsql = strsql + "               AND VSC_CANCEL IS NULL  "
         strsql = strsql + "               AND MH_CODE = ?)  "
         ' Requires a web session holding "HoCode". If that entry is missing, ToString throws and
         ' the method returns Nothing.
         oCommand.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode").ToString.Trim)
         ' Only the top-ranked row survives the filter, so at most one row is returned.
         strsql = strsql + "WHERE  SLNO = 1 "
         oCommand.CommandText = strsql
         Using oDataReader As OleDb.OleDbDataReader = oCommand.ExecuteReader()
            ordDetDataTable.Load(oDataReader)
         End Using
         oConnection.Close()
         Return ordDetDataTable
      Catch ex As Exception
         appset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Return Nothing
      Finally
         oCommand.Dispose()
         oConnection.Dispose()
      End Try
   End Function


   ''' <summary>
   ''' Lists the active file categories, PHY_SLNO and PHY_DESC, for one category type. The PHY_SLNO
   ''' values are what UpdateFileToPatientFiles stores on each file and what GetOutsideAttachedFile
   ''' filters on.
   ''' </summary>
   Public Function GetPatientFileCategory(ByVal Type As String) As DataTable
      Dim appset As New AppSettings
      Dim oConnection As New OleDb.OleDbConnection
      Dim oCommand As New OleDb.OleDbCommand
      Dim ordDetDataTable As New DataTable
      Dim oDataReader As OleDb.OleDbDataReader
      Dim strsql As String = ""
      Try
         oConnection.ConnectionString = appset.GetConnectionString
         oConnection.Open()
         ' sClinicalUser is not declared in this method, so this assignment updates state held
         ' outside it before the value is used as the table-name prefix.
         sClinicalUser = appset.GetClinicalUser
         oCommand.Connection = oConnection
         ' Only categories with PHY_STATUS 'Y' are listed, and an unknown type gives an empty
         ' table.
         strsql = "SELECT PHY_SLNO,PHY_DESC FROM " & sClinicalUser & "PHYCATEGORYMAST WHERE PCC_TYPE=? AND PHY_STATUS='Y'"
         ' A Nothing Type is sent as "", so the query returns no categories instead of failing.
         oCommand.Parameters.AddWithValue("PCC_TYPE", If(Type, ""))
         oCommand.CommandText = strsql
         oDataReader = oCommand.ExecuteReader()
         Using oDataReader
            ordDetDataTable.Load(oDataReader)
         End Using
         oConnection.Close()
         Return ordDetDataTable

      Catch ex As Exception
         appset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Return Nothing
      Finally
         oCommand.Dispose()
         oConnection.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Inserts one PATIENTFILES row for the attachment described in the DTO and flags the patient as
   ''' scanned. Both statements run in one transaction, so either both are saved or neither is.
   ''' Returns True on commit and False after a rollback.
   ''' </summary>
   Public Function UpdateFileToPatientFiles(ByVal LbAttachemntsDTO As Core.LabAttachmentsDTO) As Boolean
      Dim appset As New AppSettings
      Dim oConnection As New OleDb.OleDbConnection
      Dim oCommand As New OleDb.OleDbCommand
      Dim oTran As OleDb.OleDbTransaction = Nothing
      Dim oDbDAL As ClassDbFunctions = New ClassDbFunctions()
      Dim strsql As String = ""
      Dim AffectedRows As Integer
      Try
         oConnection.ConnectionString = appset.GetConnectionString
         oConnection.Open()
         oCommand.Connection = oConnection
         ' The transaction has to be attached to the command before the lock statement. The lock,
         ' the id read, the insert and the update all share it.
         oTran = oConnection.BeginTransaction
         oCommand.Transaction = oTran

         ' The table is locked until commit or rollback so the next PFID is read inside the same
         ' transaction. An empty table gives 0+1 = 1; otherwise the result is the highest PFID plus one.
         oCommand.CommandText = " LOCK TABLE PATIENTFILES IN EXCLUSIVE MODE "
         oCommand.ExecuteNonQuery()
         strsql = " select nvl(max(PFID),0)+1 MaxSlNo from PATIENTFILES "
         oCommand.CommandText = strsql
         ' The new id is written back into the DTO, so the caller can read it. After a later
         ' failure and rollback the DTO still holds this id, even though no row with it exists.
         LbAttachemntsDTO.PFID = oCommand.ExecuteScalar
         With LbAttachemntsDTO
            ' The statement uses @names, and each one is swapped for ? just before its parameter
            ' is added. This keeps the parameters in placeholder order, which OleDb needs because
            ' it ignores the names.
            strsql = "INSERT INTO PATIENTFILES(PFID,FILENAME,DOCDATE,US_CODE,ED_DATE,FILESIZE,FILETYPE,PHY_SLNO,PT_NO,FTP_FILENAME,BMC_SLNO,BMC_CNT,"
            ' DOCDATE and DOCTODATE get today's date with the time cut off by TRUNC. ED_DATE keeps
            ' the full current timestamp.
            strsql = strsql + " PD_CODE,DOCTODATE,PHY_DESC,TSC_PDCODESUB,PFC_ALLBILLATTACHED) VALUES( @PFID,@FILENAME,TRUNC(SYSDATE),@US_CODE,SYSDATE,@FILESIZE,@FILETYPE,"
            strsql = strsql + " @PHY_SLNO,@PT_NO,@FTP_FILENAME,@BMC_SLNO,@BMC_CNT,@PD_CODE,TRUNC(SYSDATE),@PHY_DESC,@TSC_PDCODESUB,@PFC_ALLBILLATTACHED)"
            strsql = strsql.Replace("@PFID", "?")
            ' Prefixing "" turns the value into a string, and a Nothing value becomes "".
            oCommand.Parameters.AddWithValue("PFID", "" & .PFID)
            ' Matching includes the @, so this replace leaves @FTP_FILENAME alone: there the text
            ' FILENAME follows an underscore, not an @.
            strsql = strsql.Replace("@FILENAME", "?")
            oCommand.Parameters.AddWithValue("FILENAME", .FileName)
            strsql = strsql.Replace("@US_CODE", "?")
            oCommand.Parameters.AddWithValue("US_CODE", "" & .UserCode)
            ' FILESIZE is written into the SQL text as a literal rather than bound, so no
            ' parameter is added for it and the later parameters keep their positions.
            strsql = strsql.Replace("@FILESIZE", "" & .FileSize & "")
            strsql = strsql.Replace("@FILETYPE", "?")
            oCommand.Parameters.AddWithValue("FILETYPE", "" & .FileType)
            strsql = strsql.Replace("@PHY_SLNO", "?")
            oCommand.Parameters.AddWithValue("PHY_SLNO", "" & .PhySlno)
            strsql = strsql.Replace("@PT_NO", "?")
            oCommand.Parameters.AddWithValue("PT_NO", "" & .PtNo)
            strsql = strsql.Replace("@FTP_FILENAME", "?")
            oCommand.Parameters.AddWithValue("FTP_FILENAME", .FTPFileName)
            strsql = strsql.Replace("@BMC_SLNO", "?")
            oCommand.Parameters.AddWithValue("BMC_SLNO", "" & .BmcSlno)
            strsql = strsql.Replace("@BMC_CNT", "?")
            oCommand.Parameters.AddWithValue("BMC_CNT", "" & .BmcCnt)
            strsql = strsql.Replace("@PD_CODE", "?")
            oCommand.Parameters.AddWithValue("PD_CODE", "" & .MainPdCode)
            strsql = strsql.Replace("@PHY_DESC", "?")
            oCommand.Parameters.AddWithValue("PHY_DESC", .PhyDescription)
            strsql = strsql.Replace("@TSC_PDCODESUB", "?")
            oCommand.Parameters.AddWithValue("TSC_PDCODESUB", "" & .SubPdCode)
            strsql = strsql.Replace("@PFC_ALLBILLATTACHED", "?")
            oCommand.Parameters.AddWithValue("PFC_ALLBILLATTACHED", "" & .AllProcedureBill)
            oCommand.CommandText = strsql
            AffectedRows = oCommand.ExecuteNonQuery

            ' The same command object is reused. Without clearing, the eleven insert parameters
            ' would still be bound, and the first of them would fill the update's single
            ' placeholder.
            oCommand.Parameters.Clear()
            ' PTN_SFNPATHID is written into the text from ftpFilePathID, and pt_no is the only
            ' bound value.
            strsql = " update patient set PTC_SCANNED='Y',PTN_SFNPATHID=" & .ftpFilePathID & " where pt_no=?"
            oCommand.Parameters.AddWithValue("pt_no", "" & .PtNo)
            oCommand.CommandText = strsql
            oCommand.ExecuteNonQuery()
         End With


         oTran.Commit()
         oConnection.Close()
         Return True
      Catch ex As Exception
         ' The rollback undoes the insert if the update failed. oTran is Nothing when the failure
         ' happened before BeginTransaction, for example when the connection could not be opened.
         If oTran IsNot Nothing Then oTran.Rollback()
         appset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         Return False
      Finally
         oCommand.Dispose()
         oConnection.Dispose()
      End Try
   End Function


   ''' <summary>
   ''' Returns the files attached to a bill entry, with each file's FTP name and the TSC_CHECKED
   ''' value from its matching test result. Files flagged as attached to the whole bill are also
   ''' included, whatever their count or procedure codes.
   ''' </summary>
   Public Function GetOutsideAttachedFile(ByVal BmcSlno As String, ByVal BmcCnt As String, ByVal PdCode As String, ByVal PdCodeSub As String, ByVal sPhySlno As String) As DataTable
      Dim appset As New AppSettings
      Dim oConnection As New OleDb.OleDbConnection
      Dim oCommand As New OleDb.OleDbCommand
      Dim ordDetDataTable As New DataTable
      Dim oDataReader As OleDb.OleDbDataReader
      Dim strsql As String = ""
      Dim strsqlStat As String = ""
      Try
         oConnection.ConnectionString = appset.GetConnectionString
         oConnection.Open()
         oCommand.Connection = oConnection

         strsql = "  SELECT PATIENTFILES.PFID,  "
         strsql = strsql + "       FILENAME,   "
         strsql = strsql + "       PATIENTFILES.FTP_FILENAME,TESTRESULT.TSC_CHECKED  "
         strsql = strsql + "FROM   PATIENTFILES,TESTRESULT  "
         ' BMC_SLNO must always match. Each of the next three conditions can instead be met by
         ' PFC_ALLBILLATTACHED being 'Y', and a null flag counts as 'N'.
         strsql = strsql + "WHERE  PATIENTFILES.BMC_SLNO =? AND  (PATIENTFILES.BMC_CNT=? OR NVL(PATIENTFILES.PFC_ALLBILLATTACHED,'N')='Y')  "
         oCommand.Parameters.AddWithValue("BMC_SLNO", If(BmcSlno, ""))
         oCommand.Parameters.AddWithValue("BMC_CNT", If(BmcCnt, ""))
         strsql = strsql + "       AND (PATIENTFILES.PD_CODE=? OR NVL(PATIENTFILES.PFC_ALLBILLATTACHED,'N')='Y')  "
         oCommand.Parameters.AddWithValue("PD_CODE", If(PdCode, ""))
         strsql = strsql + "       AND (PATIENTFILES.TSC_PDCODESUB=? or nvl(PATIENTFILES.PFC_ALLBILLATTACHED,'N')='Y')  "
         oCommand.Parameters.AddWithValue("TSC_PDCODESUB", If(PdCodeSub, ""))
         ' This is an inner join on the file's own keys. A file with no TESTRESULT row for its
         ' BMC_SLNO, BMC_CNT and TSC_PDCODESUB is left out, and a file that matches several
         ' TESTRESULT rows appears once per match.
         strsql = strsql + "       and TESTRESULT.BMC_SLNO = PATIENTFILES.BMC_SLNO and TESTRESULT.BMC_CNT = PATIENTFILES.BMC_CNT "
         strsql = strsql + "       and TESTRESULT.TSC_PDCODESUB = PATIENTFILES.TSC_PDCODESUB "
         ' Val reads the leading number of the trimmed text: "12" and "12x" both give 12, and text
         ' with no leading digits gives 0. A Nothing sPhySlno makes Trim throw, and the method
         ' then returns Nothing.
         strsql = strsql + "       AND PATIENTFILES.PHY_SLNO=" & Val(sPhySlno.Trim) & "  "

         oCommand.CommandText = strsql
         oDataReader = oCommand.ExecuteReader()
         Using oDataReader
            ordDetDataTable.Load(oDataReader)
         End Using
         oConnection.Close()
         Return ordDetDataTable
      Catch ex As Exception
         appset.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name + " : " + System.Reflection.MethodInfo.GetCurrentMethod.Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         ' Returns Nothing on any failure. An empty table instead means the query ran and found no
         ' attached files.
         Return Nothing
      Finally
         oCommand.Dispose()
         oConnection.Dispose()
      End Try
   End Function

End Class
