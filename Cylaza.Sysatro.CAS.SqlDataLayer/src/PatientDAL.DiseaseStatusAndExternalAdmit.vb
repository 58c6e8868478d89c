' Reads and writes patient data in an Oracle database over OLE DB for a web application. It covers
' a full patient listing with lookups and formatted address and age, a grouped patient-and-doctor
' visit listing, a disease status flag kept as one row per patient and disease type, and the
' external admission fields of a visit. Every method opens its own connection from
' AppSettings.GetConnectionString, binds values as positional "?" parameters and disposes the
' command and connection in Finally. On an exception a method logs through
' AppSettings.SaveTextToFile and returns Nothing, False or "Failed" instead of throwing, so
' callers must test for that value.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreBAL
Imports Cylaza.Sysatro.CAS.CoreDAL
Imports System.Web

Partial Public Class PatientDAL



    ''' <summary>
    ''' Builds and runs one large patient query in two round trips on the same command: first the
    ''' registration type for the session's hospital code, which picks the permanent address layout,
    ''' then the listing itself. sFilterConditions is raw SQL appended after "AND", so it must use
    ''' the table aliases below (A for PATIENT, E for multihospital and so on).
    ''' </summary>
    Public Function GetPatientListFD(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oPatientBAL As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSQLCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSqlString As String = ""
        Dim sNewRegType As String = ""

        Try
            oConnection.ConnectionString = oPatientBAL.GetConnectionString()
            oConnection.Open()
            oSQLCommand.Connection = oConnection

            ' OLE DB binds "?" markers by position, not by name, so the order of AddWithValue
            ' calls must match the order of the markers in the SQL.
            sSqlString = " select opc_newregtype from VW_OPPARAM where MH_CODE=?"
            oSQLCommand.CommandText = sSqlString
            oSQLCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            ' ExecuteScalar returns Nothing when no parameter row exists; concatenating "" turns
            ' that into an empty string, so the non-"U" address layout is used.
            sNewRegType = oSQLCommand.ExecuteScalar() & ""
            ' The command object is reused for the main query, so the parameter from the lookup
            ' must be cleared first.
            oSQLCommand.Parameters.Clear()

            sSqlString = " SELECT E.MH_CODE PT_MH_CODE,E.MHC_DESC MHC_DESC,A.SA_CODE SalutationCode, INITCAP(B.SAC_ALIAS) Salutation,A.PTC_PATIENTIMAGENAME as PtPhoto,"
            sSqlString += "A.MIDDLENAME PtMiddleName, A.LASTNAME PtLastName , A.PT_NO PT_NO, A.PTD_DATE PTD_DATE, B.SAC_ALIAS PTC_TITLE,  "
            ' Any sex code other than M, F or T, including null, is reported as "Other".
            sSqlString += "INITCAP(A.PTC_PTNAME) PTC_PTNAME, A.PTC_TYPE,  decode(A.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') PTC_SEX, TO_CHAR( A.PTD_DOB,'dd-mm-yyyy') PTD_DOB, nvl(A.PTN_DAYAGE,0) PTN_DAYAGE,  "
            ' Each age part is shown only when it is non-zero. For example, years 5, months 0 and
            ' days 3 give "5Y 3D ", with a trailing space. All zeros give an empty value.
            sSqlString += "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            sSqlString += "nvl(A.PTN_MONTHAGE,0) PTN_MONTHAGE, nvl(A.PTN_YEARAGE,0) PTN_YEARAGE, A.PTC_SERVNO PTC_SERVNO, A.PTC_LOADD1 PTC_LOADD1,  "
            sSqlString += "A.PTC_LOADD2 PTC_LOADD2, A.PTC_LOADD3 PTC_LOADD3, A.PTC_LOADD4 PTC_LOADD4, A.PTC_LOPIN PTC_LOPIN,  "

            ' Getting permanent Addresses
            sSqlString += " A.PTC_PRADD1 PTC_PRADD1, "
            sSqlString += " A.PTC_PRADD2  PTC_PRADD2, "
            sSqlString += " A.PTC_PRADD3 PTC_PRADD3, "
            sSqlString += " A.PTC_PRADD4 PTC_PRADD4, "
            sSqlString += " A.PTC_PRPIN PRPIN, "
            If (sNewRegType = "U") Then
                sSqlString += " INITCAP(A.PTC_PRADD1) || decode(A.PTC_PRADD1,null,'',', ') || INITCAP(A.PTC_PRADD3) ||decode(A.PTC_PRADD3,null,'',', ')|| INITCAP(A.PTC_PRADD4) PtAddress, "
            Else
                sSqlString += " INITCAP(A.PTC_PRADD2) ||decode(A.PTC_PRADD2,null,'',', ')|| INITCAP(A.PTC_PRADD3) ||decode(A.PTC_PRADD3,null,'',', ')|| INITCAP(A.PTC_PRADD4) PtAddress, "

            End If
            sSqlString += " INITCAP(A.PTC_LOADD1) || decode(A.PTC_LOADD1,null,'',', ') || INITCAP(A.PTC_LOADD2) ||decode(A.PTC_LOADD2,null,'',', ')|| INITCAP(A.PTC_LOADD3) ||decode(A.PTC_LOADD3,null,'',', ')|| INITCAP(A.PTC_LOADD4) PtLocalAddress, "

            sSqlString += " A.PTC_FAX FAX, A.NC_CODE NATIONALCODE,A.OR_CODE ORGANISATIONCODE,A.PTC_MHCODE, "
            sSqlString += " A.PTC_PRPHONE PRPHONE, A.RL_CODE RELIGIONCODE,A.RG_CODE REGIONCODE, "
            sSqlString += " A.PTC_BLOODGROUP BLOODGROUPCODE,L.BGC_ALIAS BLOODGROUP,A. PTC_FOREIGNER FOREIGNER ,A.CT_CODE CT_CODE,"
            sSqlString += " A.PTC_LOPHONE PTC_LOPHONE, A.PTC_MOBILE PTC_MOBILE, LOWER(A.PTC_EMAIL) PTC_EMAIL, INITCAP(C.RGC_DESC) REGION,  "
            sSqlString += "INITCAP(D.RLC_DESC) RELIGION, A.PTD_RENW PTD_RENW, A.PTD_OLDRNW PTD_OLDRNW, F.USC_NAME UserName,  "
            sSqlString += "A.PTD_EDDATE PTD_EDDATE, A.PTC_INSURANCE PTC_INSURANCE, A.PTC_INSURANCECOMPANY PTC_INSURANCECOMPANY,  "
            sSqlString += "A.PTC_FOREIGNER PTC_FOREIGNER, INITCAP(A.PTC_NATIONALITY) PTC_NATIONALITY, A.PTC_LANGUAGE PTC_LANGUAGE,  "
            sSqlString += "A.PTC_ALERT PTC_ALERT, A.PTC_ALERTREM PTC_ALERTREM, A.PTC_CIVILCARDNO PTC_CIVILCARDNO,  "
            ' PTC_ACTIVE is a constant "Y" on every row, not read from the table.
            sSqlString += "'Y' PTC_ACTIVE, G. MSC_DESC MARRITALSTATUS,A.MS_CODE MaritalCode,A.PTC_PATIENTIMAGENAME PatientPhoto, "
            sSqlString += "H.IS_DESC SourceOfInformation,A.IS_CODE SOURCEINFOCODE, INITCAP(I.OCC_DESC) Occupation,A.OC_CODE OccupationCode, A.ptc_relation NextOfKin, A.RE_CODE RELATIONCODE,"
            sSqlString += " K.REC_DESC KinRelation,    DECODE (J.DOC_NAME, NULL, '', 'Dr. ' || INITCAP(J.DOC_NAME)) LastVisitedDoctor,   "
            sSqlString += " NVL(A.Ptc_alert,'N') PtAlert, NVL(A.ptc_alertrem, '') PtAlertRemarks,INITCAP(O.ORC_DESC) ORGANISATION, A.PTC_EMPID EmployeeID,INITCAP(A.PTC_GUARDIAN) as Guardian ,"
            sSqlString += " A.RPC_SLNO ,   A.VSC_SLNO,J.DO_CODE,nvl(A.ptc_pttype,'NO') pttype,NVL(A.PTC_PTFLAG,'N') PTC_PTFLAG "
            sSqlString += " FROM PATIENT A, SALUTATION B,REGION C,RELIGION D,multihospital E,USERS F,MSTATUS G ,introductionsource H, occupation I, doctor J, relation K ,BLOODGROUP L,ORGANISATION O "
            sSqlString += " Where   "
            ' The (+) marks make every lookup join an Oracle outer join, so a patient whose
            ' salutation, region, doctor or other code is null or unmatched still appears, with
            ' null lookup columns.
            sSqlString += "A.SA_CODE=B.SA_CODE(+)  "
            sSqlString += "and A.RG_CODE=C.RG_CODE(+)  "
            sSqlString += "and A.RL_CODE=D.RL_CODE(+)   "
            sSqlString += "and A.US_CODE=F.US_CODE(+)  "
            sSqlString += "and A.MS_CODE=G.MS_CODE(+)   "
            sSqlString += "and A.IS_CODE=H.IS_CODE(+)   "
            sSqlString += "and A.OC_CODE=I.OC_CODE(+)  "
            sSqlString += " and A.RE_CODE = K.RE_CODE(+)  "
            sSqlString += " and A.PTC_LADOCODE = J.DO_CODE(+) "
            sSqlString += " and A.BG_CODE = L.BG_CODE(+) "
            sSqlString += " and A.OR_CODE = O.OR_CODE(+) "
            ' This join to multihospital has no (+), so a patient whose PTC_MHCODE matches no
            ' multihospital row is left out of the result.
            sSqlString += " AND E.MH_CODE = A.PTC_MHCODE "
            ' The filter is trimmed before the length check, so a blank or whitespace-only filter
            ' adds nothing.
            If sFilterConditions.Trim.Length > 0 Then
                sSqlString += "AND " & sFilterConditions.Trim
            End If

            ' Rows come back in patient number order.
            sSqlString += " order by A.PT_NO  "

            oSQLCommand.CommandText = sSqlString
            Using dataReader As OleDbDataReader = oSQLCommand.ExecuteReader()
                oDataTable.Load(dataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oPatientBAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Nothing means the query failed. A query that matched no patients returns an empty
            ' DataTable instead.
            Return Nothing
        Finally
            oSQLCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns Boolean Value to check whether the record is saved.
    ''' </summary>
    ''' <param name="Pt_No">Pass Patient Number</param>
    ''' <param name="Dis_Type">Pass Disease Type Value from Disease Types Table</param>
    ''' <param name="Status">Pass Column Value as Y or N</param>
    ''' <returns>Returns True or False</returns>
    Public Function SavePatientDiseasesStatus(ByVal Pt_No As String, ByVal Dis_Type As String, Optional ByVal Status As Char = "Y"c) As Boolean
        Dim oPatientBAL As New AppSettings
        Dim oOleConnection As New OleDb.OleDbConnection
        Dim oOleCommand As New OleDb.OleDbCommand
        Dim oOleTransaction As OleDb.OleDbTransaction = Nothing
        Dim sSqlString As String = ""
        Dim Inc_No As String = ""
        Try
            oOleConnection.ConnectionString = oPatientBAL.GetConnectionString()
            oOleConnection.Open()
            sClinicalUser = oPatientBAL.GetClinicalUser()
            oOleCommand.Connection = oOleConnection
            ' The lookup and the following insert or update run in one transaction, so both are
            ' committed together or rolled back together.
            oOleTransaction = oOleConnection.BeginTransaction
            oOleCommand.Transaction = oOleTransaction
            sSqlString = "Select PT_NO FROM  PAT_DIS_STATUS WHERE PT_NO=? and PDC_DISTYPE=? "

            oOleCommand.CommandText = sSqlString
            oOleCommand.Parameters.AddWithValue("?", Pt_No & "")
            oOleCommand.Parameters.AddWithValue("?", Dis_Type & "")
            ' ExecuteScalar gives the matching PT_NO, or Nothing when no status row exists for
            ' this patient and disease type.
            Inc_No = oOleCommand.ExecuteScalar()
            oOleCommand.Parameters.Clear()
            ' With Nothing, the comparison with "" is False in Visual Basic string comparison and
            ' IsNothing is True, so the insert branch runs. A found PT_NO makes the first test
            ' True, so the existing row is updated. The result is one row per patient and disease
            ' type.
            If Inc_No <> "" Or IsNothing(Inc_No) = False Then
                sSqlString = "UPDATE PAT_DIS_STATUS "
                sSqlString += " SET PDC_STATUS = ?"
                sSqlString += " WHERE PT_NO = ? and PDC_DISTYPE=?"
                ' The parameters are added in placeholder order: status, then patient number, then
                ' disease type for the UPDATE. The INSERT uses patient number, disease type, then
                ' status.
                oOleCommand.Parameters.AddWithValue("?", CStr(Status))
                oOleCommand.Parameters.AddWithValue("?", Trim(Pt_No))
                oOleCommand.Parameters.AddWithValue("?", Trim(Dis_Type))
            Else
                sSqlString = "INSERT INTO PAT_DIS_STATUS"
                sSqlString += "(PT_NO,PDC_DISTYPE, PDC_STATUS)"
                sSqlString += " VALUES "
                sSqlString += "(?,?,?)"
                oOleCommand.Parameters.AddWithValue("?", Trim(Pt_No))
                oOleCommand.Parameters.AddWithValue("?", Trim(Dis_Type))
                oOleCommand.Parameters.AddWithValue("?", Trim(Status))
            End If
            oOleCommand.CommandText = sSqlString
            oOleCommand.ExecuteNonQuery()
            ' The connection is closed only after the commit succeeds. On failure, Finally still
            ' disposes it.
            oOleTransaction.Commit()
            oOleConnection.Close()
            Return True

        Catch ex As Exception
            ' Rollback runs only when the transaction was started. An exception before
            ' BeginTransaction, such as a failed Open, skips straight to logging.
            If oOleTransaction IsNot Nothing Then
                If oOleTransaction IsNot Nothing Then oOleTransaction.Rollback()
            End If
            oPatientBAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' False covers any failure, whether in connecting, looking up, writing or committing.
            Return False
        Finally
            oOleCommand.Dispose()
            oOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Checks whether a disease status record exists for the patient.
    ''' </summary>
    ''' <param name="Pt_No">Pass Patient Number</param>
    ''' <param name="Dis_Type">Pass Disease Type Value from Disease Types Table</param>
    ''' <returns>Returns True or False</returns>
    Public Function CheckDiseasesStatus(ByVal Pt_No As String, ByVal Dis_Type As String) As Boolean
        Dim oPatientBAL As New AppSettings
        Dim oOleConnection As New OleDb.OleDbConnection
        Dim oOleCommand As New OleDb.OleDbCommand
        Dim sSqlString As String = ""
        Dim Inc_No As Integer = 0
        Try
            oOleConnection.ConnectionString = oPatientBAL.GetConnectionString()
            oOleConnection.Open()
            sClinicalUser = oPatientBAL.GetClinicalUser()
            oOleCommand.Connection = oOleConnection
            ' COUNT always returns one row, so ExecuteScalar yields a number even when no status
            ' row exists; that number is converted to an Integer.
            sSqlString = "Select Count(PT_NO) NEntry FROM  PAT_DIS_STATUS WHERE PT_NO=? and PDC_DISTYPE=? "
            oOleCommand.CommandText = sSqlString
            oOleCommand.Parameters.AddWithValue("?", Pt_No & "")
            oOleCommand.Parameters.AddWithValue("?", Dis_Type & "")
            Inc_No = oOleCommand.ExecuteScalar()
            ' Any count of one or more means the record exists. The status value itself is not
            ' checked, so a row saved with "N" still returns True.
            If Inc_No > 0 Then
                Return True
            Else
                Return False
            End If

        Catch ex As Exception
            oPatientBAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' An error also returns False, so a caller cannot tell "no record" apart from "lookup
            ' failed".
            Return False
        Finally
            oOleCommand.Dispose()
            oOleConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patients together with the doctors they have visits with, one row per distinct
    ''' patient-and-doctor combination. For example, three visits to one doctor give one row, and
    ''' visits to two doctors give two rows. A non-empty sFilterConditions is placed first in the
    ''' WHERE clause as raw SQL using aliases A to D.
    ''' </summary>
    Public Function GetAllVisits(Optional ByVal sFilterConditions As String = "") As DataTable
        Dim oPatientBal As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSQLCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSqlString As String = ""
        Try
            sClinicalUser = oPatientBal.GetClinicalUser()
            oConnection.ConnectionString = oPatientBal.GetConnectionString()
            oConnection.Open()
            oSQLCommand.Connection = oConnection
            sSqlString = " SELECT  "
            ' HospitalCode is a scalar subquery over HOSPITAL, so the same value appears on every
            ' row.
            sSqlString += "   A.PT_NO as PtNo,  PTD_DATE as PtDate, (SELECT HO_CODE  FROM HOSPITAL) as HospitalCode ,B.SA_CODE as SalutationCode,InitCap(B.SAC_ALIAS) as Salutation,   "
            sSqlString += "   InitCap(PTC_PTNAME) as PtFullName, FIRSTNAME as PtFirstName,  MIDDLENAME as PtMiddleName, LASTNAME as PtLastName , PTC_SEX as PtGender, PTD_DOB as PtDOB,   "
            sSqlString += "   decode(nvl(A.PTN_YEARAGE,0),0,'',A.PTN_YEARAGE ||'Y ') || decode(nvl(A.PTN_MONTHAGE,0),0,'',A.PTN_MONTHAGE || 'M ') || decode(nvl(A.PTN_DAYAGE,0),0,'',A.PTN_DAYAGE ||'D ') as PtAge,"
            sSqlString += "   PTC_LOADD1 as PtAddress1, PTC_LOADD2 as PtAddress2, PTC_LOADD3 as PtAddress3, PTC_LOADD4 as PtAddress4, PTC_LOPIN as PtPinCode,     "
            sSqlString += "   PTC_LOPHONE as PtPhone, PTC_MOBILE as PtMobile, PTC_EMAIL as PtEmail, PTC_SERVNO as PtServiceNo,  "
            sSqlString += "   PTC_CIVILCARDNO as PtCivilCardNo, PTC_PATIENTIMAGENAME as PtPhoto,  A.PTD_EDDATE as EditDate , InitCap(PTC_NATIONALITY) as PtNationality, IS_CODE SourceInfoCode, "
            sSqlString += "   NVL(Ptc_alert,'N') PtAlert, NVL(ptc_alertrem, '') PtAlertRemarks, NVL(ptc_relation,'') ptc_relation,A.PT_CODE as PTCODE"
            sSqlString += " , C.Do_Code DoCode ,D.DOC_NAME DocName"
            sSqlString += "  FROM PATIENT A,salutation B "
            sSqlString += " , Visitdetl C ,Doctor D"
            ' Only a non-empty filter is followed by " AND "; otherwise the WHERE clause starts
            ' directly with the salutation outer join.
            If sFilterConditions.Length > 0 Then
                sSqlString += " where  " & sFilterConditions & " AND A.SA_CODE=B.SA_CODE(+)  "
            ElseIf sFilterConditions.Length = 0 Then
                sSqlString += " where  A.SA_CODE=B.SA_CODE(+)  "
            End If
            ' These joins have no (+), so only patients with at least one visit whose doctor code
            ' exists in Doctor are returned.
            sSqlString += " and A.PT_NO=C.PT_NO AND C.DO_CODE=D.DO_CODE"
            sSqlString += " AND  A.PT_NO= C.PT_NO(+) "
            ' The GROUP BY repeats every selected expression except HospitalCode, collapsing
            ' duplicate rows from multiple visits. A column added to or removed from the SELECT
            ' must be mirrored here, or Oracle rejects the query.
            sSqlString += " GROUP BY  A.PT_NO , "
            sSqlString += "         PTD_DATE , "
            sSqlString += "         B.SA_CODE, "
            sSqlString += "         INITCAP (B.SAC_ALIAS), "
            sSqlString += "         INITCAP (PTC_PTNAME), "
            sSqlString += "         FIRSTNAME, "
            sSqlString += "         MIDDLENAME, "
            sSqlString += "         LASTNAME, "
            sSqlString += "         PTC_SEX, "
            sSqlString += "         PTD_DOB, "
            sSqlString += "            DECODE (NVL (A.PTN_YEARAGE, 0), 0, '', A.PTN_YEARAGE || 'Y ') "
            sSqlString += "         || DECODE (NVL (A.PTN_MONTHAGE, 0), 0, '', A.PTN_MONTHAGE || 'M ') "
            sSqlString += "         || DECODE (NVL (A.PTN_DAYAGE, 0), 0, '', A.PTN_DAYAGE || 'D '), "
            sSqlString += "         PTC_LOADD1 , "
            sSqlString += "         PTC_LOADD2 , "
            sSqlString += "         PTC_LOADD3 , "
            sSqlString += "         PTC_LOADD4 , "
            sSqlString += "         PTC_LOPIN , "
            sSqlString += "         PTC_LOPHONE , "
            sSqlString += "         PTC_MOBILE , "
            sSqlString += "         PTC_EMAIL, "
            sSqlString += "         PTC_SERVNO , "
            sSqlString += "         PTC_CIVILCARDNO , "
            sSqlString += "         PTC_PATIENTIMAGENAME , "
            sSqlString += "         PTD_EDDATE , "
            sSqlString += "         INITCAP (PTC_NATIONALITY) , "
            sSqlString += "         IS_CODE , "
            sSqlString += "         NVL (Ptc_alert, 'N'), "
            sSqlString += "         NVL (ptc_alertrem, ''),  "
            sSqlString += "         NVL (ptc_relation, ''), "
            sSqlString += "             A.PT_CODE "
            sSqlString += " , C.Do_Code ,D.DOC_NAME"
            ' "order by 6" sorts by the sixth select column, PtFullName. Inserting a column before
            ' it changes the sort key.
            sSqlString += " order by 6"
            oSQLCommand.CommandText = sSqlString

            Using dataReader As OleDbDataReader = oSQLCommand.ExecuteReader()
                oDataTable.Load(dataReader)
            End Using

            oConnection.Close()

            Return oDataTable

        Catch ex As Exception
            oPatientBal.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals a failed query. A filter that matches nothing returns an empty
            ' table.
            Return Nothing
        Finally
            oSQLCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Fetches the external admission details of one visit, identified by its serial number and
    ''' doctor code. The referring doctor, hospital and department come through outer joins, so
    ''' those columns are null when no referring doctor code is set.
    ''' </summary>
    Public Function GetPatientExternalAdmit(ByVal VisitNo As String, ByVal DocCode As String) As DataTable
        Dim oPatientBAL As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSQLCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = oPatientBAL.GetConnectionString()
            oConnection.Open()
            oSQLCommand.Connection = oConnection
            sSqlString = " select VSC_EXTADMN,VSD_EXTADMREQDATE,VSC_EXTREFDOCODE,  "
            sSqlString += " REFHOSP.RH_CODE,INITCAP(REFDOCTOR.DOC_NAME) DOC_NAME,REFHOSP.RHC_DESC,REFDOCTOR.DP_CODE, DEPARTMENT.DPC_DESC "
            sSqlString += " from visitdetl,refdoctor,refhosp,DEPARTMENT "
            sSqlString += " WHERE VISITDETL.VSC_EXTREFDOCODE = REFDOCTOR.DO_CODE(+) And REFDOCTOR.RH_CODE = REFHOSP.RH_CODE(+)"
            sSqlString += "  AND REFDOCTOR.DP_CODE=DEPARTMENT.DP_CODE(+) "
            ' Only a visit whose external admission flag is set is returned. A visit without the
            ' flag, or an unknown visit, gives an empty table rather than Nothing.
            sSqlString += " AND VSC_SLNO=? AND visitdetl.DO_CODE=? and VSC_EXTADMN is not null  "
            oSQLCommand.CommandText = sSqlString
            oSQLCommand.Parameters.AddWithValue("?", VisitNo & "")
            oSQLCommand.Parameters.AddWithValue("?", DocCode & "")
            Using dataReader As OleDbDataReader = oSQLCommand.ExecuteReader()
                oDataTable.Load(dataReader)
            End Using
            oConnection.Close()
            Return oDataTable
        Catch ex As Exception
            oPatientBAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSQLCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves the external admission flag, referring doctor and request date on one visit. It
    ''' returns "Exist" when another doctor already has an "R" flag for the same patient on the same
    ''' visit date, "Success" after the update, and "Failed" on an exception. The check and the
    ''' update do not share a transaction.
    ''' </summary>
    Public Function PatientExternalAdmitSave(ByVal VisitNo As String, ByVal DocCode As String, ByVal ExtAdm As Char, ByVal AdmitDate As Date, ByVal RefDocCode As String, ByVal PtNo As String, ByVal VisitDate As Date) As String
        Dim oPatientBAL As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oSQLCommand As New OleDb.OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSqlString As String = ""
        Try
            oConnection.ConnectionString = oPatientBAL.GetConnectionString()
            oConnection.Open()
            oSQLCommand.Connection = oConnection

            ' The visit date is embedded as text formatted with the invariant culture, so the "/"
            ' separators match the Oracle mask 'dd/mm/yyyy' whatever the server culture. Any time
            ' of day is dropped.
            sSqlString = "SELECT * FROM VISITDETL WHERE PT_NO=? AND VSD_DATE=TO_DATE('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') AND VSC_EXTADMN='R' AND  visitdetl.DO_CODE <>?"
            oSQLCommand.CommandText = sSqlString
            oSQLCommand.Parameters.AddWithValue("?", PtNo & "")
            oSQLCommand.Parameters.AddWithValue("?", DocCode & "")
            Using dataReader As OleDbDataReader = oSQLCommand.ExecuteReader()
                ' Returning inside the Using block disposes the reader, and Finally still disposes
                ' the command and connection, so nothing is updated in this case.
                If dataReader.HasRows() Then
                    Return "Exist"
                End If
            End Using
            ' The check's two parameters must be cleared because the UPDATE binds four new ones on
            ' the same command.
            oSQLCommand.Parameters.Clear()

            sSqlString = "  UPDATE VISITDETL SET VSC_EXTADMN=?,   "
            sSqlString += " VSC_EXTREFDOCODE=? ,VSD_EXTADMREQDATE= "
            ' Date.MinValue stands for "no admission date" and writes NULL into VSD_EXTADMREQDATE.
            ' Any other date is embedded as a literal, not bound as a parameter.
            If Not AdmitDate = Date.MinValue Then
                sSqlString += " TO_DATE('" & AdmitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') WHERE "
            Else
                sSqlString += " NULL WHERE "
            End If
            sSqlString += " VSC_SLNO=? AND  visitdetl.DO_CODE=?  "

            oSQLCommand.CommandText = sSqlString
            ' The bound values follow placeholder order: flag, referring doctor, visit serial
            ' number, doctor code. The date literal takes no marker.
            oSQLCommand.Parameters.AddWithValue("?", CStr(ExtAdm))
            oSQLCommand.Parameters.AddWithValue("?", RefDocCode & "")
            oSQLCommand.Parameters.AddWithValue("?", VisitNo & "")
            oSQLCommand.Parameters.AddWithValue("?", DocCode & "")
            oSQLCommand.ExecuteNonQuery()
            oConnection.Close()
            ' The affected-row count is not checked, so "Success" is returned even when no visit
            ' matched the serial number and doctor code.
            Return "Success"
        Catch ex As Exception
            oPatientBAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Failed"
        Finally
            oSQLCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function


End Class
