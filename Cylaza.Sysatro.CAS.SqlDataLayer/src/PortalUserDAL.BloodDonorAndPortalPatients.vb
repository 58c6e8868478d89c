' Data access for the patient portal's blood bank and family-member features: it marks test
' results as viewed, reads blood bank defaults, registers donors, and lists appointment doctors,
' consultations, outlets and bill counters. It also adds patients to a portal account and reads
' them back. Each method opens its own OleDb connection from AppSettings.GetConnectionString, runs
' Oracle SQL with positional ? parameters, and disposes command and connection in Finally. Writers
' run all their statements in one transaction, commit after the last statement succeeds and roll
' back in Catch. Failures are logged through AppSettings.SaveTextToFile rather than rethrown, so
' callers get False or Nothing instead of an exception.
Imports System.Data.OleDb


Imports System.Web

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class PortalUserDAL

    ''' <summary>
    ''' Marks each result row in DtData as viewed in the portal and stamps it with the database
    ''' time, all inside one transaction. DtData must carry the columns BmcSlno, BmcCnt, PdCode and
    ''' PdSubCode. A missing column or any failed update rolls back every row already updated and
    ''' returns False. An empty table runs no update, still commits and returns True. The Boolean
    ''' result is returned boxed as Object.
    ''' </summary>
    Public Function UpdateTestResultView(ByVal DtData As DataTable, Optional ByVal multidbclinic As String = "N", Optional ByVal mhcode As String = "") As Object
        Dim oAppSettings As New AppSettings
        Dim objOleDb As ClassDbFunctions
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim strSQL As String = ""
        objOleDb = New ClassDbFunctions
        ' Declared outside Try so that Catch can see it. It stays Nothing if opening the
        ' connection fails, which is why the rollback checks for Nothing first.
        Dim oTrans As OleDbTransaction
        Try
            Dim intRows As Integer

            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()

            ' A command on a connection with a pending local transaction must be enlisted in that
            ' transaction, or OleDb refuses to execute it.
            oCmd.Transaction = oTrans
            For iCount As Integer = 0 To DtData.Rows.Count - 1
                ' The SQL text is the same for every row; only the four bound values change on
                ' each pass.
                strSQL = "UPDATE TESTRESULT SET TSC_PORTALVIEWED='Y',TSD_PORTALVIEWTIME =SYSDATE "
                strSQL += " WHERE "
                strSQL += "        BMC_SLNO=? "
                strSQL += "    AND BMC_CNT=? "
                strSQL += "    AND PD_CODE=? "
                strSQL += "    AND TSC_PDCODESUB=? "
                oCmd.CommandText = strSQL
                ' OleDb binds parameters by position in the order they are added, so the
                ' collection is cleared on each pass. Without this, the second row would carry
                ' eight values for four placeholders. Values are added in the order BMC_SLNO,
                ' BMC_CNT, PD_CODE, TSC_PDCODESUB, and ToString turns a DBNull cell into an empty
                ' string.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", DtData.Rows(iCount).Item("BmcSlno").ToString())
                oCmd.Parameters.AddWithValue("?", DtData.Rows(iCount).Item("BmcCnt").ToString())
                oCmd.Parameters.AddWithValue("?", DtData.Rows(iCount).Item("PdCode").ToString())
                oCmd.Parameters.AddWithValue("?", DtData.Rows(iCount).Item("PdSubCode").ToString())
                ' A key that matches no row updates nothing and raises no error, so the loop goes
                ' on to the next row.
                intRows = oCmd.ExecuteNonQuery
            Next
            ' The commit runs only after every row has been updated. The connection closed here is
            ' disposed again in Finally.
            oTrans.Commit()
            oConn.Close()
            Return True
        Catch ex As Exception
            ' Rolls back every per-row update made by this call, so a partly processed batch is
            ' not kept.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            ' The log entry records the declaring type, the method name, the message and the
            ' current request's raw URL. The exception is then swallowed and False is returned.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the blood bank defaults. NVL puts 45 in place of a null BSN_WEIGHT and 18 in place of
    ''' a null BSN_MINAGE. NVL only fills nulls in rows that exist, so an empty BLOODBANKPARAMETER
    ''' still yields an empty DataTable, and several rows are all returned. Returns Nothing after
    ''' logging an error.
    ''' </summary>
    Public Function GetBloodBankParameters() As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDtData As New DataTable
        Dim oCmd As New OleDbCommand
        Dim strSQL As String = ""
        Dim oConn As New OleDbConnection
        Dim strDomainName As String = ""
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSQL = "   SELECT NVL(BSN_WEIGHT,45) BSN_WEIGHT ,NVL(BSN_MINAGE,18) BSN_MINAGE  "
            strSQL += "         FROM BLOODBANKPARAMETER  "
            oCmd.CommandText = strSQL
            ' Load reads the whole reader into the DataTable before Using disposes the reader, so
            ' the table can still be used after the connection closes.
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using

            oConn.Close()
            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Creates a DONORLIST record from the DTO under a newly numbered donor code. When the DTO
    ''' names a patient, it also links that portal patient to the new donor. Both writes share one
    ''' transaction, so either both persist or neither does. Returns True after the commit and False
    ''' after rollback and logging.
    ''' </summary>
    Public Function RegisterBloodDonor(ByVal BloodBankDonorDto As BloodBankDonorDto, ByVal PunSlno As String) As Object

        Dim objOleDb As ClassDbFunctions
        objOleDb = New ClassDbFunctions
        Dim strSql As String = ""
        Dim oConn As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDbTransaction
        Dim oAppSettings As New AppSettings
        Dim strDonorCode As String = ""
        Dim objDonor As BloodBankDonorDto
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            oTrans = oConn.BeginTransaction
            oCmd.Transaction = oTrans

            ' The exclusive table lock stops a concurrent registration from reading the same MAX
            ' value before this insert commits. Oracle releases the lock at the commit or rollback
            ' below.
            oCmd.CommandText = " LOCK TABLE DONORLIST IN EXCLUSIVE MODE "
            oCmd.ExecuteNonQuery()
            ' Donor codes are stored as text but numbered as numbers. With codes "9" and "41"
            ' present, MAX(TO_NUMBER) is 41, so the next code is 42; an empty table gives
            ' NVL(NULL,0)+1 = 1. Any non-numeric code makes TO_NUMBER fail, and the registration
            ' is rolled back.
            strSql = " SELECT (NVL(MAX(TO_NUMBER(DNC_CODE)),0)+1) NEXTID FROM DONORLIST "
            oCmd.CommandText = strSql
            ' ExecuteScalar returns the number as Object, and implicit conversion turns it into
            ' the string that is placed as a literal in both the insert and the patient link.
            strDonorCode = oCmd.ExecuteScalar()


            objDonor = BloodBankDonorDto

            strSql = ""

            strSql = " INSERT INTO DONORLIST (DNC_CODE, "
            strSql += "                       SA_CODE, "
            strSql += "                       DNC_NAME, "
            strSql += "                       DNC_SEX, "
            strSql += "                       DND_DOB, "
            strSql += "                       DNC_ADD1, "
            strSql += "                       DNC_ADD2, "
            strSql += "                       DNC_ADD3, "
            strSql += "                       DNC_ADD4, "
            strSql += "                       DNC_MOBILE, "
            strSql += "                       DNC_EMAILID, "
            strSql += "                       DNC_NATIONALITY, "
            strSql += "                       DNC_OCCUPATION, "
            strSql += "                       DNC_WEIGHT, "
            strSql += "                       DNC_USERCODE, "
            strSql += "                       PUN_SLNO, "
            strSql += "                       DND_DATE,MH_CODE) "

            strSql += "     VALUES ( "
            strSql += "                '" & strDonorCode & "', "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                TO_DATE(?,'dd/MM/yyyy'), "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?, "
            strSql += "                ?,SYSDATE,?) "
            ' The sixteen values are bound by position and follow the column list after DNC_CODE.
            ' Salutation goes to SA_CODE, then the fields run through the user code to
            ' DNC_USERCODE, PunSlno goes to PUN_SLNO and the hospital code to MH_CODE. DND_DATE
            ' takes SYSDATE and needs no value, and null strings are sent as empty strings.
            oCmd.Parameters.Clear()
            oCmd.Parameters.AddWithValue("?", If(objDonor.Salution, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.DonorName, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Gender, ""))
            ' GetDateString formats the DOB as dd/MM/yyyy, and TO_DATE in the insert parses it
            ' with the same mask, so the two formats must stay matched.
            oCmd.Parameters.AddWithValue("?", If((New ClassDbFunctions).GetDateString(objDonor.DOB, "dd/MM/yyyy"), ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Address1, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Street_Add2, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Location_Add3, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.City_Add4, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Mobile, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Email, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Nationality, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.Occupation, ""))
            ' Weight is bound as it is, without the empty-string fallback the text fields get.
            oCmd.Parameters.AddWithValue("?", objDonor.Weight)
            oCmd.Parameters.AddWithValue("?", If(objDonor.User, ""))
            oCmd.Parameters.AddWithValue("?", If(PunSlno, ""))
            oCmd.Parameters.AddWithValue("?", If(objDonor.MultiHospitalCode, ""))
            ' Clearing this local reference leaves the DTO itself alone; the parameter
            ' BloodBankDonorDto is still read below for PatientID.
            objDonor = Nothing
            oCmd.CommandText = strSql
            Dim z1 = oCmd.ExecuteNonQuery
            ' The PORTALPATIENTS link runs only when the insert wrote a row and PatientID has
            ' non-blank text. A Nothing PatientID throws inside Try, which rolls back the donor
            ' insert as well.
            If (z1 > 0) Then
                strSql = ""
                If (BloodBankDonorDto.PatientID.Trim.Length > 0) Then
                    ' Stores the new donor code on the account's patient row. If no row matches
                    ' PUN_SLNO and PT_NO, nothing is updated and the commit still goes ahead.
                    strSql = "UPDATE PORTALPATIENTS SET DNC_CODE='" & strDonorCode & "' WHERE PUN_SLNO=? AND PT_NO=?"
                    oCmd.CommandText = strSql
                    oCmd.Parameters.Clear()
                    oCmd.Parameters.AddWithValue("?", If(PunSlno, ""))
                    oCmd.Parameters.AddWithValue("?", BloodBankDonorDto.PatientID)
                    oCmd.ExecuteNonQuery()
                End If
            End If

            oTrans.Commit()
            oConn.Close()
            Return True

        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the doctor codes for the given hospital code that have internet tokens. DOCSESSION
    ''' rows are grouped per doctor and kept when the summed SSN_INETTOKEN, with nulls counted as 0,
    ''' is above zero. For example, sessions with tokens 0, null and 3 sum to 3, so the doctor is
    ''' listed. Sessions that are all null or zero sum to 0, so the doctor is left out. Returns
    ''' Nothing on error.
    ''' </summary>
    Public Function GetAppointmentDoctorList(ByVal MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDtData As New DataTable
        Dim oCmd As New OleDbCommand
        Dim strSQL As String = ""
        Dim oConn As New OleDbConnection
        Dim strDomainName As String = ""
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSQL = " SELECT DO_CODE "
            strSQL += "    FROM DOCSESSION "
            strSQL += "   WHERE SSC_MHCODE = ? "
            strSQL += " GROUP BY DO_CODE "
            strSQL += "  HAVING SUM (NVL (SSN_INETTOKEN, 0)) > 0 "
            oCmd.Parameters.AddWithValue("?", If(MhCode, ""))
            oCmd.CommandText = strSQL
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using

            oConn.Close()
            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns outpatient consultations with doctor, speciality and hospital names, newest visit
    ''' first. When sPparamter is "A", it selects every patient linked to the portal account
    ''' PortalUserCode; any other value is taken as one patient number. The hospital filter is bound
    ''' from sTparamater. Returns Nothing on error.
    ''' </summary>
    Public Function GetTreatmentData(ByVal sPparamter As String, ByVal sTparamater As String, ByVal PortalUserCode As String, ByVal MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oDtData As New DataTable
        Dim oCmd As New OleDbCommand
        Dim strSQL As String = ""
        Dim oConn As New OleDbConnection
        Dim strDomainName As String = ""
        Try
            ' The clinical user string is put directly in front of OPPATIENTCONSULT, so
            ' consultations come from whatever prefix it supplies. DOCTOR and the other tables are
            ' read without a prefix.
            Dim strClinicalUser As String = oAppSettings.GetClinicalUser()

            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSQL = "  SELECT A.OPN_KEY, "
            strSQL += "         A.VSC_SLNO VISITSLNO, "
            strSQL += "         A.PT_NO PATIENTNO, "
            strSQL += "         A.DO_CODE DOCODE, "
            strSQL += "         A.VSD_DATE VISITDATE, "
            strSQL += "         A.US_CODE USERCODE, "
            strSQL += "         A.ENT_DATE ENTRYDATE, "
            strSQL += "         INITCAP (B.DOC_NAME) DOCTOR, "
            strSQL += "         INITCAP (C.SPC_DESC) SPECIALITY, "
            strSQL += "         A.OPC_DISPOSAL, "
            strSQL += "         P.PTC_PTNAME, "
            strSQL += "         B.DOC_NAME, "
            strSQL += "         OPC_MHCODE, "
            strSQL += "         MHC_ALIAS,MHC_DESC "
            strSQL += "    FROM " & strClinicalUser & "OPPATIENTCONSULT A, "
            strSQL += "         DOCTOR B, "
            strSQL += "         SPECIALITY C, "
            strSQL += "         MULTIHOSPITAL D, "
            strSQL += "         PATIENT P "
            ' DOCTOR, SPECIALITY and MULTIHOSPITAL are inner joins, so a consultation with no
            ' matching doctor, speciality or hospital row is dropped. The (+) outer join on
            ' PATIENT keeps consultations that have no PATIENT row and leaves PTC_PTNAME null for
            ' them.
            strSQL += "   WHERE     A.DO_CODE = B.DO_CODE "
            strSQL += "         AND B.SP_CODE = C.SP_CODE "
            strSQL += "         AND A.OPC_MHCODE = D.MH_CODE "
            strSQL += "         AND A.PT_NO = P.PT_NO(+) "
            If (sPparamter = "A") Then
                ' Val turns the account code into a number before it is put into the SQL text.
                ' "12" gives 12, "12ab" gives 12, and an empty string gives 0, which matches no
                ' linked patients.
                strSQL += "     AND A.PT_NO IN (SELECT PT_NO FROM PORTALPATIENTS WHERE PUN_SLNO=" & Val(PortalUserCode) & ")  "
            Else
                strSQL += "     AND A.PT_NO = ? "
                ' In this branch the patient-number value is added before the hospital value. This
                ' matches the order of the two placeholders, since OleDb binds by position.
                oCmd.Parameters.AddWithValue("?", If(sPparamter, ""))
            End If
            strSQL += "         AND A.OPC_MHCODE = ? "
            oCmd.Parameters.AddWithValue("?", If(sTparamater, ""))
            ' Visits on the same date are ordered by OPN_KEY descending, so the latest
            ' consultation of a day comes first.
            strSQL += "ORDER BY A.VSD_DATE DESC, OPN_KEY DESC "
            oCmd.CommandText = strSQL
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using

            oConn.Close()
            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists bill counters with their outlet, sorted by counter description. The (+) outer join
    ''' keeps counters that have no matching OUTLET row; for those, OU_CODE and OUC_DESC come back
    ''' null because both are read from OUTLET. A null or empty MhCode adds no filter, so counters
    ''' for every hospital code are returned. Returns Nothing on error.
    ''' </summary>
    Public Function GetOutlets(ByVal MhCode As String) As DataTable
        Dim oDtData As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSQL = " SELECT OUTLET.OU_CODE, BILLCOUNTER.BCC_DESC, OUTLET.OUC_DESC"
            strSQL += "    FROM BILLCOUNTER, OUTLET "
            strSQL += "   WHERE BILLCOUNTER.OU_CODE = OUTLET.OU_CODE(+)  "
            ' The WHERE clause already holds the join condition, so the hospital filter is
            ' appended with AND.
            If (Not String.IsNullOrEmpty(MhCode)) Then
                strSQL += "  AND BILLCOUNTER.MH_CODE=?  "
                oCmd.Parameters.AddWithValue("?", MhCode)
            End If
            strSQL += "ORDER BY BILLCOUNTER.BCC_DESC ASC "

            oCmd.CommandText = strSQL
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using

            ' The connection is not closed here; disposing it in Finally closes it.
            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads bill counters straight from BILLCOUNTER, including OUTLETWISE_ITEMS and BCC_STATUS,
    ''' sorted by description. There is no join to OUTLET, so OU_CODE is the counter's own column
    ''' value. Returns Nothing on error.
    ''' </summary>
    Public Function GetBillCounters(ByVal MhCode As String) As DataTable
        Dim oDtData As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim strSQL As String = ""

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            strSQL = " SELECT OU_CODE, "
            strSQL += "       BCC_DESC, "
            strSQL += "       BC_CODE, "
            strSQL += "       OUTLETWISE_ITEMS, BCC_STATUS "
            strSQL += "  FROM BILLCOUNTER "
            ' WHERE is added only when a hospital code is given, so a null or empty MhCode returns
            ' every counter. The ORDER BY appended next fits either form of the query.
            If (Not String.IsNullOrEmpty(MhCode)) Then
                strSQL += " WHERE MH_CODE = ?  "
                oCmd.Parameters.AddWithValue("?", MhCode)
            End If
            strSQL += "ORDER BY BILLCOUNTER.BCC_DESC ASC "

            oCmd.CommandText = strSQL
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using

            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Adds a patient to a portal account under the account's next member serial and returns that
    ''' serial as a string. The inserted row is active (1), dated SYSDATE and has registration mode
    ''' 'W'. On any failure the insert is rolled back, the error is logged and False is returned, so
    ''' the Object holds either a String or a Boolean.
    ''' </summary>
    Public Function AddNewPatientToAccount(ByVal PatDto As PortalNewPatientDTO) As Object
        Dim oAppSettings As New AppSettings
        Dim objOleDb As ClassDbFunctions
        Dim oCmd As New OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction
        Dim oConn As New OleDbConnection
        Dim strSQL As String = ""
        objOleDb = New ClassDbFunctions
        Dim strMemberID As String = ""
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            oTrans = oConn.BeginTransaction()
            oCmd.Transaction = oTrans


            With PatDto
                ' Locking PORTALPATIENTS exclusively stops two concurrent additions to the same
                ' account from computing the same serial. The lock lasts until the commit or
                ' rollback.
                oCmd.CommandText = " LOCK TABLE PORTALPATIENTS IN EXCLUSIVE MODE "
                oCmd.ExecuteNonQuery()
                ' Serials are numbered per account. An account with members 1, 2 and 3 gets 4, and
                ' an account with no members gets NVL(NULL,0)+1 = 1.
                strSQL = " SELECT (NVL(MAX(TO_NUMBER(PPN_MEMBERSLNO)),0)+1) NEXT_MEMBERSLNO FROM PORTALPATIENTS WHERE PUN_SLNO=?"
                oCmd.CommandText = strSQL
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", .PunSlno)
                strMemberID = oCmd.ExecuteScalar()

                strSQL = " INSERT INTO PORTALPATIENTS (PUN_SLNO, "
                strSQL += "                            PPN_ACTIVE, "
                strSQL += "                            PPN_ADDDATE, "
                strSQL += "                            PPC_REGMODE, "
                strSQL += "                            PPN_MEMBERSLNO, "
                strSQL += "                            SA_CODE, "
                strSQL += "                            PTC_NAME, "
                strSQL += "                            PTD_DOB, "
                strSQL += "                            PTC_SEX, "
                strSQL += "                            PTC_LOPHONE, "
                strSQL += "                            PTC_MOBILE, "
                strSQL += "                            PTC_EMAIL, "
                strSQL += "                            PTC_ADD1, "
                strSQL += "                            PTC_LOADD2, "
                strSQL += "                            PTC_LOADD3, "
                strSQL += "                            PTC_LOADD4, "
                strSQL += "                            PTC_LOPIN, "
                strSQL += "                            RG_CODE, "
                strSQL += "                            NC_CODE) "
                strSQL += "     VALUES (?, "
                strSQL += "             1, "
                strSQL += "             SYSDATE, "
                strSQL += "             'W', "
                ' The serial goes into the SQL as an unquoted literal, so the numeric string from
                ' the scalar query is stored as a number.
                strSQL += "             " & strMemberID & ", "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             TO_DATE(?,'dd/MM/yyyy'), "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?, "
                strSQL += "             ?) "
                ' Clearing removes the PUN_SLNO value bound for the serial query. The fifteen
                ' values bound next follow the placeholder order, with City going to RG_CODE and
                ' Nationality to NC_CODE.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", .PunSlno)
                oCmd.Parameters.AddWithValue("?", If(.Salutation, ""))
                oCmd.Parameters.AddWithValue("?", If(.PtName, ""))
                ' The DOB is sent as dd/MM/yyyy text and parsed with the same TO_DATE mask in the
                ' insert.
                oCmd.Parameters.AddWithValue("?", If((New ClassDbFunctions).GetDateString(.Dob, "dd/MM/yyyy"), ""))
                oCmd.Parameters.AddWithValue("?", If(.Gender, ""))
                oCmd.Parameters.AddWithValue("?", If(.Phone, ""))
                oCmd.Parameters.AddWithValue("?", If(.Mobile, ""))
                oCmd.Parameters.AddWithValue("?", If(.Email, ""))
                oCmd.Parameters.AddWithValue("?", If(.Loadd1, ""))
                oCmd.Parameters.AddWithValue("?", If(.Loadd2, ""))
                oCmd.Parameters.AddWithValue("?", If(.Loadd3, ""))
                oCmd.Parameters.AddWithValue("?", If(.Loadd4, ""))
                oCmd.Parameters.AddWithValue("?", If(.LoPin, ""))
                oCmd.Parameters.AddWithValue("?", If(.City, ""))
                oCmd.Parameters.AddWithValue("?", If(.Nationality, ""))
            End With
            oCmd.CommandText = strSQL
            oCmd.ExecuteNonQuery()
            oTrans.Commit()
            oConn.Close()
            ' This serial, together with the same PunSlno, is what GetPortalPatientsData takes as
            ' MemberID to read the row back.
            Return strMemberID
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads one portal patient by account number and member serial, and returns the date of birth
    ''' as dd/MM/yyyy text. If nothing matches, the DataTable is empty. Both inputs pass through
    ''' CInt after Trim, so a non-numeric value such as "4a" throws inside Try and is only logged.
    ''' </summary>
    Public Function GetPortalPatientsData(ByVal PunSlno As String, ByVal MemberID As String) As System.Data.DataTable
        Dim oCmd As New OleDbCommand
        Dim oAppSettings As New AppSettings
        Dim oDtData As New DataTable
        Dim oConn As New OleDbConnection
        Dim strSQL As String = ""
        Try

            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            strSQL = " SELECT PT_NO, "
            strSQL += "       PTC_NAME, "
            strSQL += "       SA_CODE, "
            strSQL += "       PTC_EMAIL, "
            strSQL += "       PTC_MOBILE, "
            strSQL += "       PTC_LOPHONE, "
            strSQL += "       PTC_ADD1, "
            strSQL += "       PTC_SEX, "
            strSQL += "       TO_CHAR(PTD_DOB,'dd/MM/yyyy') PTD_DOB "
            strSQL += "  FROM PORTALPATIENTS "
            ' CInt both checks and converts the inputs, so only integers reach the SQL text; for
            ' example, "007" appears there as 7.
            strSQL += " WHERE PUN_SLNO = " & CInt(PunSlno.Trim()) & " AND PPN_MEMBERSLNO = " & CInt(MemberID.Trim()) & " "
            oCmd.CommandText = strSQL
            Using dtr As OleDbDataReader = oCmd.ExecuteReader
                oDtData.Load(dtr)
            End Using
            Return oDtData
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
        Finally
            oCmd.Dispose()
            oConn.Dispose()

        End Try
    End Function
End Class
