' Reads clinical data for web pages: diagnosis codes for an outpatient visit or inpatient
' admission (one joined row or one row per code), lab or scan results for a patient over a date
' range, and the menu items a user may open. Each function opens its own OleDb connection from
' AppSettings and builds Oracle SQL text with positional "?" placeholders. It binds values in the
' same order the placeholders appear and loads the reader into a new DataTable. The session
' supplies the CentralHospital flag and the HoCode hospital filter. Failures are logged through
' SaveTextToFile; GetDiagnosisDetails rethrows them, while the others return Nothing.
#Region "Imports"
Imports System
Imports Microsoft.VisualBasic
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.HttpContext
#End Region

Partial Public Class InsuranceDAL



#Region "Member Variables"

#End Region

#Region "Functions"

    ''' <summary>
    ''' Returns one row whose Icd_Code and Icc_desc columns each hold a comma-joined list of one
    ''' doctor's diagnoses, built by XMLAGG over one XML element per code followed by a comma. For
    ''' two matched codes A01 and B02 the cell reads "A01,B02,", because TRIM strips spaces, not the
    ''' last comma. PatientType "OP" filters outpatient diagnoses by visit, doctor and patient
    ''' number. "IP" filters discharge diagnoses by admission number and doctor. Any other
    ''' PatientType leaves the Try with no Return, so the function yields Nothing.
    ''' </summary>
    Public Function GetDiagnosisDetails(ByVal strDocode As String, ByVal strVscslno As String, ByVal PatientType As String, Optional ByVal ippatientNo As String = "", Optional ByVal patientNo As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim voDataTable As DataTable
        Dim ocnClinicalConnection As New OleDbConnection
        Dim ocmClinicalCommand As OleDbCommand
        Dim sCentralHospital As Object
        Dim sClinicalUserclinic As String
        Dim sQuery As String
        sQuery = ""
        ocmClinicalCommand = New OleDbCommand
        voDataTable = New DataTable

        Try
            ' The connection is opened before any query text exists; the Finally block disposes
            ' the command and connection on every path, including the early Returns.
            ocnClinicalConnection.ConnectionString = oAppSettings.GetConnectionString()
            ocnClinicalConnection.Open()
            ocmClinicalCommand.Connection = ocnClinicalConnection
            sClinicalUserclinic = oAppSettings.GetClinicalUser()
            ' The hospital filter below is added only when this session value compares equal to
            ' "Y".
            sCentralHospital = HttpContext.Current.Session("CentralHospital")

            If (PatientType = "OP") Then
                sQuery = " select TRIM (XMLAGG(XMLELEMENT(E,trim(OP.Icd_Code),',').EXTRACT('//text()')))  Icd_Code, "
                sQuery = sQuery & "TRIM (XMLAGG(XMLELEMENT(E,trim(Icdscodes.Icc_desc),',').EXTRACT('//text()'))) Icc_desc From "
                ' GetClinicalUser's value is placed directly in front of the table name, with
                ' nothing inserted between them.
                sQuery = sQuery & oAppSettings.GetClinicalUser() & "Opdiagnosis OP,Icdscodes "
                ' The visit is matched through VISITMAST, so one VSC_SLNOUNIQ key can match
                ' several VSC_SLNO values. OleDb binds by position, so the values below go in as
                ' visit key, doctor code, patient number; If(x, "") sends an empty string for
                ' Nothing.
                sQuery = sQuery & "Where OP.Vsc_Slno in (SELECT VSC_SLNO FROM VISITMAST WHERE VSC_SLNOUNIQ=? )  And OP.Do_Code = ? and OP.Pt_no=?"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(strVscslno, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(strDocode, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(patientNo, ""))
                ' The HoCode placeholder is appended after the patient filter, so its parameter
                ' must be added fourth. A missing HoCode makes ToString throw, which the Catch
                ' logs and rethrows.
                If sCentralHospital = "Y" Then
                    sQuery = sQuery & " and OP.OPC_MHCODE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' Icd_code must match exactly, while the version match carries Oracle's (+)
                ' outer-join marker on the Icdscodes side.
                sQuery = sQuery & " and OP.Icd_code=Icdscodes.Ic_code and OP.ICC_VERSION=Icdscodes.ICC_VERSION(+) Order By Icd_Code"
                ocmClinicalCommand.CommandText = sQuery
                ' Load consumes the whole reader, and Using closes it before the connection is
                ' closed.
                Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                    voDataTable.Load(datReader)
                End Using
                ocnClinicalConnection.Close()

                Return voDataTable

            ElseIf (PatientType = "IP") Then
                sQuery = " Select TRIM (XMLAGG(XMLELEMENT(E,trim(IP.Icd_Code),',').EXTRACT('//text()'))) Icd_Code,"
                sQuery = sQuery & " TRIM (XMLAGG(XMLELEMENT(E,trim(Icdscodes.Icc_desc),',').EXTRACT('//text()'))) Icc_desc From "
                sQuery = sQuery & oAppSettings.GetClinicalUser() & "discharge_diagnosis IP, Icdscodes Where "
                ' Here the admission number precedes the doctor code in the text, so the
                ' parameters are added in that order, unlike the outpatient branch.
                sQuery = sQuery & "  IP.ipno =?  And IP.Do_Code = ?"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(ippatientNo, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(strDocode, ""))
                ' Same session filter as the outpatient branch, applied to DDC_MHCODE.
                If sCentralHospital = "Y" Then
                    sQuery = sQuery & " and IP.DDC_MHCODE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                sQuery = sQuery & " and IP.Icd_code=Icdscodes.Ic_code and IP.ICD_VERSION=Icdscodes.ICC_VERSION(+) Order By Icd_Code"
                ocmClinicalCommand.CommandText = sQuery

                Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                    voDataTable.Load(datReader)
                End Using

                ocnClinicalConnection.Close()
                Return voDataTable

            End If


        Catch ex As Exception
            ' The log line records class and method names through reflection, plus the request's
            ' RawUrl taken from the imported HttpContext.Current.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get a new exception wrapping the original, after the failure has been
            ' logged.
            Throw New Exception("Failed to get Diagnosis Code.", ex)
        Finally
            ocmClinicalCommand.Dispose()
            ocnClinicalConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Unlike GetDiagnosisDetails, returns one row per diagnosis, joined to Doctor for the name.
    ''' Columns are aliased ICD_CODE, DIAGNOSIS, DOCNAME, VSD_DATE (from ODD_PROV) and STATUS (from
    ''' PRIMARY). Errors are logged and become Nothing rather than an exception, so callers must
    ''' test for Nothing; an unknown Pattype also yields Nothing.
    ''' </summary>
    Public Function GetNSDiagnosisList(ByVal Docode As String, ByVal Vsc_slno As String, ByVal Pattype As String, Optional ByVal IpNo As String = "", Optional ByVal Ptno As String = "") As DataTable

        Dim voDataTable As New DataTable
        Dim oAppSettings As New AppSettings
        Dim ocmClinicalCommand As New OleDbCommand
        Dim ocnClinicalConnection As New OleDbConnection
        Dim sClinicalUser, sQuery As String
        Dim sCentralHospital As Object
        sQuery = ""
        sClinicalUser = ""

        Try

            ocnClinicalConnection.ConnectionString = oAppSettings.GetConnectionString()
            sClinicalUser = oAppSettings.GetClinicalUser()
            ocnClinicalConnection.Open()
            ocmClinicalCommand.Connection = ocnClinicalConnection
            sCentralHospital = HttpContext.Current.Session("CentralHospital")

            If (Pattype = "OP") Then

                sQuery += "Select OP.Icd_Code  ICD_CODE,Icdscodes.Icc_desc  DIAGNOSIS, "
                sQuery += "DO.DOC_Name DOCNAME,OP.ODD_PROV VSD_DATE,OP.PRIMARY STATUS From "
                sQuery += oAppSettings.GetClinicalUser() & "Opdiagnosis OP,Icdscodes,Doctor DO "
                ' Same positional order as GetDiagnosisDetails: visit key, then doctor code, then
                ' patient number.
                sQuery += "Where OP.Vsc_Slno in (SELECT VSC_SLNO FROM VISITMAST WHERE VSC_SLNOUNIQ=? ) "
                sQuery += " And OP.Do_Code = ? and OP.Pt_no=?"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Vsc_slno, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Docode, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Ptno, ""))
                If sCentralHospital = "Y" Then
                    sQuery = sQuery & " and OP.OPC_MHCODE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                ' The doctor join is an inner join, so a diagnosis whose DO_CODE has no Doctor row
                ' is dropped.
                sQuery += " and OP.DO_CODE=DO.DO_CODE "
                sQuery += " and OP.Icd_code=Icdscodes.Ic_code and OP.ICC_VERSION=Icdscodes.ICC_VERSION(+) Order By Icd_Code"
                ocmClinicalCommand.CommandText = sQuery

                Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                    voDataTable.Load(datReader)
                End Using
                Return voDataTable

            ElseIf (Pattype = "IP") Then

                sQuery += "Select IP.Icd_Code  ICD_CODE,Icdscodes.Icc_desc  DIAGNOSIS, "
                sQuery += "DO.DOC_Name DOCNAME,IP.ODD_PROV VSD_DATE,IP.PRIMARY STATUS From "
                sQuery += oAppSettings.GetClinicalUser() & "discharge_diagnosis IP,Icdscodes,Doctor DO "
                ' The doctor code comes before the admission number in this text, the reverse of
                ' GetDiagnosisDetails' inpatient query, and the parameters follow this text.
                sQuery += "Where IP.Do_Code = ? and IP.IPNO=?"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Docode, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(IpNo, ""))
                If sCentralHospital = "Y" Then
                    sQuery = sQuery & " and IP.DDC_MHCODE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
                sQuery += " and IP.DO_CODE=DO.DO_CODE "
                sQuery += " and IP.Icd_code=Icdscodes.Ic_code and IP.ICD_VERSION=Icdscodes.ICC_VERSION(+) Order By Icd_Code"
                ocmClinicalCommand.CommandText = sQuery

                Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                    voDataTable.Load(datReader)
                End Using

                Return voDataTable

            End If


        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The DataTable is discarded here, so a failed query and an unknown Pattype look the
            ' same to the caller.
            Return Nothing
        Finally
            ocmClinicalCommand.Dispose()
            ocnClinicalConnection.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' RType "L", the default, reads entered lab results from TESTRESULT with bill details from
    ''' BILLMAST. Any other value reads entered scan results from SCANRESULT joined to BILLDETL and
    ''' PRODESCRIPTION. Both keep only bills dated within whole days from FromDate to ToDate and
    ''' number rows in SLNO. The scan query renames its columns to the lab names (TSC_PDCODESUB,
    ''' ResultTest, PDC_REPTYPE, TSC_CHECKED), so callers can read either result with the same
    ''' names.
    ''' </summary>
    Public Function GetTestData(ByVal Ptno As String, ByVal FromDate As Date, ByVal ToDate As Date, Optional ByVal RType As String = "L") As DataTable

        Dim oAppSettings As New AppSettings
        Dim ocnClinicalConnection As New OleDbConnection
        Dim ocmClinicalCommand As New OleDbCommand
        Dim voDataTable As New DataTable
        Dim sQuery As String = ""
        Dim orderClause As String = ""
        Try

            ocnClinicalConnection.ConnectionString = oAppSettings.GetConnectionString()
            ocnClinicalConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser()
            ocmClinicalCommand.Connection = ocnClinicalConnection

            If RType = "L" Then

                ' ROW_NUMBER gives SLNO values 1, 2, 3 and so on in BMC_SLNO order.
                sQuery = " SELECT row_number () over(order by TESTRESULT.bmc_slno) slno,TESTRESULT.BMC_SLNO, "
                sQuery = sQuery & "       TESTRESULT.BMC_CNT, "
                sQuery = sQuery & "       TESTRESULT.PT_NO, "
                sQuery = sQuery & "       TESTRESULT.PD_CODE, "
                sQuery = sQuery & "       TESTRESULT.TSC_PDCODESUB, "
                ' The test description is looked up per row from the sub-code, and is NULL when
                ' PRODESCRIPTION has no such code.
                sQuery = sQuery & "       (SELECT PRODESCRIPTION.PDC_DESC FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE =  TESTRESULT.TSC_PDCODESUB) ResultTest, "
                sQuery = sQuery & "       BILLMAST.BM_NO, "
                sQuery = sQuery & "       BILLMAST.BMD_DATE, "
                sQuery = sQuery & "       BILLMAST.PTC_NAME, "
                sQuery = sQuery & "       TESTRESULT.TSC_PRINTED, "


                ' Constant flags for the caller: select_flg and SELECT_ALL are always 'Y', and
                ' r_protect is always 'N'.
                sQuery = sQuery & "       'Y' select_flg, "
                sQuery = sQuery & "       'N' r_protect, "
                sQuery = sQuery & "       TESTRESULT.TSC_UNITS, "
                ' Oracle treats '' as NULL, so NVL leaves a missing symbol NULL and || skips it. A
                ' result of 5.2 with no symbol becomes "5.2 " with a trailing space.
                sQuery = sQuery & "       TESTRESULT.TSC_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
                sQuery = sQuery & "          TSC_RESULT, "
                sQuery = sQuery & "       TESTRESULT.TSN_RESULT || ' ' || NVL (TESTRESULT.TSC_RESULTSYMBOL, '') "
                sQuery = sQuery & "          TSN_RESULT, "
                sQuery = sQuery & "       TESTRESULT.TSC_NORMAL, "
                ' NULL or 'N' shows No, 'Y' shows Yes and 'P' shows Provision; any other code has
                ' no DECODE default and shows NULL.
                sQuery = sQuery & "       DECODE(NVL(TESTRESULT.TSC_CHECKED,'N'),'N','No','Y','Yes','P','Provision') TSC_CHECKED, "
                sQuery = sQuery & "       TESTRESULT.PDC_TESTREPTYPE PDC_REPTYPE, "
                sQuery = sQuery & "       TESTRESULT.PG_CODE, "
                sQuery = sQuery & "       'Y' SELECT_ALL, "
                sQuery = sQuery & "       TESTRESULT.TSC_DOUBLEVERIFICATION, "
                sQuery = sQuery & "       TESTRESULT.TSC_NORMTYPE, "
                sQuery = sQuery & "       NVL (TTC_PTTYPE, 'NO') ptc_pttype, "
                sQuery = sQuery & "       NVL (TESTRESULT.TSC_RESULTHIDE, 'N') TSC_RESULTHIDE, "
                sQuery = sQuery & "       TESTRESULT.IP_NO, "
                ' seq_no groups report types: the eleven listed codes map to 1, and any other
                ' code, for example 'R', maps to 2.
                sQuery = sQuery & "       DECODE (TESTRESULT.PDC_TESTREPTYPE, "
                sQuery = sQuery & "               'N', 1, "
                sQuery = sQuery & "               'B', 1, "
                sQuery = sQuery & "               'G', 1, "
                sQuery = sQuery & "               'F', 1, "
                sQuery = sQuery & "               'U', 1, "
                sQuery = sQuery & "               'S', 1, "
                sQuery = sQuery & "               'D', 1, "
                sQuery = sQuery & "               'A', 1, "
                sQuery = sQuery & "               'Y', 1, "
                sQuery = sQuery & "               'X', 1, "
                sQuery = sQuery & "               'I', 1, "
                sQuery = sQuery & "               2) "
                sQuery = sQuery & "          seq_no,TSC_PRINTED "
                sQuery = sQuery & "  FROM TESTRESULT, BILLMAST "
                ' IN with a single bound value acts as equality, so one patient number is matched.
                ' Only rows with TSC_ENTERED = 'Y' are kept.
                sQuery = sQuery & " WHERE (    (TESTRESULT.pt_no IN(?)) "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Ptno, ""))
                sQuery = sQuery & "       AND (TESTRESULT.TSC_ENTERED = 'Y')) "
                sQuery = sQuery & "       AND (BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO) "
                ' The dates go into the SQL text rather than parameters. Only the date part of
                ' FromDate and ToDate is used, widened to 00:00:00 and 23:59:59, so passing the
                ' same day for both returns that full day's bills.
                sQuery = sQuery & "       AND BILLMAST.BMD_DATE>=TO_DATE('" + Format(FromDate, "dd/MM/yyyy") + "  00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sQuery = sQuery & "       AND BILLMAST.BMD_DATE<=TO_DATE('" + Format(ToDate, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"

            Else


                sQuery = " SELECT  ROW_NUMBER () OVER(ORDER BY SCANRESULT.BMC_SLNO) SLNO,SCANRESULT.BMC_SLNO, "
                sQuery = sQuery & " SCANRESULT.BMC_CNT,SCANRESULT.PT_NO,SCANRESULT.PD_CODE,SCANRESULT.PD_CODE TSC_PDCODESUB, "
                sQuery = sQuery & " PRODESCRIPTION.PDC_DESC ResultTest,BILLDETL.BM_NO,BILLDETL.BMD_DATE,'R' PDC_REPTYPE,"
                ' Scan rows always carry report type 'R'. A NULL or 'N' SCAN_CHECKED shows No, and
                ' any other value shows Yes.
                sQuery = sQuery & " PRODESCRIPTION.PG_CODE,'' TSN_RESULT,DECODE(NVL(SCANRESULT.SCAN_CHECKED,'N'),'N','No','Yes') TSC_CHECKED,'' TSN_RESULT"

                sQuery = sQuery & " FROM SCANRESULT,BILLDETL,PRODESCRIPTION "
                sQuery = sQuery & " WHERE SCANRESULT.BMC_SLNO=BILLDETL.BMC_SLNO"
                sQuery = sQuery & " AND PRODESCRIPTION.PD_CODE=SCANRESULT.PD_CODE"
                ' BILLDETL is matched on both bill serial and product code, and later on hospital
                ' code, so each scan links to its own bill line.
                sQuery = sQuery & " AND BILLDETL.pd_code=SCANRESULT.PD_CODE "
                ' NVL makes a NULL SCAN_ENTERED count as not entered.
                sQuery = sQuery & " AND NVL(SCANRESULT.SCAN_ENTERED,'N')='Y' "
                sQuery = sQuery & " AND SCANRESULT.PT_NO IN(?) "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(Ptno, ""))
                sQuery = sQuery & " AND BILLDETL.BMD_DATE>=TO_DATE('" + Format(FromDate, "dd/MM/yyyy") + "  00:00:00','dd/MM/yyyy hh24:mi:ss')"
                sQuery = sQuery & " AND BILLDETL.BMD_DATE<=TO_DATE('" + Format(ToDate, "dd/MM/yyyy") + " 23:59:59','dd/MM/yyyy hh24:mi:ss')"
                sQuery = sQuery & " AND BILLDETL.MH_CODE=SCANRESULT.SRC_MHCODE "
                ' Unlike the lab branch, scan results are always limited to the session's HoCode,
                ' whatever the CentralHospital flag. This parameter is added after the patient
                ' number to match the placeholder order.
                sQuery = sQuery & " AND BILLDETL.MH_CODE=? "
                ocmClinicalCommand.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)

            End If
            ocmClinicalCommand.CommandText = sQuery
            ' Every call writes the full query text, with its inlined dates, to the log before
            ' running it.
            oAppSettings.SaveTextToFile(sQuery, Nothing, "", "")
            Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                voDataTable.Load(datReader)
            End Using
            ocnClinicalConnection.Close()
            Return voDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmClinicalCommand.Dispose()
            ocnClinicalConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one module's menu items, ordered by group order and then item order. The result
    ''' combines WebMenu pages with dynamic reports from Mmreports; reports all point at the
    ''' DynReport form and carry RPT_CODE as ReportCode, while pages carry -1. Two user names see
    ''' every item. All other users see only items that have a webrights row for the user's group
    ''' key, or for the group key of the user's clinic at HoCode.
    ''' </summary>
    Public Function GetUserMenuData(ByVal HoCode As String, ByVal UserId As String, ByVal UserName As String, ByVal sModule As String, Optional ByVal ReportType As String = "E", Optional ByVal MenuType As String = "", Optional ByVal MenuName As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim voDataTable As DataTable
        Dim ocnClinicalConnection As New OleDbConnection
        Dim ocmClinicalCommand As OleDbCommand
        Dim sQuery As String
        sQuery = ""
        ocmClinicalCommand = New OleDbCommand
        voDataTable = New DataTable

        Try
            ocnClinicalConnection.ConnectionString = oAppSettings.GetConnectionString()
            ocnClinicalConnection.Open()
            ocmClinicalCommand.Connection = ocnClinicalConnection
            ' ReportType is a comma list placed inside IN ('...'). Quotes are doubled and each
            ' comma becomes ',' between quotes, so "E,R" ends up as IN ('E','R') and "E" as IN
            ' ('E').
            ReportType = ReportType.Replace("'", "''").Replace(",", "','")
            ' added condition for supervisor.
            If UserName.ToUpper.Trim = "DSOFT" Or UserName.ToUpper.Trim = "SUPERVISOR" Then
                ' The privileged names are compared after trimming and upper-casing. This branch
                ' has no webrights join, and an empty CMENU_URL comes back as a single space
                ' rather than an empty string.
                sQuery = " Select * From ( "
                sQuery = sQuery & " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,"
                sQuery = sQuery & " NVL(A.CMENU_URL,' ') MenuURL, b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode,NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID "
                sQuery = sQuery & " From WebMenu A,submenu B where A.CMODULE=B.CMODULE   "
                ' MenuType and MenuName narrow only the WebMenu half of the union; the report half
                ' ignores them. Their placeholders come before the module placeholder, so their
                ' parameters are added first when present. A MenuName of spaces passes the check
                ' and is bound as an empty string after Trim.
                If MenuType.Trim.Length > 0 Then
                    sQuery = sQuery & " AND B.CMENU_TYPE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", MenuType.Trim)
                End If
                If MenuName <> "" Then
                    sQuery = sQuery & " AND A.CMENU_URL=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", MenuName.Trim)
                End If
                sQuery = sQuery & " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE=? AND B.ENTRY_REPORT in ('" & ReportType & "') "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                sQuery = sQuery & " Union All "
                sQuery = sQuery & " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                sQuery = sQuery & " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID From Mmreports A,Submenu B "
                ' The module is bound three times in a row: for CMODULE in the page half, SHT_NAME
                ' in the Mmdynmodule lookup, and CMODULE in the report half.
                sQuery = sQuery & " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME=? AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                ' The second closing parenthesis ends the derived table opened by "Select * From
                ' (".
                sQuery = sQuery & " AND B.CMODULE=? AND B.ENTRY_REPORT in ('" & ReportType & "')) "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                sQuery = sQuery & "  Order By MenuGroupOrder,MenuOrder  "
            Else

                sQuery = " Select Menu.* from ( "
                sQuery = sQuery & " Select A.CMODULE Module, B.Submenu_name MenuGroup,A.NSUBMENU_NAME MenuName,A.NSUBMENU_ID MenuId,NVL(A.CMENU_URL,'') MenuURL, "
                sQuery = sQuery & " b.Nmain_menu MenuGroupId,b.Nmenu_order MenuGroupOrder,a.Nmenu_order MenuOrder,-1 ReportCode, NVL(CMENU_UNIQUEID,'') CMENU_UNIQUEID from  "
                sQuery = sQuery & " WebMenu A,submenu B where A.CMODULE=B.CMODULE "
                If MenuType.Trim.Length > 0 Then
                    sQuery = sQuery & " AND B.CMENU_TYPE=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", MenuType.Trim)
                End If
                If MenuName <> "" Then
                    sQuery = sQuery & " AND A.CMENU_URL=? "
                    ocmClinicalCommand.Parameters.AddWithValue("?", MenuName.Trim)
                End If
                sQuery = sQuery & " And A.NMAIN_MENU=B.NMAIN_MENU and A.CMODULE=? AND B.ENTRY_REPORT in ('" & ReportType & "') "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                sQuery = sQuery & " Union All "
                sQuery = sQuery & " Select B.CMODULE Module,B.SUBMENU_NAME MenuGroup,A.RPT_NAME MenuName,A.RPT_SUBID MenuId,'../DynReport/DynReportForm.aspx' MenuUrl, "
                sQuery = sQuery & " B.NMAIN_MENU MenuGroupId,B.NMENU_ORDER MenuGroupOrder,A.RPT_ORDER MenuOrder,RPT_CODE ReportCode, '' CMENU_UNIQUEID From Mmreports A,Submenu B "
                sQuery = sQuery & " Where A.MODL_CODE=(Select MODL_CODE From Mmdynmodule Where SHT_NAME=? AND A.NMAIN_MENU=B.NMAIN_MENU)  "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                sQuery = sQuery & " AND B.CMODULE=? AND B.ENTRY_REPORT in ('" & ReportType & "')"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(sModule, ""))
                ' Rights are joined with (+) markers, but the GRP_KEY IN filter that follows drops
                ' any item without a matching rights row, so only granted items remain.
                sQuery = sQuery & " ) Menu, webrights where Menu.Module=webrights.CMODULE(+) and Menu.MenuId= webrights.NSUBMENU_ID(+) and "
                ' The user's own group key (99999 when NULL) and any group key from userclinics
                ' for this user at HoCode are both accepted. Parameters bind as UserId, UserId,
                ' HoCode.
                sQuery = sQuery & "  webrights.GRP_KEY in (Select nvl(GRP_KEY,99999) from users where us_code=?"
                ocmClinicalCommand.Parameters.AddWithValue("?", If(UserId, ""))
                sQuery = sQuery & " union all Select GRP_KEY from userclinics where us_code=? and MH_CODE=?) "
                ocmClinicalCommand.Parameters.AddWithValue("?", If(UserId, ""))
                ocmClinicalCommand.Parameters.AddWithValue("?", If(HoCode, ""))
                sQuery = sQuery & "  order by MenuGroupOrder,MenuOrder "
            End If
            ocmClinicalCommand.CommandText = sQuery

            Using datReader As OleDbDataReader = ocmClinicalCommand.ExecuteReader
                voDataTable.Load(datReader)
            End Using
            ocnClinicalConnection.Close()
            Return voDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A Nothing UserName, MenuType or ReportType also ends here, since their string
            ' methods run inside the Try.
            Return Nothing
        Finally
            ocmClinicalCommand.Dispose()
            ocnClinicalConnection.Dispose()
        End Try

    End Function

#End Region

End Class
