' Reads and writes accident-register and wound-certificate rows in ACCIDENTREG through OleDb with
' Oracle-style SQL (nvl, to_date, sysdate, (+) outer joins), scoped to the hospital code held in
' the web session under "hoCode". LoadAccidentRegWoundCert either maps an existing row to a DTO or
' builds defaults for a new one. SaveAccidentReg then finds the row again by the same patient,
' doctor and visit key and updates it, or inserts it with a fresh AR_SLNO. The police-intimation,
' print-log and approval methods later work on that row by the same key or by AR_SLNO. Each method
' opens and disposes its own connection from AppSettings, logs failures with SaveTextToFile and
' returns Nothing, False or 0, while PatDetails logs and rethrows.
Imports System.Web
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

''' <summary>
''' Holds no fields, so instances carry no state between calls. Each method builds a new
''' AppSettings, connection and command, and disposes the command and connection in its Finally
''' block.
''' </summary>
Public Class AccidentRegWoundCertificateDAL
    ''' <summary>
    ''' Looks up the register row by patient number, doctor code, visit/IP number and the session
    ''' hospital code. When a row exists its columns are copied into the DTO and DataExist is "Y".
    ''' Otherwise the DTO is seeded with the next certificate number, the hospital's clinical
    ''' defaults and findings from the consult or discharge summary, and DataExist is "N". Both
    ''' paths then add patient demographics. Returns Nothing if any step throws.
    ''' </summary>
    Public Function LoadAccidentRegWoundCert(ByVal _ptno As String, ByVal _vscslno As String, ByVal _docode As String, ByVal _pttype As String) As AccidentRegWoundCertificateDto
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim dtAR As New DataTable
        Dim dr As DataRow
        Dim drAR As DataRow
        Dim strSQL As String = ""
        ' Starts at 1 and is only replaced in the no-record branch, where it holds the next free
        ' certificate number.
        Dim intMax As Integer = 1
        Dim sClinicalUser As String = ""
        ' Supplies the clinical-user prefix, the connection string and the error log writer used
        ' below.
        Dim objAppSettings As New AppSettings
        Dim AccRegDto As New AccidentRegWoundCertificateDto
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn

            ' Key values are trimmed and any single quote is doubled, so a value such as O'Neil
            ' stays inside its SQL literal. The hospital code from the session limits the match to
            ' the current hospital.
            strSQL = "select * from " & sClinicalUser & " accidentreg where Pt_no='" & Replace(Trim(_ptno), "'", "''") & "' and Do_code='" & Replace(Trim(_docode), "'", "''") & "' and ip_no='" & Replace(Trim(_vscslno), "'", "''") & "' and acc_mhcode='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
            cmd.CommandText = strSQL
            Using Rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Rd)
            End Using
            ' If more than one row matches the key, each pass overwrites the same DTO, so the
            ' values from the last row read are the ones returned.
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    With AccRegDto
                        .WCNo = IIf(IsDBNull(dr("AR_WCNO")), "", dr("AR_WCNO"))
                        ' The date properties are only assigned when the column holds a value, so
                        ' a null date leaves the DTO's default in place. The empty-string branch
                        ' of the IIf is never chosen inside this guard.
                        If Not IsDBNull(dr("IssueDate")) Then
                            .DOI = IIf(IsDBNull(dr("IssueDate")), "", dr("IssueDate"))
                        End If
                        If Not IsDBNull(dr("AR_DATE")) Then
                            .DTExam = IIf(IsDBNull(dr("AR_DATE")), "", dr("AR_DATE"))
                        End If
                        .Idf1 = IIf(IsDBNull(dr("AR_MARKID1")), "", dr("AR_MARKID1"))
                        .Idf2 = IIf(IsDBNull(dr("AR_MARKID2")), "", dr("AR_MARKID2"))
                        .WhomBRT = IIf(IsDBNull(dr("AR_WHOMBRT")), "", dr("AR_WHOMBRT"))
                        .Cause = IIf(IsDBNull(dr("AR_INJURYCAUSE")), "", dr("AR_INJURYCAUSE"))
                        .ClinicalInj = IIf(IsDBNull(dr("AR_INJURYDETAILS")), "", dr("AR_INJURYDETAILS"))
                        .Invgst = IIf(IsDBNull(dr("AR_INVGST")), "", dr("AR_INVGST"))
                        .InjuryOpinion = IIf(IsDBNull(dr("AR_INJURYOPINION")), "", dr("AR_INJURYOPINION"))
                        ' The doctor's display name comes from GetSpField, which runs its own
                        ' query on a separate connection. The "N" argument means the Doctor table
                        ' is read without the clinical-user prefix.
                        If Not IsDBNull(dr("AR_CMO_DO_CODE")) Then
                            .MedOfficer = GetSpField("DOC_NAME", "Doctor", "Do_code='" & dr("AR_CMO_DO_CODE") & "'", "N")
                            .Med_Docode = IIf(IsDBNull(dr("AR_CMO_DO_CODE")), "", dr("AR_CMO_DO_CODE"))
                        End If
                        .IssuedTo = IIf(IsDBNull(dr("AR_ISSUEDTO")), "", dr("AR_ISSUEDTO"))

                        .ReqNo = IIf(IsDBNull(dr("AR_REQNO")), "", dr("AR_REQNO"))
                        .station = IIf(IsDBNull(dr("AR_STATION")), "", dr("AR_STATION"))
                        .Sheets = IIf(IsDBNull(dr("AR_PAGENO")), "", dr("AR_PAGENO"))
                        ' Only the exact value "Y" becomes True; any other stored text gives
                        ' False.
                        .Dying = IIf(dr("AR_DIEDECLARE") = "Y", True, False)
                        .police = IIf(dr("ARC_POLICEINFORMED") = "Y", True, False)
                        .policerptno = IIf(IsDBNull(dr("ARC_POLICERPTNO")), "", dr("ARC_POLICERPTNO"))
                        .HowPoliceInformed = IIf(IsDBNull(dr("ARC_HOWPLINFORMED")), "", dr("ARC_HOWPLINFORMED"))
                        .policestation = IIf(IsDBNull(dr("ARC_POLICESTATION")), "", dr("ARC_POLICESTATION"))
                        If Not IsDBNull(dr("ARD_INFORMEDDATE")) Then
                            .InfoDate = IIf(IsDBNull(dr("ARD_INFORMEDDATE")), "", dr("ARD_INFORMEDDATE"))
                        End If
                        .PMInform = IIf(dr("AR_PMINFORMED") = "Y", True, False)
                        .PMInformPlace = IIf(IsDBNull(dr("AR_PMINFORMEDPLACE")), "", dr("AR_PMINFORMEDPLACE"))
                        .AccePlace = IIf(IsDBNull(dr("ARC_ACCIDENTPLACE")), "", dr("ARC_ACCIDENTPLACE"))
                        .DisCondition = IIf(IsDBNull(dr("AR_DisCondition")), "", dr("AR_DisCondition"))
                        .diagnosis = IIf(IsDBNull(dr("ARC_DIGNOSIS")), "", dr("ARC_DIGNOSIS"))
                        .WponorPoisn = IIf(IsDBNull(dr("ARC_WEAPONORPOISON")), "", dr("ARC_WEAPONORPOISON"))
                        .Remarks = IIf(IsDBNull(dr("ARC_REMARKS")), "", dr("ARC_REMARKS"))

                        .NatureInjuri = IIf(IsDBNull(dr("ARC_NATUREINJURIES")), "", dr("ARC_NATUREINJURIES"))
                        ' For in-patients the number goes to IpPtno and the stored admission and
                        ' discharge dates are copied. Any other patient type, not just "OP", fills
                        ' OpPtno instead.
                        If _pttype = "IP" Then
                            .IpPtno = _ptno
                            If Not IsDBNull(dr("Adm_Date")) Then .AdmDate = IIf(IsDBNull(dr("Adm_Date")), "", dr("Adm_Date"))
                            If Not IsDBNull(dr("Dis_Date")) Then .DisDate = IIf(IsDBNull(dr("Dis_Date")), "", dr("Dis_Date"))
                        Else
                            .OpPtno = _ptno
                        End If
                        .PayType = IIf(IsDBNull(dr("ARC_PAYTYPE")), "", dr("ARC_PAYTYPE"))
                        .PayNo = IIf(IsDBNull(dr("ARC_PAYNO")), "", dr("ARC_PAYNO"))
                        ' Marks the DTO as loaded from a stored row. The no-record branch below
                        ' sets "N".
                        .DataExist = "Y"
                        ' AR_SLNO is the row key that LoadPrintCount, SavePrintLog and RegApproval
                        ' take as an argument. A null value becomes 0.
                        .ArSlno = IIf(IsDBNull(dr("AR_SLNO")), 0, dr("AR_SLNO"))
                        ' The approving doctor's name is fetched the same way as the medical
                        ' officer's, and only when an approving code is stored.
                        If Not IsDBNull(dr("arc_ApprDocode")) Then
                            .ApproveDocname = GetSpField("DOC_NAME", "Doctor", "Do_code='" & dr("arc_ApprDocode") & "'", "N")
                            .ApproveDocode = IIf(IsDBNull(dr("arc_ApprDocode")), "", dr("arc_ApprDocode"))
                        End If
                    End With
                Next
            Else
                ' Proposes the next certificate number as the highest stored one plus 1. On an
                ' empty table nvl turns the null max into 0, giving 1. With a highest value of 57
                ' the result is 58.
                strSQL = "select nvl(max(ar_wcno),0)+ 1 ARWcNo from " & sClinicalUser & " accidentreg"
                cmd.CommandText = strSQL
                ' The scalar result is converted implicitly to Integer before it is kept in
                ' intMax.
                intMax = cmd.ExecuteScalar
                AccRegDto.WCNo = intMax

                ' Reads the hospital's clinical parameters: the default issued-to text, the
                ' configured first certificate number (1 when null), the casualty doctor and the
                ' default place, discharge condition and opinion texts.
                strSQL = "SELECT  ACCIDENT_ISSUED_TO ,Nvl(WoundCertificate_StartNo,1) AR_WCNO,Casuality_DO_CODE,ACCIDENT_INFORMPLACE, ACCIDENT_DSCONDITION, ACCIDENT_INJURYOPINION FROM " & sClinicalUser & " CLINICALPARAM  where mh_code='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"

                cmd.CommandText = strSQL
                Using dRdr As OleDbDataReader = cmd.ExecuteReader()
                    dtAR.Load(dRdr)
                End Using

                ' Without a parameter row the defaults are skipped, and WCNo keeps the value from
                ' the max query.
                If dtAR.Rows.Count > 0 Then
                    For Each drAR In dtAR.Rows
                        With AccRegDto
                            .IssuedTo = IIf(IsDBNull(drAR("ACCIDENT_ISSUED_TO")), "", drAR("ACCIDENT_ISSUED_TO"))
                            ' Takes the larger of the next register number and the configured
                            ' start. For example, intMax 58 with start 1 gives 58, while intMax 1
                            ' on an empty register with start 500 gives 500.
                            .WCNo = IIf(intMax >= drAR("AR_WCNO"), intMax, drAR("AR_WCNO"))
                            ' The medical officer defaults to the configured casualty doctor, and
                            ' the name is looked up only when a code is set.
                            If Not IsDBNull(drAR("Casuality_Do_Code")) Then
                                .MedOfficer = GetSpField("DOC_NAME", "Doctor", "Do_code='" & drAR("Casuality_Do_Code") & "'", "N")
                                .Med_Docode = drAR("Casuality_Do_Code")
                            End If
                            .PMInformPlace = IIf(IsDBNull(drAR("ACCIDENT_INFORMPLACE")), "", drAR("ACCIDENT_INFORMPLACE"))
                            .DisCondition = IIf(IsDBNull(drAR("ACCIDENT_DSCONDITION")), "", drAR("ACCIDENT_DSCONDITION"))
                            .InjuryOpinion = IIf(IsDBNull(drAR("ACCIDENT_INJURYOPINION")), "", drAR("ACCIDENT_INJURYOPINION"))
                        End With
                    Next
                End If


                ' Pre-fills the investigation text from the source that matches the visit type.
                ' For "OP" it is OTHER_REPORTS of the consultation. For "IP" it is PHYSICALEXAM of
                ' the discharge summary. A null or missing value becomes an empty string.
                If _pttype = "OP" Then
                    strSQL = "SELECT OTHER_REPORTS FROM " & sClinicalUser & " OPPATIENTCONSULT WHERE PT_NO='" & Replace(Trim(_ptno), "'", "''") & "' AND VSC_SLNO='" & Replace(Trim(_vscslno), "'", "''") & "' and Do_code='" & Replace(Trim(_docode), "'", "''") & "' and OPC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
                    cmd.CommandText = strSQL
                    AccRegDto.Invgst = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)
                ElseIf _pttype = "IP" Then
                    strSQL = "SELECT PHYSICALEXAM FROM " & sClinicalUser & " DISCHARGESUMMARY WHERE PT_NO='" & Replace(Trim(_ptno), "'", "''") & "' AND ip_no='" & Replace(Trim(_vscslno), "'", "''") & "' and Do_code='" & Replace(Trim(_docode), "'", "''") & "' and DSC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
                    cmd.CommandText = strSQL
                    AccRegDto.Invgst = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)
                    ' Reads the admission record for the IP number. Column 0 fills AdmDate and
                    ' column 1 fills DisDate, and each is set only when not null. ipadmiss is
                    ' named without the clinical-user prefix.
                    strSQL = "select ipd_date,ipd_disc,ipc_status from ipadmiss where ip_no='" & Replace(Trim(_vscslno), "'", "''") & "' and IPC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
                    cmd.CommandText = strSQL
                    Using drConslt As OleDbDataReader = cmd.ExecuteReader()
                        While drConslt.Read
                            If Not IsDBNull(drConslt.GetValue(0)) Then
                                AccRegDto.AdmDate = drConslt.GetValue(0)
                            End If
                            If Not IsDBNull(drConslt.GetValue(1)) Then
                                AccRegDto.DisDate = drConslt.GetValue(1)
                            End If
                        End While
                    End Using
                End If
                ' Marks the DTO as new, so it holds defaults rather than a stored row.
                AccRegDto.DataExist = "N"
            End If
            ' Set on both paths, so the DTO always carries the trimmed patient number that was
            ' requested.
            AccRegDto.PtNo = Trim(_ptno)

            ' VB passes these DTO properties ByRef by copying them in and writing the results back
            ' after the call. The skipped optional arguments are the three address lines and the
            ' phone number. If PatDetails throws, the Catch below logs it again and returns
            ' Nothing.
            PatDetails(_ptno, AccRegDto.PtAddr, AccRegDto.PtName, AccRegDto.PtAge, AccRegDto.PtSex, , , , , AccRegDto.PtFname, AccRegDto.PtOccupation, AccRegDto.PtRelegion, AccRegDto.PatientPhoto)
            conn.Close()
            Return AccRegDto
        Catch ex As Exception
            ' Writes the class name, method name, exception message and the current request URL to
            ' the log. Returning Nothing means callers must test for it before using the DTO.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active rows (CH_STATUS 'Y') from CAUSEHISTORYMAST ordered by CH_DESC, narrowed to
    ''' one department when a code is given. Returns Nothing on error.
    ''' </summary>
    Public Function LoadAllegedCauseList(Optional ByVal _dpcode As String = "") As DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim objAppSettings As New AppSettings
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSQL = " Select * from CAUSEHISTORYMAST  where CH_STATUS = 'Y'"

            ' An empty or Nothing department code leaves out the filter, so every active cause is
            ' returned.
            If String.IsNullOrEmpty(_dpcode) = False Then
                strSQL = strSQL & " and deptcode='" & Replace(_dpcode, "'", "''") & "' "
            End If

            strSQL = strSQL & " order by CH_DESC "

            cmd.CommandText = strSQL
            Using Rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Rd)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Same pattern as LoadAllegedCauseList, but over CLINICALDETAILSMAST with CL_STATUS 'Y',
    ''' ordered by CL_DESC.
    ''' </summary>
    Public Function LoadClinicalDetails(Optional ByVal _dpcode As String = "") As DataTable
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim objAppSettings As New AppSettings
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSQL = "Select * from CLINICALDETAILSMAST  where CL_STATUS = 'Y' "
            ' The department filter is added only for a non-empty code, and quotes in it are
            ' doubled.
            If String.IsNullOrEmpty(_dpcode) = False Then
                strSQL = strSQL & " and deptcode='" & Replace(_dpcode, "'", "''") & "' "
            End If
            strSQL = strSQL & " order by CL_DESC "

            cmd.CommandText = strSQL
            Using Rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Rd)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds "select field from table [where condition]" and returns the first column of the first
    ''' row as a String. The field, table and condition are raw SQL text from the caller, so any
    ''' literal in the condition must already be quoted by the caller. When no row matches,
    ''' ExecuteScalar gives Nothing, and that is what is returned. Returns Nothing on error too.
    ''' </summary>
    Public Function GetSpField(ByVal _strField As String, ByVal _strTable As String, Optional ByVal _strCondition As String = "", Optional ByVal _ClncUser As String = "N") As String
        Dim objAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim conn As New OleDbConnection
        Dim strSQL As String = ""
        Dim strOutput As String = ""
        Dim sClinicalUser As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()

            ' The clinical-user prefix is fetched only when the caller asks for it with "Y".
            If _ClncUser = "Y" Then
                sClinicalUser = objAppSettings.GetClinicalUser()
            End If
            cmd.Connection = conn
            strSQL = "select "
            strSQL = strSQL & _strField
            strSQL = strSQL & " from "
            If _ClncUser = "Y" Then
                ' The prefix is joined directly to the table name, with no separator added here.
                strSQL = strSQL & sClinicalUser & _strTable
            Else
                strSQL = strSQL & _strTable
            End If
            ' With no condition the query has no WHERE, so the result is the first row the
            ' database returns.
            If String.IsNullOrEmpty(_strCondition) = False Then
                strSQL = strSQL & " where " + _strCondition
            End If
            cmd.CommandText = strSQL
            strOutput = cmd.ExecuteScalar
            Return strOutput
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns DocName and DoCode for doctors active both in doctor and in their DOCTOR_MULTI link
    ''' to the session hospital, ordered by name. sFilterConditions is appended after " AND " as raw
    ''' SQL, so column names and quoting are the caller's job.
    ''' </summary>
    Public Function GetDoctors(Optional sFilterConditions As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSQL = "  SELECT doctor.doc_name DocName,doctor.do_code DoCode"
            strSQL = strSQL & "    FROM doctor, DOCTOR_MULTI "
            strSQL = strSQL & "   WHERE     doctor.doc_status = 'Y' "
            strSQL = strSQL & "         AND DOCTOR_MULTI.DO_CODE = doctor.do_code "
            ' The hospital link limits the list to doctors assigned to the current hospital.
            strSQL = strSQL & "         AND DOCTOR_MULTI.MH_CODE = '" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
            strSQL = strSQL & "         AND DOCTOR_MULTI.DOC_STATUS = 'Y' "

            If String.IsNullOrEmpty(sFilterConditions) = False Then
                strSQL = strSQL + " AND " + sFilterConditions
            End If

            strSQL = strSQL + "ORDER BY DOCTOR.DOC_NAME "
            cmd.CommandText = strSQL
            Using Rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Rd)
            End Using
            Return dt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Saves the DTO to ACCIDENTREG. First it finds any row with the same patient, doctor, visit
    ''' and hospital. If one exists, its columns are rewritten by AR_SLNO. If not, a new row is
    ''' inserted with the next AR_SLNO inside a transaction that holds an exclusive table lock.
    ''' Returns True once the statement has run, and False after logging an error.
    ''' </summary>
    Public Function SaveAccidentReg(ByVal _AccRegDto As AccidentRegWoundCertificateDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sClinicalUser As String = ""
        Dim strSQL As String = ""
        Dim strHosName As String = ""
        Dim Slno As Integer = 1
        Dim rtn As Boolean
        Dim isDataExist As Boolean = False
        Dim trans As OleDbTransaction = Nothing
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            With _AccRegDto
                ' Uses the same four-part key as LoadAccidentRegWoundCert, so a save after a load
                ' hits the row that was shown. When several rows match, Slno keeps the AR_SLNO of
                ' the last one read.
                strSQL = "SELECT AR_SLNO FROM " & sClinicalUser & " ACCIDENTREG WHERE PT_NO='" & Replace(Trim(.PtNo), "'", "''") & "'  AND DO_CODE='" & Replace(Trim(.DoCode), "'", "''") & "' AND IP_NO='" & Replace(Trim(.VscIpNo), "'", "''") & "' AND ACC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
                cmd.CommandText = strSQL
                Using dRdr As OleDbDataReader = cmd.ExecuteReader()
                    If dRdr.HasRows Then
                        isDataExist = True
                        While dRdr.Read
                            Slno = dRdr.GetValue(0)
                        End While
                    End If
                End Using

            End With

            ' The update path opens no transaction, so trans stays Nothing and the Commit at the
            ' end is skipped.
            If isDataExist Then
                strSQL = "UPDATE " & sClinicalUser & " ACCIDENTREG SET  "
                With _AccRegDto
                    ' Dates are written with the invariant culture in the day/month/year 24-hour
                    ' pattern that the to_date mask expects, so the web server's regional settings
                    ' cannot reorder day and month. For example, 2:07:09 PM is written as
                    ' 14:07:09.
                    strSQL = strSQL & "AR_DATE=to_date('" & .DTExam.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    ' OleDb parameters are positional, so this "?" binds to the first parameter
                    ' added. It is the only placeholder in the UPDATE, and its value is the
                    ' trimmed WCNo text.
                    strSQL = strSQL & "AR_WCNO=?,"
                    cmd.Parameters.AddWithValue("?", Trim(.WCNo))
                    strSQL = strSQL & "ACC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "',"
                    strSQL = strSQL & "AR_MARKID1='" & Replace(Trim(.Idf1), "'", "''") & "',"
                    strSQL = strSQL & "AR_MARKID2='" & Replace(Trim(.Idf2), "'", "''") & "',"
                    strSQL = strSQL & "AR_WHOMBRT='" & Replace(Trim(.WhomBRT), "'", "''") & "',"
                    strSQL = strSQL & "AR_INVGST='" & Replace(Trim(.Invgst), "'", "''") & "',"
                    strSQL = strSQL & "AR_INJURYCAUSE='" & Replace(Trim(.Cause), "'", "''") & "',"
                    strSQL = strSQL & "AR_INJURYDETAILS='" & Replace(Trim(.ClinicalInj), "'", "''") & "',"
                    strSQL = strSQL & "AR_DIEDECLARE="
                    If .Dying = True Then
                        strSQL = strSQL & "'Y',"
                    Else
                        strSQL = strSQL & "'N',"
                    End If
                    strSQL = strSQL & "AR_PMINFORMED="
                    If .PMInform = True Then
                        strSQL = strSQL & "'Y',"
                    Else
                        strSQL = strSQL & "'N',"
                    End If
                    strSQL = strSQL & "AR_DisCondition='" & Replace(Trim(.DisCondition), "'", "''") & "',"
                    strSQL = strSQL & "ARC_HOWPLINFORMED='" & Replace(Trim(.HowPoliceInformed), "'", "''") & "',"

                    strSQL = strSQL & "AR_INJURYOPINION='" & Replace(Trim(.InjuryOpinion), "'", "''") & "',"

                    ' The hospital's display name is read again on every save from MULTIHOSPITAL,
                    ' through its own connection, and stored in AR_INSTITUTE.
                    strHosName = GetSpField("MHC_DESC", "MULTIHOSPITAL", "MH_CODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'")
                    strSQL = strSQL & "AR_INSTITUTE='" & Replace(strHosName, "'", "''") & "',"
                    strSQL = strSQL & "AR_CMO_DO_CODE='" & Replace(.Med_Docode, "'", "''") & "',"
                    strSQL = strSQL & "AR_ISSUEDTO='" & Replace(Trim(.IssuedTo), "'", "''") & "',"
                    strSQL = strSQL & "AR_REQNO='" & Replace(Trim(.ReqNo), "'", "''") & "',"
                    strSQL = strSQL & "AR_PMINFORMEDPLACE='" & Replace(Trim(.PMInformPlace), "'", "''") & "',"
                    strSQL = strSQL & "US_CODE='" & System.Web.HttpContext.Current.Session.Item("UserCode") & "',"
                    ' Admission and discharge dates are updated only for in-patients. "<> Nothing"
                    ' on a Date compares with the default Date value, so an unset date leaves the
                    ' stored column unchanged.
                    If .OPIP = "IP" Then
                        If .AdmDate <> Nothing Then
                            strSQL = strSQL & "Adm_Date = to_date('" & .AdmDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                        End If
                        If .DisDate <> Nothing Then
                            strSQL = strSQL & "Dis_Date = to_date('" & .DisDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                        End If
                    End If
                    strSQL = strSQL & "AR_STATION='" & Replace(Trim(.station), "'", "''") & "',"
                    strSQL = strSQL & "AR_EDDATE=sysdate,"
                    ' Val reads leading digits, so "3" gives 3, "3 sheets" gives 3 and non-numeric
                    ' text gives 0.
                    strSQL = strSQL & "AR_PAGENO=" & Val(.Sheets) & ","
                    ' Only the date part of the issue date is stored. Oracle's mm in the mask
                    ' means month, which matches MM in the .NET format.
                    strSQL = strSQL & "IssueDate=to_date('" & .DOI.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                    strSQL = strSQL & "PAT_TYPE="
                    ' The visit type is stored as one letter: "OP" becomes 'O' and "IP" becomes
                    ' 'I'.
                    If .OPIP = "OP" Then
                        strSQL = strSQL & "'O',"
                    ElseIf .OPIP = "IP" Then
                        strSQL = strSQL & "'I',"
                    End If
                    strSQL = strSQL & "ARC_POLICEINFORMED="
                    ' When police were informed, the full date-time goes to ARD_INFORMEDDATE.
                    ' ARC_INFORMEDTIME gets the 12-hour text of the same time, so 14:07:09 is
                    ' stored as "02:07:09 PM". When they were not informed, both columns are set
                    ' to empty text.
                    If .police = True Then
                        strSQL = strSQL & "'Y',"
                        strSQL = strSQL & "ARD_INFORMEDDATE=to_date('" & .InfoDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                        strSQL = strSQL & "ARC_INFORMEDTIME='" & .InfoDate.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "',"
                    Else
                        strSQL = strSQL & "'N',"
                        strSQL = strSQL & "ARD_INFORMEDDATE='',"
                        strSQL = strSQL & "ARC_INFORMEDTIME='',"
                    End If

                    strSQL = strSQL & "ARC_POLICESTATION='" & Replace(Trim(.policestation), "'", "''") & "',"
                    strSQL = strSQL & "ARC_ACCIDENTPLACE='" & Replace(Trim(.AccePlace), "'", "''") & "',"
                    strSQL = strSQL & "ARC_DIGNOSIS='" & Replace(Trim(.diagnosis), "'", "''") & "',"
                    strSQL = strSQL & "ARC_NATUREINJURIES='" & Replace(.NatureInjuri, "'", "''") & "',"
                    strSQL = strSQL & "ARC_WEAPONORPOISON='" & Replace(Trim(.WponorPoisn), "'", "''") & "',"
                    strSQL = strSQL & "ARC_REMARKS='" & Replace(Trim(.Remarks), "'", "''") & "',"
                    strSQL = strSQL & "ARC_PoliceRptNo='" & Replace(Trim(.policerptno), "'", "''") & "',"
                    strSQL = strSQL & "ARC_PAYTYPE='" & Replace(Trim(.PayType), "'", "''") & "',"
                    strSQL = strSQL & "ARC_PAYNO='" & Replace(Trim(.PayNo), "'", "''") & "'"

                    ' Targets only the row found by the key lookup above.
                    strSQL = strSQL & " WHERE AR_SLNO=" & Slno
                End With


            Else
                ' The transaction and exclusive lock keep other sessions from inserting into
                ' ACCIDENTREG until this one commits. That stops two saves from reading the same
                ' max(ar_slno) and reusing a serial number.
                trans = conn.BeginTransaction()
                cmd.Transaction = trans
                ' The table name here has no space after the prefix, in the same way GetSpField
                ' joins them.
                cmd.CommandText = "LOCK TABLE " & sClinicalUser & "Accidentreg IN EXCLUSIVE MODE"
                cmd.ExecuteNonQuery()
                strSQL = "select max(ar_slno)+1 as max from " & sClinicalUser & "Accidentreg"
                cmd.CommandText = strSQL
                ' On an empty table max(ar_slno)+1 is null, so the serial starts at 1. Otherwise a
                ' highest serial of 41 gives 42.
                Slno = IIf(IsDBNull(cmd.ExecuteScalar), 1, cmd.ExecuteScalar)
                ' Values are appended below in exactly this column order. A new column must be
                ' added to this list and to the VALUES text at the same position.
                strSQL = "INSERT INTO " & sClinicalUser & "ACCIDENTREG (AR_SLNO, PT_NO, IP_NO, DO_CODE, ADM_DATE,DIS_DATE, AR_DATE, AR_WCNO,AR_MARKID1,AR_MARKID2, AR_WHOMBRT, AR_INJURYCAUSE,"
                strSQL = strSQL & "AR_INJURYDETAILS,AR_INVGST,AR_STATION,AR_DIEDECLARE, AR_PMINFORMED,AR_DisCondition, AR_INJURYOPINION, AR_INSTITUTE, AR_CMO_DO_CODE, AR_ISSUEDTO,AR_REQNO,"
                strSQL = strSQL & "AR_PMINFORMEDPLACE,US_CODE,AR_EDDATE,AR_PAGENO,PAT_TYPE,IssueDate,ACC_MHCODE,ARC_POLICEINFORMED,ARD_INFORMEDDATE,ARC_INFORMEDTIME,ARC_POLICESTATION,ARC_ACCIDENTPLACE,ARC_DIGNOSIS,ARC_NATUREINJURIES,ARC_WEAPONORPOISON,ARC_REMARKS,ARC_PoliceRptNo,ARC_PAYTYPE,ARC_PAYNO,ARC_HOWPLINFORMED) VALUES ("
                With _AccRegDto
                    ' The first four values are the new serial and the trimmed, quote-doubled
                    ' patient, visit and doctor keys.
                    strSQL = strSQL & "" & Slno & ",'" & Replace(Trim(.PtNo), "'", "''") & "','" & Replace(Trim(.VscIpNo), "'", "''") & "','" & Replace(Trim(.DoCode), "'", "''") & "',"
                    ' Admission and discharge dates are inserted as NULL when the DTO holds the
                    ' default Date.
                    If .AdmDate <> Nothing Then
                        strSQL = strSQL & "to_date('" & .AdmDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"

                    Else

                        strSQL = strSQL & "null,"

                    End If
                    If .DisDate <> Nothing Then
                        strSQL = strSQL & "to_date('" & .DisDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss') ,"
                    Else
                        strSQL = strSQL & "null,"
                    End If
                    strSQL = strSQL & "to_date('" & .DTExam.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                    ' The "?" at the AR_WCNO position is the only placeholder in the INSERT, so
                    ' the single parameter added next binds to it.
                    strSQL = strSQL & "?,'" & Replace(Trim(.Idf1), "'", "''") & "','" & Replace(Trim(.Idf2), "'", "''") & "',"
                    cmd.Parameters.AddWithValue("?", Trim(.WCNo))
                    strSQL = strSQL & "'" & Replace(Trim(.WhomBRT), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.Cause), "'", "''") & "','" & Replace(Trim(.ClinicalInj), "'", "''") & "','" & Replace(Trim(.Invgst), "'", "''") & "', '" & Replace(Trim(.station), "'", "''") & "',"
                    If .Dying = True Then
                        strSQL = strSQL & "'Y',"
                    Else
                        strSQL = strSQL & "'N',"
                    End If
                    If .PMInform = True Then
                        strSQL = strSQL & "'Y',"
                    Else
                        strSQL = strSQL & "'N',"
                    End If
                    strSQL = strSQL & "'" & Replace(Trim(.DisCondition), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.InjuryOpinion), "'", "''") & "',"
                    ' GetSpField opens its own connection, so this read of MULTIHOSPITAL runs
                    ' outside the transaction. It does not touch the locked table.
                    strHosName = GetSpField("MHC_DESC", "MULTIHOSPITAL", "MH_CODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'")
                    strSQL = strSQL & "'" & Replace(strHosName, "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(.Med_Docode, "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.IssuedTo), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.ReqNo), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.PMInformPlace), "'", "''") & "',"
                    ' The user code and sysdate record who saved the row and when.
                    strSQL = strSQL & "'" & System.Web.HttpContext.Current.Session.Item("UserCode") & "',"
                    ' The page count goes through Val as in the update, so non-numeric text stores
                    ' 0.
                    strSQL = strSQL & "sysdate," & Val(.Sheets) & ","

                    ' The visit type is written as 'O' or 'I', as in the update path.
                    If .OPIP = "OP" Then
                        strSQL = strSQL & "'O'"
                    ElseIf .OPIP = "IP" Then
                        strSQL = strSQL & "'I'"
                    End If

                    ' The issue date is stored date-only, followed by the session hospital code
                    ' for ACC_MHCODE.
                    strSQL = strSQL & ",to_date('" & .DOI.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),'" & System.Web.HttpContext.Current.Session.Item("hoCode") & "',"

                    ' Fills ARC_POLICEINFORMED, ARD_INFORMEDDATE and ARC_INFORMEDTIME in the same
                    ' way as the update path, with empty text when the police were not informed.
                    If .police = True Then
                        strSQL = strSQL & "'Y',"
                        strSQL = strSQL & "to_date('" & .InfoDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                        strSQL = strSQL & "'" & .InfoDate.ToString("hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "', "
                    Else
                        strSQL = strSQL & "'N',"
                        strSQL = strSQL & "'',"
                        strSQL = strSQL & "'',"
                    End If
                    strSQL = strSQL & "'" & Replace(Trim(.policestation), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.AccePlace), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.diagnosis), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(.NatureInjuri, "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.WponorPoisn), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.Remarks), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.policerptno), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.PayType), "'", "''") & "',"
                    strSQL = strSQL & "'" & Replace(Trim(.PayNo), "'", "''") & "',"
                    ' HOWPLINFORMED is last in the column list, so its value closes the VALUES
                    ' list with no trailing comma.
                    strSQL = strSQL & "'" & Replace(Trim(.HowPoliceInformed), "'", "''") & "'"
                    strSQL = strSQL & " )"

                End With
            End If
            ' Runs whichever UPDATE or INSERT was built above. The WCNo parameter added in that
            ' branch is bound by position.
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            ' Only the insert path started a transaction, and committing it also releases the
            ' table lock.
            If trans IsNot Nothing Then trans.Commit()
            rtn = True
            Return rtn
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one patient's demographics into the ByRef arguments. Salutation, religion and
    ''' occupation are outer-joined with (+), so the patient row is still returned when those codes
    ''' are missing. If no patient row matches, the outputs keep whatever the caller passed in.
    ''' Unlike the other methods, errors are logged and then rethrown.
    ''' </summary>
    Public Sub PatDetails(ByVal ptno As String, ByRef stradd As String, ByRef Strname As String, ByRef StrAge As String, ByRef StrSex As String, Optional ByRef Straddr1 As String = "", Optional ByRef Straddr2 As String = "", Optional ByRef Straddr3 As String = "", Optional ByRef StrPhno As String = "", Optional ByRef StrFname As String = "", Optional ByRef stroccupation As String = "", Optional ByRef strreligion As String = "", Optional ByRef PatientPhoto As String = "")
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim objAppSettings As New AppSettings
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' Column positions used below: 0 to 2 are the address lines, 3 the salutation alias, 4
            ' the name, 5 the age in years, 6 the sex, 7 the phone, 8 the raw father's name, 9 the
            ' initcap father's name, 10 religion, 11 occupation and 12 the photo file name.
            Dim strSQL As String = "select initcap(ptc_loadd1),initcap(ptc_loadd2),initcap(ptc_loadd3),sac_alias,PTC_PTNAME,PTN_YEARAGE ,PTC_SEX,ptc_prphone,ptc_fathername "
            strSQL = strSQL + " ,initcap(ptc_fathername),initcap(rlc_desc),initcap(occ_desc), PTC_PATIENTIMAGENAME PatientPhoto "
            strSQL = strSQL & " from patient,salutation,religion,occupation where "
            strSQL = strSQL & " patient.sa_code=salutation.sa_code(+) and patient.OC_CODE=occupation.oc_code(+) and patient.rl_code=religion.RL_CODE(+) and pt_no='" & Replace(Trim(ptno), "'", "''") & "'"
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                While dr.Read
                    ' Joins the three address lines with commas and turns nulls into empty text,
                    ' so lines "A", null and "C" give "A,,C".
                    stradd = IIf(IsDBNull(dr.GetValue(0)), "", dr.GetValue(0)) & "," & IIf(IsDBNull(dr.GetValue(1)), "", dr.GetValue(1)) & "," & IIf(IsDBNull(dr.GetValue(2)), "", dr.GetValue(2))
                    ' The salutation, when present, is followed by ". ", so alias "Mr" and name
                    ' "X" give "Mr. X", and a missing alias gives just "X".
                    Strname = IIf(IsDBNull(dr.GetValue(3)), "", dr.GetValue(3) & ". ") + IIf(IsDBNull(dr.GetValue(4)), "", dr.GetValue(4))
                    ' The age gets the suffix "Yrs" with no space, so 42 becomes "42Yrs". A null
                    ' age becomes empty text.
                    StrAge = IIf(IsDBNull(dr.GetValue(5)), "", CStr(dr.GetValue(5)) & "Yrs")
                    StrSex = IIf(IsDBNull(dr.GetValue(6)), "", dr.GetValue(6))
                    Straddr1 = IIf(IsDBNull(dr.GetValue(0)), "", dr.GetValue(0))
                    Straddr2 = IIf(IsDBNull(dr.GetValue(1)), "", dr.GetValue(1))
                    Straddr3 = IIf(IsDBNull(dr.GetValue(2)), "", dr.GetValue(2))
                    StrPhno = IIf(IsDBNull(dr.GetValue(7)), "", dr.GetValue(7))
                    ' StrFname takes column 8, the father's name without initcap. Column 9 is not
                    ' read.
                    StrFname = IIf(IsDBNull(dr.GetValue(8)), "", dr.GetValue(8))
                    strreligion = IIf(IsDBNull(dr.GetValue(10)), "", dr.GetValue(10))
                    stroccupation = IIf(IsDBNull(dr.GetValue(11)), "", dr.GetValue(11))
                    PatientPhoto = IIf(IsDBNull(dr.GetValue(12)), "", dr.GetValue(12))
                End While
            End Using
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Sub

    ''' <summary>
    ''' Writes the police-intimation fields onto the register row matched by patient, doctor, visit
    ''' and session hospital, and stamps PI_ENTDATE with sysdate. The affected-row count is not
    ''' checked, so a key with no row still returns True. Returns False after logging an error.
    ''' </summary>
    Public Function SavePoliceIntimation(ByVal _PlIntDto As PoliceIntimationDto) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sClinicalUser As String = ""
        Dim strSQL As String = ""
        Dim rtn As Boolean
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            With _PlIntDto
                strSQL = " UPDATE " & sClinicalUser & "ACCIDENTREG "
                ' PI_REFNO is written as a number through Val, so "12" stores 12 and non-numeric
                ' text stores 0.
                strSQL = strSQL & "   SET PI_REFNO = " & Val(.PIrefno) & ", "
                strSQL = strSQL & "       PI_To = '" & Trim(Replace(.PIto, "'", "''")) & "', "
                ' The intimation date-time uses the same invariant day/month/year 24-hour format
                ' and to_date mask as the accident register dates.
                strSQL = strSQL & "       PI_DATE=to_date('" & .PIdate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                strSQL = strSQL & "       PI_OPTION = '" & Replace(.PIoption, "'", "''") & "', "
                strSQL = strSQL & "       PI_DATA1 = '" & Replace(.PIdata1, "'", "''") & "', "
                strSQL = strSQL & "       PI_DATA2 = '" & Replace(.PIdata2, "'", "''") & "', "
                strSQL = strSQL & "       PI_ENTDATE =sysdate "
                strSQL = strSQL & " WHERE  "
                strSQL = strSQL & "  PT_NO='" & Replace(Trim(.PIPtNo), "'", "''") & "'  AND DO_CODE='" & Replace(Trim(.PIDoCode), "'", "''") & "' "
                strSQL = strSQL & "  AND IP_NO='" & Replace(Trim(.PIVscIpNo), "'", "''") & "' AND ACC_MHCODE='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
            End With
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            rtn = True
            Return rtn
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the police-intimation fields, the injury cause and the medical officer's name from the
    ''' register row matched by the same key. Then it adds the patient's name, age, sex, address
    ''' lines and phone through PatDetails. With no matching row the DTO holds only the patient
    ''' details. Returns Nothing on error, including errors rethrown by PatDetails.
    ''' </summary>
    Public Function LoadPoliceIntimation(ByVal _ptno As String, ByVal _vscslno As String, ByVal _docode As String) As PoliceIntimationDto
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim dr As DataRow
        Dim strSQL As String = ""
        Dim sClinicalUser As String = ""
        Dim objAppSettings As New AppSettings
        Dim PlIntDto As New PoliceIntimationDto
        Dim ret As PoliceIntimationDto
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSQL = "SELECT AR_CMO_DO_CODE, PI_REFNO, PI_DATE, PI_OPTION, PI_DATA1, PI_DATA2, PI_TO,AR_INJURYCAUSE,AR_CMO_DO_CODE FROM " & sClinicalUser & " accidentreg where Pt_no='" & Replace(Trim(_ptno), "'", "''") & "' and Do_code='" & Replace(Trim(_docode), "'", "''") & "' and ip_no='" & Replace(Trim(_vscslno), "'", "''") & "' and acc_mhcode='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
            cmd.CommandText = strSQL
            Using Rd As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(Rd)
            End Using
            If dt.Rows.Count > 0 Then
                For Each dr In dt.Rows
                    With PlIntDto
                        ' Null text columns become empty strings. PI_REFNO is stored as a number
                        ' and is assigned into the DTO's property as read.
                        .PIrefno = IIf(IsDBNull(dr("PI_REFNO")), "", dr("PI_REFNO"))
                        .PIto = IIf(IsDBNull(dr("PI_TO")), "", dr("PI_TO"))
                        If Not IsDBNull(dr("PI_DATE")) Then
                            .PIdate = IIf(IsDBNull(dr("PI_DATE")), "", dr("PI_DATE"))
                        End If
                        .PIoption = IIf(IsDBNull(dr("PI_OPTION")), "", dr("PI_OPTION"))
                        .PIdata1 = IIf(IsDBNull(dr("PI_DATA1")), "", dr("PI_DATA1"))
                        .PIdata2 = IIf(IsDBNull(dr("PI_DATA2")), "", dr("PI_DATA2"))
                        .PIPtInjCause = IIf(IsDBNull(dr("AR_INJURYCAUSE")), "", dr("AR_INJURYCAUSE"))
                        ' The medical officer code is turned into a doctor name through
                        ' GetSpField. A null code leaves PIPtCmo unset.
                        If Not IsDBNull(dr("AR_CMO_DO_CODE")) Then
                            .PIPtCmo = GetSpField("DOC_NAME", "Doctor", "Do_code='" & dr("AR_CMO_DO_CODE") & "'", "N")
                        End If
                    End With
                Next
            End If
            ' This call fills the three separate address lines and the phone as well as the joined
            ' address.
            PatDetails(_ptno, PlIntDto.PIPtAddr, PlIntDto.PIPtName, PlIntDto.PIPtAge, PlIntDto.PIPtSex, PlIntDto.PIPtAddr1, PlIntDto.PIPtAddr2, PlIntDto.PIPtAddr3, PlIntDto.PIPtPhno)
            ret = PlIntDto
            Return ret
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Picks the data for one police-intimation option by optno. 1 gives the examination time from
    ''' AR_DATE. 2 gives the nursing station of the admission's bed. 5 gives the death date and
    ''' time. 6 and 7 both give the discharge date and time. Any other number returns an empty DTO.
    ''' Times use "hh:mm tt", so 14:05 becomes "02:05 PM".
    ''' </summary>
    Public Function LoadOptionSelectData(ByVal _ptno As String, ByVal _vscslno As String, ByVal _docode As String, ByVal optno As Integer) As PIoptionDataDto
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim sClinicalUser As String = ""
        Dim objAppSettings As New AppSettings
        Dim PIoptionDataDto As New PIoptionDataDto
        Dim ret As PIoptionDataDto
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            If optno = 1 Then
                strSQL = "select AR_DATE from  " & sClinicalUser & " ACCIDENTREG Where PT_NO='" & Replace(Trim(_ptno), "'", "''") & "' and Do_code='" & Replace(Trim(_docode), "'", "''") & "' and ip_no='" & Replace(Trim(_vscslno), "'", "''") & "' and acc_mhcode='" & System.Web.HttpContext.Current.Session.Item("hoCode") & "'"
                cmd.CommandText = strSQL
                ' A null AR_DATE gives empty text. Otherwise only the 12-hour time part of the
                ' stored value is kept.
                PIoptionDataDto.PIoptData1 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "hh:mm tt"))
            ElseIf optno = 2 Then
                ' Joins the admission to its bed and the bed to its nursing station. ExecuteScalar
                ' returns the station of the first row in descending IP_NO order.
                strSQL = "select NSC_DESC from bed,Ipadmiss,NURSTATION where ipadmiss.BD_CODE = bed.BD_CODE " & _
