' Reads and writes patient registration, visit and identity-document rows over OLE DB using
' Oracle-dialect SQL. Each method opens its own connection from AppSettings.GetConnectionString,
' runs one or more commands on a single OleDbCommand, and releases both in Finally, so calls share
' no connection state. Parameters are positional "?" markers, so the order of AddWithValue calls
' must match the order of markers in the final SQL text. Failures are logged through
' SaveTextToFile together with the current request URL. CheckEmergencyVisit rethrows, while the
' other methods return a fallback value instead.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.SqlClient

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Returns how many non-cancelled visit rows the patient has with one doctor in one session on
    ''' one date at hospital mhcode. When cscode is blank, the session is first derived from the
    ''' time of day in vsddate, so callers may pass only a timestamp.
    ''' </summary>
    Public Function CheckEmergencyVisit(ByVal ptno As String, ByVal docode As String, ByVal cscode As String, ByVal vsddate As Date, ByVal mhcode As String) As Integer
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sQuery As String = ""
        Dim iCount As Integer = 0
        Dim sOptokenCheck As String
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' A Nothing cscode makes Trim throw, and that reaches the caller as the wrapped
            ' "Failed" exception below.
            If cscode.Trim = "" Then
                sOptokenCheck = ""
                sQuery = " select nvl(OPC_TOKEN_CHK,'N')OPC_TOKEN_CHK  from VW_OPPARAM where MH_CODE=?"
                cmd.CommandText = sQuery
                cmd.Parameters.Clear()
                cmd.Parameters.AddWithValue("?", mhcode & "")
                ' A missing VW_OPPARAM row yields Nothing here. Nothing = "T" is False in VB, so
                ' that case takes the doctor-specific branch.
                sOptokenCheck = cmd.ExecuteScalar
                If sOptokenCheck = "T" Then
                    ' Any clinic session whose start-to-end window contains the visit time
                    ' qualifies. Times compare as HHmm numbers: 14:05 gives 1405, which falls
                    ' inside a 900 to 1700 window. With several matches, ExecuteScalar takes the
                    ' lowest cs_code from the ORDER BY. With none, cscode becomes "".
                    sQuery = "select cs_code  from csession  where " & vsddate.ToString("HHmm") & " between  TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    cscode = cmd.ExecuteScalar & ""
                Else
                    ' Applies the same time-window test, but only to sessions linked to this
                    ' doctor at this hospital through DOCSESSION.
                    sQuery = "select csession.cs_code  from csession,docsession "
                    sQuery += " where CSESSION.CS_CODE =DOCSESSION.CS_CODE and DOCSESSION.DO_CODE =? and DOCSESSION.SSC_MHCODE =? "
                    sQuery += " and " & vsddate.ToString("HHmm") & " between  TO_NUMBER(to_char(CSN_STIME, 'hh24mi')) and  TO_NUMBER(to_char(CSN_ETIME, 'hh24mi')) order by 1"
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    cmd.Parameters.AddWithValue("?", docode & "")
                    cmd.Parameters.AddWithValue("?", mhcode & "")
                    cscode = cmd.ExecuteScalar & ""
                End If
            End If
            ' Rows with a blank VSC_SLNO are excluded. A VSC_CANCEL of 'P' still counts as active,
            ' alongside null.
            sQuery = " select count ( *) counts from visitdetl where pt_no =? and do_code =? and  "
            sQuery += "cs_code =? and vsd_Date =to_date(?,'dd/MM/yyyy') and vsc_slno <> ' '  "
            sQuery += "and mh_code =? and (vsc_cancel is null or vsc_cancel='P') "
            cmd.CommandText = sQuery
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", ptno & "")
            cmd.Parameters.AddWithValue("?", docode & "")
            cmd.Parameters.AddWithValue("?", cscode & "")
            ' The invariant culture keeps the string in the form the 'dd/MM/yyyy' mask of to_date
            ' expects on any server locale. The time part of vsddate is dropped from this
            ' comparison.
            cmd.Parameters.AddWithValue("?", vsddate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            cmd.Parameters.AddWithValue("?", mhcode & "")
            ' ExecuteScalar returns the database count, which is converted implicitly to Integer
            ' on assignment.
            iCount = cmd.ExecuteScalar
            con.Close()
            Return iCount

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The database error is kept as InnerException, so callers can still inspect it.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Compares the INS_SLNO and SC_CODE stored on an existing visit with the values the caller
    ''' passes in. Returns False only when the visit exists and either value differs. No matching
    ''' visit, a full match, or any error all return True.
    ''' </summary>
    Public Function CheckVisitForSeparateBill(ByVal vscSlno As String, ByVal Pt_no As String, ByVal insSlno As String, ByVal SC_CODE As String) As Boolean
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sQuery As String
        Dim sInssLno As String = ""
        Dim sSc_Code As String = ""
        Dim oDt As New DataTable


        Try
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            cmd.Connection = con

            sQuery = "Select INS_SLNO,SC_CODE from visitkey where pt_no=?"
            sQuery = sQuery + " AND VSC_SLNO=? and VSC_MHCODE=?"
            cmd.Parameters.AddWithValue("?", Pt_no & "")
            cmd.Parameters.AddWithValue("?", vscSlno & "")
            ' The hospital code comes from the session key "HoCode". The three values are added in
            ' the marker order pt_no, VSC_SLNO, VSC_MHCODE.
            cmd.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")


            cmd.CommandText = sQuery
            ' The query text and both pairs of compared values are written to the log file on
            ' every call, not only on errors.
            clsAppSettings.SaveTextToFile("Query :" & sQuery, Nothing, "", "")
            Using oReader As OleDbDataReader = cmd.ExecuteReader()
                oDt.Load(oReader)
            End Using
            con.Close()
            If oDt.Rows.Count > 0 Then
                ' Appending "" turns a DBNull column into "", so a null INS_SLNO compares equal to
                ' an empty argument. Only the first returned row is examined.
                sInssLno = oDt.Rows(0).Item("INS_SLNO") & ""
                sSc_Code = oDt.Rows(0).Item("SC_CODE") & ""
                clsAppSettings.SaveTextToFile("Insslno1 :" & sInssLno, Nothing, "", "")
                clsAppSettings.SaveTextToFile("Insslno2 :" & insSlno, Nothing, "", "")
                clsAppSettings.SaveTextToFile("Sccode1 :" & sSc_Code, Nothing, "", "")
                clsAppSettings.SaveTextToFile("Sccode2 :" & SC_CODE, Nothing, "", "")
                ' Either mismatch is enough to return False. For example, equal serials but a
                ' stored SC_CODE "A1" against "B2" gives False.
                If sInssLno <> insSlno Or sSc_Code <> SC_CODE Then
                    Return False
                Else
                    Return True
                End If
            Else
                Return True
            End If

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are swallowed and reported as True, the same answer as a matching visit.
            Return True
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the ID number from the patient's document row whose ID_CODE is the one flagged
    ''' 'PANCARD' in idproofs. Gives "" when the patient has no such row and Nothing when the query
    ''' fails, including when the subquery finds more than one idproofs row.
    ''' </summary>
    Public Function GetPANCardDetails(ByVal PatientNo As String) As String

        Dim clsAppSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader

        Dim sQuery As String = ""
        Dim PanCardDetails As String = ""
        Dim sInssLno As String = ""
        Dim sSc_Code As String = ""

        Try

            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con

            sQuery = "     select PTC_IDNUMBER from PATDOCUMENTDETL where pt_no=? and"
            sQuery += "  PATDOCUMENTDETL.id_code=(select ID_CODE from idproofs where IDC_UNIQUEID='PANCARD')"
            cmd.Parameters.AddWithValue("?", PatientNo & "")

            cmd.CommandText = sQuery
            ' If the patient has several rows of that ID type, ExecuteScalar keeps only the first
            ' row's value.
            PanCardDetails = cmd.ExecuteScalar & ""
            Return PanCardDetails

        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Lists PATREGISTRATION records with their lookup descriptions, all outer-joined so that a
    ''' missing code yields nulls rather than dropping the patient. All three filters are optional.
    ''' With none given, the result holds every record whose PRC_PTNO is null, ordered by
    ''' registration date. Returns Nothing on failure.
    ''' </summary>
    Public Function GetKIOSKRegPatients(Optional ByVal PatientNo As String = "", Optional ByVal SearchDate As Date = Nothing, Optional ByVal RegNo As String = "") As DataTable
        Dim clsAppSettings As New AppSettings
        Dim Con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sQuery As String = ""
        Dim strValue As String = ""
        Dim sAlias As String = ""
        Dim dt As New DataTable

        Try
            Con.ConnectionString = clsAppSettings.GetConnectionString
            Con.Open()
            cmd.Connection = Con

            sQuery = "SELECT PATREGISTRATION.PR_NO,PATREGISTRATION.SA_CODE, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_PTNAME), "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_LOADD1)PRC_LOADD1, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_LOADD2)PRC_LOADD2, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_LOADD3)PRC_LOADD3, "
            sQuery += "  INITCAP(PATREGISTRATION.PRC_LOADD4) PRC_LOADD4, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_PRADD1)PRC_PRADD1, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_PRADD2)PRC_PRADD2, "
            sQuery += "  INITCAP (PATREGISTRATION.PRC_PRADD3)PRC_PRADD3, "
            sQuery += "  INITCAP(PATREGISTRATION.PRC_PRADD4) PRC_PRADD4, "
            sQuery += "  INITCAP(PATREGISTRATION.PRC_PRADD5) PRC_PRADD5, "
            sQuery += "  PATREGISTRATION.PRC_PRPIN,PATREGISTRATION.PRC_LOPIN,"
            sQuery += "  PATREGISTRATION.PRC_LOPHONE, "
            sQuery += "  PATREGISTRATION.PRC_SEX, "
            sQuery += "  PATREGISTRATION.PRD_DOB, "
            sQuery += "  PATREGISTRATION.PRD_DATE, "
            sQuery += "  PATREGISTRATION.PRN_YEARAGE, "
            sQuery += "  PATREGISTRATION.PRN_MONTHAGE, "
            sQuery += "  PATREGISTRATION.PRN_DAYAGE, "
            sQuery += "  PATREGISTRATION.PRC_PTNAME PRC_PTNAME, "
            ' Builds an age-plus-sex label from the first non-zero age unit. Year 34 gives
            ' "34Y/Male"; year 0 and month 5 gives "5M/Female"; all zero gives " " followed by the
            ' sex word. Sex codes other than M, F, T and O, including null, fall back to "Other".
            sQuery += "  (DECODE(NVL(PRN_YEARAGE,0),0,DECODE(NVL(PRN_MONTHAGE,0),0, DECODE(NVL(PRN_DAYAGE,0),0,' ',TO_CHAR(PRN_DAYAGE) "
            sQuery += "  ||'D/') ,TO_CHAR(PRN_MONTHAGE) "
            sQuery += "  ||'M/') ,TO_CHAR(PRN_YEARAGE) "
            sQuery += "  ||'Y/') "
            sQuery += "  || DECODE(PATREGISTRATION.PRC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other') )Age, "
            ' Joins the permanent address lines, adding ", " after a line only when that line is
            ' non-null. For example, "12 Main St", null, "Town" gives "12 Main St, Town".
            ' PRC_PRADD5 gets no trailing separator.
            sQuery += "  PRC_PRADD1 "
            sQuery += "  || DECODE(PRC_PRADD1,NULL,'',', ') "
            sQuery += "  || PRC_PRADD2 "
            sQuery += "  ||DECODE(PRC_PRADD2,NULL,'',', ') "
            sQuery += "  || PRC_PRADD3 "
            sQuery += "  ||DECODE(PRC_PRADD3,NULL,'',', ') "
            sQuery += "  || PRC_PRADD4  "
            sQuery += "  ||DECODE(PRC_PRADD4,NULL,'',', ') "
            sQuery += "  || PRC_PRADD5 PtAddress, "
            ' Joins the four local address lines by the same rule.
            sQuery += "  PRC_LOADD1 "
            sQuery += "  || DECODE(PRC_LOADD1,NULL,'',', ') "
            sQuery += "  || PRC_LOADD2 "
            sQuery += "  ||DECODE(PRC_LOADD2,NULL,'',', ') "
            sQuery += "  || PRC_LOADD3 "
            sQuery += "  ||DECODE(PRC_LOADD3,NULL,'',', ') "
            sQuery += "  || PRC_LOADD4 PtLocalAddress ,DOCTOR.DO_CODE,DOCTOR.DOC_NAME,PATREGISTRATION.PRC_MOBILE,PATREGISTRATION.PRC_DTCODE, "
            sQuery += "  DEPARTMENT.DPC_DESC, DEPARTMENT.DP_CODE,PATREGISTRATION.PRC_EMAIL ,PATREGISTRATION.MS_CODE,MSTATUS.MSC_DESC,PATREGISTRATION.PRC_RELATION ,PATREGISTRATION.RE_CODE,"
            sQuery += " RELATION.REC_DESC ,PATREGISTRATION.RG_CODE,REGION.RGC_DESC ,PATREGISTRATION.RL_CODE,RELIGION.RLC_DESC,"
            sQuery += " OCCUPATION.OC_CODE,OCCUPATION.OCC_DESC ,"
            sQuery += "   (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = PATREGISTRATION.PRC_DTCODE) DT_DESC,PATREGISTRATION.PRC_DTCODE ,"
            sQuery += "       (SELECT ST_DESC FROM STATE WHERE STATE.ST_CODE = PATREGISTRATION.ST_CODE) PRST_DESC,PATREGISTRATION.ST_CODE,"
            sQuery += "   (SELECT RGC_DESC FROM REGION WHERE REGION.RG_CODE = PATREGISTRATION.PRC_PRRGCODE) PRRGC_DESC,PATREGISTRATION.PRC_PRRGCODE ,"
            sQuery += "   (SELECT DT_DESC FROM DISTRICT WHERE DISTRICT.DT_CODE = PATREGISTRATION.PRC_PRDTCODE) PRDT_DESC,PATREGISTRATION.PRC_PRDTCODE ,"
            sQuery += "       (SELECT ST_DESC FROM STATE WHERE STATE.ST_CODE = PATREGISTRATION.PRC_PRSTCODE) PERMST_DESC,PATREGISTRATION.PRC_PRSTCODE,"
            ' docregfee is 0 when the doctor has no active DOCTOR_MULTI row for the session's
            ' hospital.
            sQuery += "             nvl(DOCTOR_MULTI.don_regfee,0) docregfee , "
            sQuery += "       DEPARTMENT.DPC_PTNOSTARTCHAR,NATIONALITY.NC_CODE,NATIONALITY.NCC_NATION,NVL(PRC_SIGNED,'N') SIGNED,PRC_SIGNFILENAME , "
            sQuery += " PATREGISTRATION.PRC_AADHAARID,SALUTATION.SAC_ALIAS,PATREGISTRATION.PRC_CONSENTAPROVEDBY,PATREGISTRATION.PRC_REFREQHOCODE, "
            sQuery += " PATREGISTRATION.PRC_REFREQDOCODE,REFHOSP.RHC_DESC REFHOSPITAL,REFDOCTOR.DOC_NAME REFDOCNAME ,CONSRELATION.REC_DESC CONSRELATIONDESC "
            sQuery += "  FROM PATREGISTRATION, "
            sQuery += "  SALUTATION,DOCTOR,DEPARTMENT,SPECIALITY,MSTATUS,RELATION,RELIGION,REGION,OCCUPATION,DOCTOR_MULTI,NATIONALITY, "
            sQuery += " REFHOSP,REFDOCTOR,RELATION CONSRELATION "
            sQuery += "  WHERE PATREGISTRATION.SA_CODE=SALUTATION.SA_CODE(+)"
            sQuery += "  AND PATREGISTRATION.DO_CODE=DOCTOR.DO_CODE(+) "
            sQuery += " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE(+)"
            sQuery += " AND SPECIALITY.DP_CODE=DEPARTMENT.DP_CODE(+)"
            sQuery += " AND PATREGISTRATION.MS_CODE=MSTATUS.MS_CODE(+)"
            sQuery += " AND PATREGISTRATION.RG_CODE=REGION.RG_CODE(+)"
            sQuery += " AND PATREGISTRATION.RL_CODE=RELIGION.RL_CODE(+)"
            sQuery += " AND PATREGISTRATION.OC_CODE=OCCUPATION.OC_CODE(+)"
            sQuery += " AND  PATREGISTRATION.RE_CODE  =RELATION.RE_CODE(+)"
            sQuery += " AND  PATREGISTRATION.NC_CODE  =NATIONALITY.NC_CODE(+) "
            sQuery += "   AND  DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE(+)             "
            sQuery += " AND PATREGISTRATION.PRC_REFREQHOCODE=REFHOSP.RH_CODE(+) "
            sQuery += " AND PATREGISTRATION.PRC_REFREQDOCODE=REFDOCTOR.DO_CODE(+) "
            sQuery += " AND PATREGISTRATION.PRC_CONSIGNEDREL_CODE=CONSRELATION.RE_CODE(+) "

            ' Placing (+) on these DOCTOR_MULTI filters keeps them inside the outer join. A
            ' missing active row then nulls the fee columns instead of removing the patient.
            sQuery += "  AND  DOCTOR_MULTI.DOC_STATUS(+) = 'Y' "
            sQuery += "   AND  DOCTOR_MULTI.MH_CODE(+) = ?  "
            ' This marker comes first in the SQL, so its value must be added before the optional
            ' PR_NO and PRC_PTNO values that follow.
            cmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HOCODE") & "")
            If PatientNo.Length > 0 Then
                sQuery += "  AND PATREGISTRATION.PR_NO=? "
                cmd.Parameters.AddWithValue("?", PatientNo)
            End If
            ' A Date parameter cannot be null; Nothing means #1/1/0001#, so an omitted date skips
            ' this filter. A given date matches the whole day, from 00:00:00 to 23:59:59.
            If SearchDate <> Nothing Then
                sQuery += " AND PATREGISTRATION.PRD_DATE BETWEEN TO_DATE('" & SearchDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sQuery += " AND TO_DATE('" & SearchDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
            End If
            ' Without a RegNo, the list is limited to records whose PRC_PTNO is null. Rows that
            ' already carry a PRC_PTNO drop out.
            If RegNo.Length > 0 Then
                sQuery += "  AND PATREGISTRATION.PRC_PTNO=? "
                cmd.Parameters.AddWithValue("?", RegNo)
            Else
                sQuery += " AND PATREGISTRATION.PRC_PTNO IS NULL"
            End If

            sQuery += " ORDER BY PRD_DATE "
            cmd.CommandText = sQuery
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            Con.Close()
            Return dt
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns one more than the highest existing PR_NO; for example, 41 gives 42. On an empty
    ''' table it returns 1, because nvl turns the null MAX into 0. Returns 0 on failure.
    ''' </summary>
    Public Function GetKRPatientNo() As Integer
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim dt As DataTable

        Dim sQuery As String = ""
        Dim clsFunctions As New ClassDbFunctions
        Dim dblAutoSlno As String = ""
        Dim numValue As Integer = 0
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            sClinicalUser = clsAppSettings.GetClinicalUser
            cmd.Connection = con
            sQuery = "select nvl(max(PR_NO),0)+1 from patregistration "
            cmd.CommandText = sQuery
            numValue = cmd.ExecuteScalar & If(IsDBNull(cmd.ExecuteScalar), "1", "")
            Return numValue
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Looks up the PRC_PTNO recorded for the registration row with this PR_NO. Gives "" when the
    ''' row is missing or the column is null, and Nothing on failure. The Integer argument is
    ''' written into the SQL text directly.
    ''' </summary>
    Public Function GetKioskRegPatientNumber(ByVal PrNo As Integer) As String
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim dt As DataTable

        Dim sQuery As String = ""
        Dim clsFunctions As New ClassDbFunctions
        Dim dblAutoSlno As String = ""
        Dim StrValue As String = ""
        Try
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            sClinicalUser = clsAppSettings.GetClinicalUser
            cmd.Connection = con
            sQuery = "select prc_ptno from patregistration where pr_no=" & PrNo & " "
            cmd.CommandText = sQuery
            StrValue = cmd.ExecuteScalar & ""
            Return StrValue
        Catch ex As Exception
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Close()
        End Try
    End Function
    ''' <summary>
    ''' Replaces all identity-document rows of one patient with the entries in docuuploadlist,
    ''' inside one transaction. Either the delete and every insert commit together, or on any error
    ''' all are rolled back and the old rows stay. Returns True after commit; the Catch returns
    ''' Nothing, which this Boolean function hands back as False. An empty list leaves the patient
    ''' with no document rows.
    ''' </summary>
    Public Function SavePatientAttachments(ByVal _patientDto As PatientDto) As Boolean
        Dim clsAppSettings As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dr As OleDbDataReader
        Dim dt As DataTable

        Dim sQuery As String = ""
        Dim clsFunctions As New ClassDbFunctions
        Dim dblAutoSlno As String = ""
        Dim StrValue As String = ""
        Dim trans As OleDbTransaction = Nothing
        Try
            Dim oSlno As Object
            con.ConnectionString = clsAppSettings.GetConnectionString
            con.Open()
            sClinicalUser = clsAppSettings.GetClinicalUser
            cmd.Connection = con
            ' The transaction must be attached to the command before any execution. OLE DB rejects
            ' a command on a connection with a pending local transaction unless the command
            ' carries that transaction.
            trans = con.BeginTransaction()
            cmd.Transaction = trans
            sQuery = " DELETE FROM  PATDOCUMENTDETL WHERE PT_NO=? "
            cmd.CommandText = sQuery
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", _patientDto.PtNo & "")
            cmd.ExecuteNonQuery()
            With _patientDto.docuuploadlist
                For i As Integer = 0 To _patientDto.docuuploadlist.Count - 1
                    ' PDN_SLNO is numbered across the whole table, not per patient. Each insert
                    ' reads the current maximum, which includes rows already inserted in this
                    ' transaction. For example, a maximum of 118 makes the new rows 119, 120, and
                    ' so on.
                    sQuery = "select MAX(PDN_SLNO) from PATDOCUMENTDETL "
                    cmd.CommandText = sQuery
                    cmd.Parameters.Clear()
                    oSlno = cmd.ExecuteScalar()
                    ' On an empty table MAX returns DBNull, whose ToString is "", so numbering
                    ' starts at 1.
                    If oSlno.ToString = "" Then
                        oSlno = 0
                    End If
                    oSlno = Convert.ToDouble(oSlno) + 1
                    sQuery = " INSERT INTO PATDOCUMENTDETL (PT_NO,PDN_SLNO, "
                    sQuery += "                             PDD_DATE, "
                    sQuery += "                             PTC_FILENAME, "
                    sQuery += "                             ID_CODE, "
                    sQuery += "                             PTC_IDNUMBER) "
                    sQuery += "     VALUES (?, "
                    ' The serial is inlined as a quoted literal while the other values use
                    ' markers. The four AddWithValue calls below must follow the order PT_NO,
                    ' PTC_FILENAME, ID_CODE, PTC_IDNUMBER. Parameters were cleared just before the
                    ' MAX query, so the insert carries exactly these four.
                    sQuery += "             '" & oSlno & "', "
                    sQuery += "             sysdate, "
                    sQuery += "             ?, "
                    sQuery += "             ?, "
                    sQuery += "             ?) "
                    cmd.CommandText = sQuery
                    cmd.Parameters.AddWithValue("?", _patientDto.PtNo & "")
                    cmd.Parameters.AddWithValue("?", _patientDto.docuuploadlist(i).PTC_FILENAME & "")
                    cmd.Parameters.AddWithValue("?", _patientDto.docuuploadlist(i).ID_CODE & "")
                    cmd.Parameters.AddWithValue("?", _patientDto.docuuploadlist(i).PTC_IDNUMBER & "")
                    cmd.ExecuteNonQuery()
                Next
            End With
            trans.Commit()
            Return True
        Catch ex As Exception
            ' Rollback runs only once BeginTransaction has succeeded. A failure while opening the
            ' connection is only logged.
            If trans IsNot Nothing Then trans.Rollback()
            clsAppSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Close()
        End Try
    End Function
End Class
