' Reads patient-registration data from an Oracle-style database over OLE DB: portal settings, the
' token-check flag, portal insurance, patients found by service number, single-patient details and
' visit history. Each public method opens its own connection from AppSettings.GetConnectionString,
' builds the SQL by concatenation with single quotes doubled inside string literals, loads a
' scalar or a DataTable, and disposes the command and connection in Finally. Failures are logged
' through SaveTextToFile together with the current request's raw URL, so these methods expect to
' run inside an HTTP request. Some methods then rethrow the error wrapped as "Failed "; the others
' return Nothing. GetFilterConditions separately turns a Criteria list into a text fragment of
' conditions.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext


Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Turns each CriteriaItem into "column operator value" followed by its link operator and joins
    ''' them in order, so the result ends with the last item's link operator. For example, Field
    ''' "ApBk_PtName", Operators "like", value "O'Neil" and LinkOperators "AND" give "PTC_NAME like
    ''' '%O''Neil%'  AND ".
    ''' </summary>
    Private Function GetFilterConditions(ByVal _Criteria As Criteria) As String
        Dim strFilter As String = ""
        Dim strFilterCriteria As String = ""
        For Each ObjCriteriaItem As CriteriaItem In _Criteria.GetCriteria
            ' Maps each criteria field name to a database column. An unrecognised field leaves
            ' strFilterCriteria as it was: empty for the first item, and the single space from the
            ' reset below for later items.
            Select Case ObjCriteriaItem.Field
                Case "ApBk_SLNO"
                    strFilterCriteria = "BK_SLNO"
                Case "ApBk_LocalHospitalCode"
                    strFilterCriteria = "LH_CODE"
                Case "ApBk_DoctorCode"
                    strFilterCriteria = "DO_CODE"
                Case "ApBk_AppDate"
                    strFilterCriteria = "PTD_DATE"
                Case "ApBk_AppToken"
                    strFilterCriteria = "DON_TOKEN"

                Case "ApBk_SessionCode"
                    strFilterCriteria = "CS_CODE"
                Case "ApBk_PtNo"
                    strFilterCriteria = "PT_NO"

                Case "ApBk_AppFrom"
                    strFilterCriteria = "PTD_DATETIME"
                Case "ApBk_AppTo"
                    strFilterCriteria = "PTD_TODATETIME"
                Case "ApBk_AppHospitalCode"
                    strFilterCriteria = "MH_CODE"

                Case "ApBk_PtSalutationCode"
                    strFilterCriteria = "SA_CODE"
                Case "ApBk_PtName"
                    strFilterCriteria = "PTC_NAME"
                Case "ApBk_PtAddress"
                    strFilterCriteria = "PTC_ADD1"

                Case "ApBk_PtEmail"
                    strFilterCriteria = "PTC_EMAIL"
                Case "ApBk_PtMobile"
                    strFilterCriteria = "PTC_MOBILE"
                Case "ApBk_PtPhone"
                    strFilterCriteria = "PTC_CONTACT"

                Case "ApBk_AppRemarks"
                    strFilterCriteria = "PTC_REMARKS"
                Case "ApBk_AppCreatedOn"
                    strFilterCriteria = "DOD_EDDATE"
                Case "ApBk_AppUserCode"
                    strFilterCriteria = "US_CODE"

                Case "ApBk_AppStandBy"
                    strFilterCriteria = "PTC_STANDBY"
                Case "ApBk_AppConfirm"
                    strFilterCriteria = "PTC_CONFIRM"
                Case "ApBk_AppCancel"
                    strFilterCriteria = "ADC_CANCEL"

                Case "ApBk_AppCancelRemark"
                    strFilterCriteria = "ADV_CANCELREMARK"
                Case "ApBk_AppFromModule"
                    strFilterCriteria = "ADV_FROM"
                Case "EditDate"
                    strFilterCriteria = "ADV_EDDATE"
            End Select


            ' The operator is upper-cased only to pick the case. The text appended keeps the
            ' caller's casing.
            Select Case ObjCriteriaItem.Operators.ToUpper
                Case "LIKE"

                    ' LIKE always wraps the value in % on both sides, so it matches the value
                    ' anywhere in the column, and the value is handled as text whatever its type.
                    strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " '%" & Replace(CStr(ObjCriteriaItem.FieldValue), "'", "''") & "%'"
                Case Else

                    ' The value's quoting is chosen from its runtime type name. Strings are quoted
                    ' with embedded quotes doubled, and Decimal, Int64 and Int32 values go in
                    ' unquoted. A type name matching no case appends nothing, leaving only the
                    ' column name.
                    Select Case ObjCriteriaItem.FieldValue.GetType.ToString
                        Case "System.String"
                            strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " '" & Replace(CStr(ObjCriteriaItem.FieldValue), "'", "''") & "'"
                        Case "System.Decimal"
                            strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " " & ObjCriteriaItem.FieldValue & ""
                        Case "System.Int64"
                            strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " " & ObjCriteriaItem.FieldValue & ""
                        Case "System.Int32"
                            strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " " & ObjCriteriaItem.FieldValue & ""
                        Case "System.Datetime"
                            strFilterCriteria = strFilterCriteria & " " & ObjCriteriaItem.Operators & " " & ObjCriteriaItem.FieldValue & ""

                    End Select

            End Select

            ' After any appended operator this length is above zero. Only an unrecognised first
            ' field combined with an unmatched value type is skipped.
            If strFilterCriteria.Length > 0 Then
                strFilter += strFilterCriteria & "  " & ObjCriteriaItem.LinkOperators & " "
                ' The reset is a single space, not an empty string. A later unrecognised field
                ' therefore still yields a leading-space fragment rather than being skipped.
                strFilterCriteria = " "
            End If
        Next
        Return strFilter
    End Function