" and bed.NS_CODE=NURSTATION.NS_CODE  " & _
" and Ipadmiss.Pt_no='" & Replace(Trim(_ptno), "'", "''") & "' AND Ipadmiss.ip_NO='" & Replace(Trim(_vscslno), "'", "''") & "' order by IP_NO DESC"
                cmd.CommandText = strSQL
                PIoptionDataDto.PIoptData1 = IIf(IsDBNull(cmd.ExecuteScalar), "", cmd.ExecuteScalar)
            ElseIf optno = 5 Then
                strSQL = "select DRD_DEATH from DEATHREGMAST Where PT_NO='" & Replace(Trim(_ptno), "'", "''") & "'"
                cmd.CommandText = strSQL
                ' The same death date-time is split into a date text in PIoptData1 and a 12-hour
                ' time text in PIoptData2.
                PIoptionDataDto.PIoptData1 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "dd/MM/yyyy"))
                PIoptionDataDto.PIoptData2 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "hh:mm tt"))
            ElseIf optno = 6 Then
                strSQL = "select IPD_DISC From IPAdmiss where PT_NO='" & Replace(Trim(_ptno), "'", "''") & "' and IP_NO='" & Replace(Trim(_vscslno), "'", "''") & "'"
                cmd.CommandText = strSQL
                ' The discharge date-time is split the same way as the death date: date in
                ' PIoptData1, time in PIoptData2.
                PIoptionDataDto.PIoptData1 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "dd/MM/yyyy"))
                PIoptionDataDto.PIoptData2 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "hh:mm tt"))
            ElseIf optno = 7 Then
                ' Option 7 runs the same discharge query as option 6 and fills the DTO
                ' identically.
                strSQL = "select IPD_DISC From IPAdmiss where PT_NO='" & Replace(Trim(_ptno), "'", "''") & "' and IP_NO='" & Replace(Trim(_vscslno), "'", "''") & "'"
                cmd.CommandText = strSQL
                PIoptionDataDto.PIoptData1 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "dd/MM/yyyy"))
                PIoptionDataDto.PIoptData2 = IIf(IsDBNull(cmd.ExecuteScalar), "", Format(cmd.ExecuteScalar, "hh:mm tt"))
            End If
            ret = PIoptionDataDto
            Return ret
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the highest print count logged for the register row, or 0 when it has never been
    ''' printed. Errors also give 0, so a failure reads the same as "not printed".
    ''' </summary>
    Public Function LoadPrintCount(ByVal ArSlno As String) As Integer
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim strSQL As String = ""
        Dim sClinicalUser As String = ""
        Dim ret As Integer = 0
        Dim dto As New PIoptionDataDto
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' nvl turns the null max of an unprinted row into 0 before CInt converts it.
            strSQL = "Select nvl(max(plc_cnt),0) from AccidentregPrintllog where ar_slno='" & Replace(ArSlno, "'", "''") & "'"
            cmd.CommandText = strSQL
            ret = CInt(cmd.ExecuteScalar)
            Return ret
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends one print-log row for the register entry. The count is the previous highest plus
    ''' one, so an entry printed twice gets 3 on the next print. It also records the patient, visit,
    ''' rights text, session user and sysdate. Returns True when the insert reports at least one
    ''' affected row.
    ''' </summary>
    Public Function SavePrintLog(ByVal PtNo As String, ByVal ArSlno As String, ByVal VisitNo As String, ByVal Rights As String) As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim dt As New DataTable
        Dim sClinicalUser As String = ""
        Dim strSQL As String = ""
        Dim Cnt As Integer = 0
        Dim strtmp As String = ""
        Dim rtn As Boolean = False
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            ' The serial is compared as a quoted literal, matching how it is inserted below.
            strSQL = "Select nvl(max(plc_cnt),0)+1 from AccidentregPrintllog where ar_slno='" & Replace(ArSlno, "'", "''") & "'"
            cmd.CommandText = strSQL
            Cnt = cmd.ExecuteScalar
            strSQL = "INSERT INTO ACCIDENTREGPRINTLLOG (AR_SLNO,PT_NO,VSC_SLNO,PLC_CNT,PLC_RIGHTS,US_CODE,PLD_PRINTDATE)"
            strSQL = strSQL & " VALUES('" & Replace(ArSlno, "'", "''") & "','" & Replace(PtNo, "'", "''") & "','" & Replace(VisitNo, "'", "''") & "', " & Cnt & ",'" & Replace(Rights, "'", "''") & "',"
            strSQL = strSQL & "'" & HttpContext.Current.Session.Item("USERCODE") & "',SYSDATE" & ")"
            cmd.CommandText = strSQL
            ' ExecuteNonQuery returns the number of rows inserted, so 0 maps to False.
            If cmd.ExecuteNonQuery <> 0 Then
                rtn = True
            Else
                rtn = False
            End If
            Return rtn
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Approves or cancels a register row by AR_SLNO. "Y" stores the approving doctor, the session
    ''' user and the approval date. Any other status clears the approving doctor, records the
    ''' cancelling user and date, and then writes an APPLOG audit row with the reason. Returns True
    ''' after the statements run, and False after logging an error.
    ''' </summary>
    Public Function RegApproval(ByVal _ArSlno As Integer, ByVal _DoCode As String, ByVal _Apprstatus As String, ByVal ptno As String, Optional ByVal cancelreason As String = "") As Boolean
        Dim objAppSettings As New AppSettings
        Dim conn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sClinicalUser As String = ""
        Dim strSQL As String = ""
        Dim rtn As Boolean
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            cmd.Connection = conn
            strSQL = "UPDATE " & sClinicalUser & " ACCIDENTREG SET  "
            ' Only the exact value "Y" approves. Every other value, empty text included, is
            ' treated as a cancellation.
            If _Apprstatus = "Y" Then
                strSQL = strSQL & "arc_ApprDocode='" & Replace(_DoCode, "'", "''") & "', arc_ApprUscode='" & System.Web.HttpContext.Current.Session.Item("USERCODE") & "',ARD_ApprDate=SYSDATE "
            Else
                strSQL = strSQL & "arc_ApprDocode='',Arc_apprCanUscode='" & System.Web.HttpContext.Current.Session.Item("USERCODE") & "',ard_ApprCanDate=SYSDATE "
            End If
            ' _ArSlno is an Integer, so it is concatenated as a number without quotes.
            strSQL = strSQL + " WHERE AR_SLNO=" & _ArSlno
            cmd.CommandText = strSQL
            cmd.ExecuteNonQuery()
            ' An audit row is written only for cancellations. Approvals are recorded only in the
            ' ACCIDENTREG columns set above.
            If _Apprstatus <> "Y" Then
                strSQL = "INSERT  INTO APPLOG ( "
                strSQL = strSQL + " APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO, "
                strSQL = strSQL + " US_CODE,APC_REASON,APC_MACHINE,APC_OSUSER ) "
                ' The register serial is stored as the document number, with sysdate used both as
                ' the log date and as the document date.
                strSQL = strSQL + " VALUES ('MD',sysdate,'" & _ArSlno & "', sysdate ,"
                ' Records module text 'ACCIDENTREGCUMWOUNDCERTIFICATE', the change from 'APPROVED'
                ' to 'CANCELLED' with action 'C', and the patient, user and reason. It also stores
                ' the client IP from AppSettings and Environment.UserName, which is the account
                ' the server process runs under.
                strSQL = strSQL + " 'ACCIDENTREGCUMWOUNDCERTIFICATE','APPROVED','C','CANCELLED','" & Replace(ptno, "'", "''") & "'" & ",'" & System.Web.HttpContext.Current.Session.Item("USERCODE") & "','" & Replace(cancelreason, "'", "''") & "','" & Replace(objAppSettings.GetClientIPAddress(), "'", "''") & "','" & Replace(Environment.UserName, "'", "''") & "')"
                cmd.CommandText = strSQL
                cmd.ExecuteNonQuery()

            End If

            rtn = True
            Return rtn

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
End Class
