' Reads patient clinical records from an Oracle database over OLE DB and returns each result set
' as a DataTable. Every method follows the same path: it creates an AppSettings object, reads the
' clinical schema prefix and the connection string from it, and opens a connection. It then builds
' SQL with the prefix placed before the clinical table name and positional ? placeholders, binds
' the arguments in order, and loads the reader into a DataTable. On any exception the method
' writes the method name, message and source through SaveTextToFile and returns Nothing, so
' callers must test for Nothing instead of catching errors.
Imports System.Data.OleDb
Public Class MigratedDataDAL
    ''' <summary>
    ''' Schema prefix placed before clinical table names; every method reassigns it from AppSettings
    ''' before building its SQL, so the stored value is only the one read by the latest call.
    ''' </summary>
    Dim sclinicalUser As String = ""
    ''' <summary>
    ''' Returns outside nurse assessment rows for one patient, visit and doctor, with the name of
    ''' the user who entered each row.
    ''' </summary>
    Function GetNurseAssessment(ByVal PtNo As String, ByVal VscSlno As String, ByVal docode As String) As DataTable
        Dim oleDbConn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim oStringBuilder As New AppSettings
        Dim strSql As String = ""
        Try
            sclinicalUser = oStringBuilder.GetClinicalUser()
            oleDbConn.ConnectionString = oStringBuilder.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn


            strSql = "select NA_SLNO, VSC_SLNO, NAC_CHIEFCOMP, NAC_NURSINGNOTES, NAC_PASTHIST, NAC_FAMILYHIST, NAC_MEDICATIONHIST, NAC_ALLERGY "
            ' nvl uses the user's real name and falls back to the login name when the real name is
            ' null.
            strSql += "  ,NAD_EDTDATE,nvl(users.USC_REALNAME,users.USC_NAME) USERNAME "
            strSql += "  From  "
            ' The prefix is concatenated with no separator, so a schema prefix must carry its own
            ' trailing dot; Users is left unqualified.
            strSql += " " & sclinicalUser & "Nurse_AssessmentOutside,Users  "
            strSql += "  where  "
            ' The Oracle (+) marks USERS as the optional side, so assessment rows with no matching
            ' user are still returned, with a null USERNAME.
            strSql += "  Nurse_AssessmentOutside.us_code=USERS.US_CODE(+) "
            ' OLE DB placeholders are positional: the names given to AddWithValue below are
            ' ignored, and the add order must match PT_NO, VSC_SLNO, DO_CODE here.
            strSql &= "  AND PT_NO=? "
            strSql &= "  AND VSC_SLNO=? "
            strSql &= "  AND Nurse_AssessmentOutside.DO_CODE=?  "

            oleDbCmd.CommandText = strSql
            ' If(PtNo, "") turns a Nothing argument into an empty string, so the parameter is
            ' always bound with a value.
            oleDbCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbCmd.Parameters.AddWithValue("@VscSlno", If(VscSlno, ""))
            oleDbCmd.Parameters.AddWithValue("@docode", If(docode, ""))
            ' Load reads every row into oDT before the reader closes, so the table stays usable
            ' after the connection is disposed in Finally.
            Using oleDbDataReader As OleDbDataReader = oleDbCmd.ExecuteReader
                oDT.Load(oleDbDataReader)
            End Using
            Return oDT
        Catch ex As Exception
            oStringBuilder.SaveTextToFile("MigratedDataDAL ; " _
                    & "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                    & ", Exception Name: " & ex.Message _
                    & " Exception Source : " & ex.Source, Nothing, "", "")
            ' Nothing, not an empty table, signals failure; the error is only logged.
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are released on
            ' success and on failure.
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns outside outpatient consultation rows for one patient, visit and doctor, with the
    ''' entering user's name and a formatted doctor name.
    ''' </summary>
    Function GetTreatmentSummary(ByVal PtNo As String, ByVal VscSlno As String, ByVal docode As String) As DataTable
        Dim oleDbConn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim oStringBuilder As New AppSettings
        Dim strSql As String = ""
        Try
            sclinicalUser = oStringBuilder.GetClinicalUser()
            oleDbConn.ConnectionString = oStringBuilder.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn


            strSql = "select OPN_KEY, VSC_SLNO, OPC_CHIEFCOMP, OPC_HOPRESENTILLNESS, OPC_HOPASTILLNESS,"
            strSql += "  OPC_CLINICALEXAMINATION, OPC_TREATMENTPLAN, OPC_INVGSTORDER, OPC_PRESCRIPTION, "
            ' DOCNAME example: with no salutation alias and DOC_NAME 'ABC', nvl gives 'Dr',
            ' initcap gives 'Abc', and the result is 'Dr.Abc'.
            strSql += "  OPD_EDTDATE,nvl(users.USC_REALNAME,users.USC_NAME) USERNAME,initcap(nvl(SALUTATION.SAC_ALIAS,'Dr')) ||'.'||initcap(DOCTOR.DOC_NAME) DOCNAME "
            strSql += "  ,opc_GeneralNotes,OPC_DIAGNOSIS "
            strSql += "  From  "
            strSql += " " & sclinicalUser & "OPPatientConsultOutside,Users,DOCTOR,salutation  "
            strSql += "  where  "
            strSql += "  OPPatientConsultOutside.us_code=USERS.US_CODE(+) "
            ' The outer joins chain, so when no doctor matches, the salutation is also null and
            ' DOCNAME becomes 'Dr.' because Oracle treats a null operand of || as empty.
            strSql += "  AND  OPPatientConsultOutside.DO_CODE=DOCTOR.DO_CODE(+) "
            strSql += "  AND  DOCTOR.sa_code=SALUTATION.SA_CODE(+) "
            strSql &= "  AND OPPatientConsultOutside.PT_NO=? "
            strSql &= "  AND OPPatientConsultOutside.VSC_SLNO=? "
            strSql &= "  AND OPPatientConsultOutside.DO_CODE=?  "


            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbCmd.Parameters.AddWithValue("@VscSlno", If(VscSlno, ""))
            oleDbCmd.Parameters.AddWithValue("@docode", If(docode, ""))
            Using oleDbDataReader As OleDbDataReader = oleDbCmd.ExecuteReader
                oDT.Load(oleDbDataReader)
            End Using
            Return oDT
        Catch ex As Exception
            oStringBuilder.SaveTextToFile("MigratedDataDAL ; " _
                    & "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                    & ", Exception Name: " & ex.Message _
                    & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns outside inpatient consultation rows for one patient and inpatient number; unlike the
    ''' outpatient query it joins no user or doctor tables.
    ''' </summary>
    Function GetIPTreatmentSummary(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim oleDbConn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim oStringBuilder As New AppSettings
        Dim strSql As String = ""
        Try
            sclinicalUser = oStringBuilder.GetClinicalUser()
            oleDbConn.ConnectionString = oStringBuilder.GetConnectionString()
            oleDbConn.Open()
            oleDbCmd.Connection = oleDbConn


            strSql = "select OPN_KEY, Ip_No,ipc_DoctorNotes,ipc_InvgstOrder,ipc_Prescription,IPD_EDTDATE,IPC_DIAGNOSIS "
            strSql += "  From  "
            ' No trailing space follows the table name, but the next fragment begins with spaces,
            ' so the words stay separated.
            strSql += " " & sclinicalUser & "IPPatientConsultOutside"
            strSql += "  where  "
            strSql &= "  IPPatientConsultOutside.PT_NO=? "
            strSql &= "  AND IPPatientConsultOutside.Ip_no=? "


            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbCmd.Parameters.AddWithValue("@IpNo", If(IpNo, ""))
            Using oleDbDataReader As OleDbDataReader = oleDbCmd.ExecuteReader
                oDT.Load(oleDbDataReader)
            End Using
            Return oDT
        Catch ex As Exception
            oStringBuilder.SaveTextToFile("MigratedDataDAL ; " _
                    & "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
                    & ", Exception Name: " & ex.Message _
                    & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns coded diagnoses for a patient, newest first, with the ICD description and the
    ''' entering user's name.
    ''' </summary>
    Function GetIpDiagnosis(ByVal PtNo As String, ByVal IpNo As String) As DataTable
        Dim oStringBuilder As New AppSettings
        Dim oleDbConn As New OleDbConnection
        Dim oleDbCmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim strSql As String = ""
        Try
            oleDbConn.ConnectionString = oStringBuilder.GetConnectionString()
            oleDbConn.Open()
            sclinicalUser = oStringBuilder.GetClinicalUser()
            oleDbCmd.Connection = oleDbConn


            ' The value passed as IpNo is bound to the second placeholder, which compares it with
            ' A.VSC_SLNO.
            strSql = "   SELECT A.OPN_KEY,"
            strSql += " A.VSC_SLNO,"
            strSql += " A.PT_NO,"
            strSql += " A.DO_CODE,"
            ' Null report type and primary flags both default to 2, so a diagnosis with no primary
            ' flag sorts after one flagged 1 under ICD_LEVEL ASC.
            strSql += " NVL (A.ODN_REPORT, 2) ICD_TYPE,"
            strSql += " A.ICD_CODE,"
            strSql += " NVL (A.PRIMARY, 2) ICD_LEVEL,"
            strSql += " B.ICC_DESC ICD_DESC,"
            strSql += " A.ICD_VERSION,"
            strSql += " DGCAT_CODE,"
            strSql += " B.ICC_VERSION,"
            strSql += " B.ICC_ORGICDCODE,"
            strSql += " InitCap(NVL(USERS.USC_REALNAME,USERS.USC_NAME)) USERNAME, "
            ' Dates come back as 12-hour text strings, not date values; a null status reads 'N',
            ' and ENTDATE has its time part removed by trunc.
            strSql += " to_char(A.IPD_STARTDATE,'dd/mm/yyyy hh:mi:ss AM') STARTDATE,NVL(A.IPC_STATUS,'N') STATUS,to_char(A.IPD_ENDDATE,'dd/mm/yyyy hh:mi:ss AM') ENDDATE,A.IPN_SLNO,trunc(A.ENT_DATE) ENTDATE "
            strSql += " FROM " & sclinicalUser & "IPDIAGNOSIS A,"
            strSql += "     ICDSCODES B,"
            strSql += "    USERS   "
            ' The ICD description is matched on both code and version through outer joins, so a
            ' diagnosis with no matching ICD entry keeps a null ICD_DESC.
            strSql += "    WHERE     A.ICD_CODE = B.IC_CODE(+)"
            strSql += "          AND A.PT_NO = ?"
            strSql += "          AND A.VSC_SLNO = ?"
            strSql += "          AND A.ICD_CODE is not null "
            ' A null user code is replaced with 'N' before the outer join to USERS; the row is
            ' kept either way.
            strSql += "          AND NVL(A.US_CODE,'N')=USERS.US_CODE(+)"
            strSql += "         AND A.ICD_VERSION = B.ICC_VERSION(+) "
            ' Within the same entry time, ascending ICD_LEVEL puts level 1 before the defaulted
            ' level 2.
            strSql += "         ORDER BY A.ENT_DATE DESC,ICD_LEVEL ASC"
            oleDbCmd.CommandText = strSql
            oleDbCmd.Parameters.AddWithValue("@PtNo", If(PtNo, ""))
            oleDbCmd.Parameters.AddWithValue("@IpNo", If(IpNo, ""))
            Using oleDbDataReader As OleDbDataReader = oleDbCmd.ExecuteReader
                oDT.Load(oleDbDataReader)
            End Using
            Return oDT
        Catch ex As Exception
            oStringBuilder.SaveTextToFile("MigratedDataDAL ; " _
               & "Method Name : " & System.Reflection.MethodBase.GetCurrentMethod().Name _
               & ", Exception Name: " & ex.Message _
               & " Exception Source : " & ex.Source, Nothing, "", "")
            Return Nothing
        Finally
            oleDbCmd.Dispose()
            oleDbConn.Dispose()
        End Try
    End Function

End Class