#Region "portalsettings"
    ''' <summary>
    ''' Returns the PSC_ALLOWREGISTRATION value for one hospital code. If no row matches,
    ''' ExecuteScalar gives Nothing and that is returned.
    ''' </summary>
    Public Function Getportalsettings(ByVal mhcode As String) As String

        Dim appset As New AppSettings()
        Dim cmdTrans As OleDbCommand
        Dim ocntrans As New OleDbConnection
        cmdTrans = New OleDbCommand

        Dim strsql As String = ""
        Dim chkAgree As String = ""

        Try

            ocntrans.ConnectionString = appset.GetConnectionString
            ocntrans.Open()
            cmdTrans.Connection = ocntrans
            strsql = " select PORTALSETTINGS.PSC_ALLOWREGISTRATION " & _
                 " from portalsettings where PORTALSETTINGS.MH_CODE ='" & Replace(mhcode, "'", "''") & "' "
            cmdTrans.CommandText = strsql

            ' Only the first column of the first row is used. If several portalsettings rows share
            ' the code, the extra rows are ignored.
            chkAgree = cmdTrans.ExecuteScalar

            ocntrans.Close()

            Return chkAgree

        Catch ex As Exception

            ' Logs the declaring type, method name, message and request URL. The error is then
            ' rethrown so callers see the failure.
            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed ", ex)

        Finally

            cmdTrans.Dispose()
            ocntrans.Dispose()

        End Try


    End Function

    ''' <summary>
    ''' Returns the OPC_TOKEN_CHK flag from VW_OPPARAM. The hospital code is taken from the session
    ''' value "HoCode", not from the mhcode argument.
    ''' </summary>
    Public Function CheckTokenorTime(Optional ByVal mhcode As String = "") As String

        Dim appset As New AppSettings()
        Dim cmdTrans As OleDbCommand
        Dim ocntrans As New OleDbConnection
        cmdTrans = New OleDbCommand

        Dim strsql As String = ""
        Dim chkAgree As String = ""

        Try

            ocntrans.ConnectionString = appset.GetConnectionString
            ocntrans.Open()
            cmdTrans.Connection = ocntrans
            ' nvl turns a null flag into 'N' for an existing row. When no row matches the
            ' session's code, the result is Nothing instead.
            strsql = " select nvl(OPC_TOKEN_CHK,'N')OPC_TOKEN_CHK  from VW_OPPARAM where MH_CODE='" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "'"
            cmdTrans.CommandText = strsql

            chkAgree = cmdTrans.ExecuteScalar

            ocntrans.Close()

            Return chkAgree

        Catch ex As Exception

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed ", ex)

        Finally

            cmdTrans.Dispose()
            ocntrans.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Lists the policy and insurer descriptions, initcapped, for one portal member. Rows are found
    ''' by PUN_SLNO when punslno parses to a nonzero number, otherwise by patient number. On any
    ''' query error it logs and returns Nothing.
    ''' </summary>
    Public Function GetPPInsurancedetails(Optional ByVal punslno As String = "", Optional ByVal memberslno As String = "", Optional ByVal ptno As String = "") As DataTable

        Dim objTrans As OleDbTransaction
        Dim appset As New AppSettings()

        Dim dt As DataTable
        Dim cmdTrans As New OleDbCommand
        Dim cnn As New OleDbConnection

        Dim strSql As String = ""
        dt = New DataTable

        ' The connection is opened before the Try. A failure here reaches the caller directly,
        ' without the logging below.
        cnn.ConnectionString = appset.GetConnectionString
        cnn.Open()
        cmdTrans.Connection = cnn

        Try

            strSql = "SELECT initcap(PPC_DESC) PPC_DESC, "
            strSql &= "  initcap(PIC_DESC) PIC_DESC "
            strSql &= "FROM PORTALINSURANCE, "
            strSql &= "  PORTALPOLICYMAST, "
            strSql &= "  PORTALINSURANCEMAST, "
            strSql &= "  PORTALPATIENTS "
            strSql &= "WHERE PORTALINSURANCE.PI_CODE    =PORTALINSURANCEMAST.PI_CODE "
            strSql &= "AND PORTALINSURANCE.PP_CODE      =PORTALPOLICYMAST.PP_CODE "
            strSql &= "AND PORTALINSURANCE.PIC_SLNO     = PORTALPATIENTS.PIC_SLNO "
            ' Val reads leading digits, so "0012" becomes 12 and filters on PUN_SLNO = 12. An
            ' empty string, "0" or "abc" gives 0 and switches to matching pt_no instead.
            If Val(punslno.Trim) <> 0 Then
                strSql &= "AND PORTALPATIENTS.PUN_SLNO      =" & Val(punslno.Trim) & " "
            Else
                strSql &= "AND PORTALPATIENTS.pt_no      ='" & ptno.Trim.Replace("'", "''") & "' "
            End If
            ' memberslno always goes through Val, so non-numeric text becomes member number 0.
            strSql &= "AND PORTALPATIENTS.PPN_MEMBERSLNO=" & Val(memberslno.Trim) & " "

            cmdTrans.CommandText = strSql
            Using dtr As OleDbDataReader = cmdTrans.ExecuteReader
                dt.Load(dtr)
            End Using
            cnn.Close()

            Return dt
        Catch ex As Exception

            If objTrans IsNot Nothing Then objTrans.Rollback()

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmdTrans.Dispose()
            cnn.Dispose()

        End Try


    End Function

#End Region

#Region "GetServiceNumberWiseSearch"
    ''' <summary>
    ''' Searches patients of one hospital by service number, case-insensitively, returning address,
    ''' phone, salutation alias, photo name and a decoded sex. Results are ordered by service
    ''' number.
    ''' </summary>
    Public Function GetServiceNumberWiseSearch(ByVal patserviceno As String, ByVal mhcode As String, Optional ByVal starting As Boolean = False) As DataTable
        Dim appset As New AppSettings()

        Dim cmdTrans As OleDbCommand
        Dim cnn As New OleDbConnection
        cmdTrans = New OleDbCommand
        Dim dt As DataTable
        dt = New DataTable

        Dim strSql As String = ""
        Try

            cnn.ConnectionString = appset.GetConnectionString
            cnn.Open()
            cmdTrans.Connection = cnn


            strSql = "   SELECT PATIENT.PT_NO, "
            strSql &= "         PATIENT.PTD_DATE, "
            strSql &= "         INITCAP (PATIENT.PTC_PTNAME) PTC_PTNAME, "
            strSql &= "         Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')Sex , "
            strSql &= "         PATIENT.PTC_LOADD1, "
            strSql &= "         PATIENT.PTC_LOADD2, "
            strSql &= "         PATIENT.PTC_LOADD3, "
            strSql &= "         PATIENT.PTC_LOADD4, "
            strSql &= "         PATIENT.PTC_LOPIN, "
            strSql &= "         PATIENT.PTC_LOPHONE, "
            strSql &= "         SALUTATION.SAC_ALIAS, "
            strSql &= "         PATIENT.SA_CODE, "
            strSql &= "         PATIENT.PTC_SERVNO, "
            strSql &= "        patient.PTC_PATIENTIMAGENAME as PtPhoto "
            strSql &= "    FROM PATIENT, SALUTATION "
            ' This is an inner join, so a patient whose SA_CODE has no SALUTATION row is left out
            ' of the results.
            strSql &= "   WHERE patient.sa_code = salutation.sa_code "

            ' With starting set, "ab12" becomes LIKE 'AB12%' and matches only service numbers that
            ' begin with it. Otherwise it becomes LIKE '%AB12%' and matches the text anywhere.
            If starting Then
                strSql &= "         AND (upper(PATIENT.PTC_SERVNO) LIKE '" & patserviceno.ToUpper.Replace("'", "''") & "%') "
            Else
                strSql &= "    AND (upper(PATIENT.PTC_SERVNO) LIKE '%" & patserviceno.ToUpper.Replace("'", "''") & "%') "
            End If

            strSql &= "         AND PATIENT.PTC_MHCODE = '" & Replace(mhcode, "'", "''") & "' "
            strSql &= "ORDER BY PATIENT.PTC_SERVNO ASC "


            cmdTrans.CommandText = strSql
            Using dtr As OleDbDataReader = cmdTrans.ExecuteReader
                dt.Load(dtr)
            End Using
            cnn.Close()

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Throw New Exception("Failed ", ex)

        Finally
            cmdTrans.Dispose()
            cnn.Dispose()

        End Try


    End Function


#End Region
#Region "further code"

    ''' <summary>
    ''' Fetches one patient's name, age parts, mobile, email and an MLC marker by exact patient
    ''' number. On error it logs and, having no Return in the handler, returns Nothing.
    ''' </summary>
    Public Function GetpatientDetails(ByVal patientno As String) As DataTable
        Dim appset As New AppSettings()

        Dim cmdTrans As OleDbCommand
        Dim cnn As New OleDbConnection
        cmdTrans = New OleDbCommand
        Dim dt As DataTable
        dt = New DataTable

        Try
            Dim strSql As String = ""
            cnn.ConnectionString = appset.GetConnectionString
            cnn.Open()
            cmdTrans.Connection = cnn


            strSql = " SELECT ""PATIENT"".""PT_NO"",    "
            strSql &= "         ""PATIENT"".""PTD_DATE"",    "
            strSql &= "         ""PATIENT"".""PTC_PTNAME"",    "
            ' Unlisted or null sex codes fall to the final default, 'Other'.
            strSql &= "   Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')Sex , "
            strSql &= "         ""PATIENT"".""PTN_DAYAGE"",    "
            strSql &= "         ""PATIENT"".""PTN_MONTHAGE"",    "
            strSql &= "         ""PATIENT"".""PTN_YEARAGE""  , ptc_char,PATIENT.PTC_MOBILE,PATIENT.PTC_EMAIL,  "
            ' The subquery counts MLCENTRY rows for the patient. A count of 0 yields an empty MLC
            ' column, and any other count yields the text 'MLC'.
            strSql &= "decode((select nvl(count(MLCENTRY.PT_NO),0)  "
            strSql &= "from MLCENTRY  where MLCENTRY.pt_no=PATIENT.pt_no),0,'','MLC')MLC "
            strSql &= "    FROM ""PATIENT""  "
            strSql &= "where  ""PATIENT"".""PT_NO"" = '" & Replace(patientno, "'", "''") & "' "

            cmdTrans.CommandText = strSql
            Using dtr As OleDbDataReader = cmdTrans.ExecuteReader
                dt.Load(dtr)
            End Using
            cnn.Close()

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmdTrans.Dispose()
            cnn.Dispose()
        End Try

    End Function
#End Region
#Region "Patientvisitdetail"
    ''' <summary>
    ''' Lists non-cancelled visits at one hospital within a date range, ordered by doctor name and
    ''' then visit date. Each row carries the doctor with salutation, the fee and entry type
    ''' decoded, the user alias, refund, booking and receipt numbers, and the patient name. Patient
    ''' number and name filters apply only when non-blank; on error it logs and returns Nothing.
    ''' </summary>
    Public Function GetPatientVisitDetail(ByVal PatNo As String, ByVal frmVal As String, ByVal toVal As String, ByVal mhcode As String, Optional ByVal PatientName As String = "") As DataTable
        Dim appset As New AppSettings()
        Dim cmdTrans As OleDbCommand
        Dim cnn As New OleDbConnection
        cmdTrans = New OleDbCommand
        Dim dt As New DataTable

        Try

            Dim strSql As String = ""

            cnn.ConnectionString = appset.GetConnectionString
            cnn.Open()
            cmdTrans.Connection = cnn

            strSql = "  SELECT salutation.sac_alias||'. ' ||DOCTOR.DOC_NAME DocName,        "
            strSql &= "         VISITmast.VSD_DATE,    "
            ' Only 'Y' and 'N' are decoded. Any other fee code gives null, and entry codes outside
            ' V, N, A and C likewise give null.
            strSql &= "         decode(VISITDETL.VSC_FEES,'Y','Yes','N','NO')VSC_FEES ,  "
            strSql &= "      decode(VISITDETL.VSC_ENT,'V','Visit','N','NewRegistration','A','AdvanceBooking','C','CrossConsultation')ENT,    "
            strSql &= "         VISITDETL.PT_NO , "
            strSql &= "   (select usc_alias from users where us_code= visitdetl.us_code) uscalias, "
            strSql &= "            visitdetl.VSD_REFUND,VISITDETL.BK_SLNO,visitdetl.vsc_slno,  "
            ' Uses the visit master's RPC_SLNO when present. Otherwise it looks one up in
            ' advbookblck by the visit's booking number and doctor.
            strSql &= " decode(visitmast.RPC_SLNO,null,(select RPC_SLNO from  advbookblck where bk_slno=visitdetl.bk_slno and do_code=visitdetl.do_code),visitmast.RPC_SLNO) RPC_SLNO , initcap( PATIENT.PTC_PTNAME) PTC_NAME "
            strSql &= "    FROM VISITDETL,    "
            strSql &= "         DOCTOR  ,visitmast , salutation ,patient "
            strSql &= "   WHERE ( visitmast.vsc_slno = visitdetl.vsc_slno ) and "
            strSql &= "            ( DOCTOR.DO_CODE = VISITDETL.DO_CODE )    "
            If PatNo.Trim.Length > 0 Then
                strSql &= "       and   VISITDETL.PT_NO = '" & PatNo.Replace("'", "''") & "'  "

            End If

            ' The name match is a case-insensitive substring match on the patient's name.
            If PatientName.Trim.Length > 0 Then
                strSql &= "  AND UPPER(patient.PTC_PTNAME) LIKE '%" & PatientName.ToUpper.Replace("'", "''") & "%'"

            End If
            ' Outer join on patient keeps visits with no PATIENT row, whose name is then null.
            ' Such rows still drop out when a name filter is given.
            strSql &= " And patient.PT_NO(+) = VISITDETL.PT_NO"
            ' frmVal is parsed as a plain day, i.e. midnight. toVal is parsed with a time part, so
            ' the caller's time on the end date sets how much of that day is included; BETWEEN is
            ' inclusive at both ends.
            strSql &= "  and   VISITDETL.VSD_DATE between TO_DATE ('" & Replace(frmVal, "'", "''") & "', 'dd/mm/yyyy') and  "
            strSql &= "                                                 TO_DATE ('" & Replace(toVal, "'", "''") & "','dd/MM/yyyy hh24:mi:ss') and "
            strSql &= "                                                visitdetl.vsc_cancel is null and  "
            strSql &= "          VISITDETL.mh_code='" & Replace(mhcode, "'", "''") & "'  and  "
            ' The outer join keeps doctors whose SA_CODE has no salutation. Their DocName then
            ' starts with the text ". ".
            strSql &= "          salutation.sa_code(+)=doctor.sa_code "
            strSql &= "order by  DOCTOR.DOC_NAME,  VISITDETL.VSD_DATE "

            cmdTrans.CommandText = strSql
            Using dtr As OleDbDataReader = cmdTrans.ExecuteReader
                dt.Load(dtr)
            End Using
            cnn.Close()

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmdTrans.Dispose()
            cnn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Same patient lookup as GetpatientDetails without mobile and email. The name is prefixed with
    ''' the salutation alias and initcapped as one string. On error it logs and returns Nothing.
    ''' </summary>
    Public Function Getpatdetails(ByVal pattno As String) As DataTable
        Dim appset As New AppSettings()

        Dim cmdTrans As OleDbCommand
        Dim cnn As New OleDbConnection
        cmdTrans = New OleDbCommand
        Dim dt As DataTable
        dt = New DataTable

        Try
            Dim strSql As String = ""
            cnn.ConnectionString = appset.GetConnectionString
            cnn.Open()
            cmdTrans.Connection = cnn

            strSql = "   SELECT ""PATIENT"".""PT_NO"",    "
            strSql &= "         ""PATIENT"".""PTD_DATE"",    "
            strSql &= "      initcap(SALUTATION.SAC_ALIAS ||' . '|| PATIENT.PTC_PTNAME)PTC_PTNAME , "
            strSql &= "   Decode (PATIENT.PTC_SEX,'M','Male','F','Female','T','Transgender','O','Other','Other')Sex , "
            strSql &= "         ""PATIENT"".""PTN_DAYAGE"",    "
            strSql &= "         ""PATIENT"".""PTN_MONTHAGE"",    "
            strSql &= "         ""PATIENT"".""PTN_YEARAGE""  , ptc_char,  "
            strSql &= "decode((select nvl(count(MLCENTRY.PT_NO),0)  "
            strSql &= "from MLCENTRY  where MLCENTRY.pt_no=PATIENT.pt_no),0,'','MLC')MLC "
            strSql &= "    FROM ""PATIENT"" ,SALUTATION "
            ' The salutation join is outer, so a patient without a matching salutation is still
            ' returned, with the name preceded only by " . ".
            strSql &= "where  ""PATIENT"".""PT_NO"" = '" & Replace(pattno, "'", "''") & "' and  PATIENT.SA_CODE = SALUTATION.SA_CODE(+) "


            cmdTrans.CommandText = strSql
            Using dtr As OleDbDataReader = cmdTrans.ExecuteReader
                dt.Load(dtr)
            End Using
            cnn.Close()

            Return dt
        Catch ex As Exception

            appset.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

        Finally
            cmdTrans.Dispose()
            cnn.Dispose()
        End Try

    End Function
#End Region

End Class
