' Reads lab-result settings, reference lists, diagnosis, bill and retest data from an Oracle
' database through OLE DB, updates entered or checked flags on test results, and queues an SMS
' when a lab result is verified. Each method opens its own connection from
' AppSettings.GetConnectionString and builds SQL text. It binds caller values to positional ?
' placeholders where the statement has them, then loads the rows into a new DataTable or runs a
' non-query. Exceptions raised inside each method's Try are written through
' AppSettings.SaveTextToFile together with the current request's raw URL, then turned into a
' Nothing or False return, so callers must test the result. The command and connection are
' disposed in each Finally block, so no connection outlives a call.
Imports System.Data.OleDb
Imports System.Web
Imports System.IO
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class LabResultDAL

    '*****************************************************************************************
    ' Procedure : GetPageNoParamater
    ' DateTime  : 16/04/2010 11:20
    ' Purpose   : To get page no and page no reset parameter from Multihospital
    '*****************************************************************************************

    Public Function GetPageNoParamater(ByVal MhCode) As DataTable
        ' Returns the page-number display and page-number reset columns of the MULTIHOSPITAL row
        ' for one hospital code; an unknown code yields an empty table and a failure yields
        ' Nothing.
        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim sSQL As String = ""
        Dim scriptSQL As String = ""
        Dim oDBCommand As New OleDb.OleDbCommand
        Dim oDBConnection As New OleDb.OleDbConnection

        oDataTable = New DataTable
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString
            oDBConnection.Open()
            ' Stores AppSettings' clinical user in the class-level sClinicalUser member,
            ' overwriting whatever an earlier call left there.
            sClinicalUser = oAppSettings.GetClinicalUser
            oDBCommand.Connection = oDBConnection

            sSQL = " SELECT MHC_LABRLTSHOWPAGENO, MHC_LABRLTPAGENORESET "
            sSQL &= "  FROM MULTIHOSPITAL "
            sSQL &= " WHERE MH_CODE = ? "

            oDBCommand.CommandText = sSQL
            ' MhCode is untyped, so concatenating an empty string first turns Nothing into an
            ' empty string and a number such as 5 into "5" before CStr. The OLE DB provider binds
            ' by position, so the parameter name is only a label.
            oDBCommand.Parameters.AddWithValue("MH_CODE", CStr(MhCode & ""))
            Using oDataReader As OleDb.OleDbDataReader = oDBCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataTable
        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            ' Disposal here runs on every path, so the connection is released even when an
            ' exception skips the Close above.
            oDBCommand.Dispose()
            oDBConnection.Dispose()

        End Try
    End Function

    '*****************************************************************************************
    'Procedure : GetFixedHeadValues
    'DateTime  : 01/09/2009 16:00
    'Purpose   : To Get fixed head Values from ImmunologyNormValue
    '*****************************************************************************************
    Public Function GetFixedHeadValues(ByVal PdCode As String) As DataTable
        ' Lists the IMMUNOLOGYNORMVALUE codes, descriptions and default flags for one procedure
        ' code.
        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim sSQL As String = ""
        Dim scriptSQL As String = ""
        Dim oDBCommand As New OleDb.OleDbCommand
        Dim oDBConnection As New OleDb.OleDbConnection

        oDataTable = New DataTable
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString
            oDBConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser
            oDBCommand.Connection = oDBConnection

            sSQL = "   SELECT NVL_CODE,NVL_DESC, NRC_DEFAULT "
            sSQL &= "    FROM IMMUNOLOGYNORMVALUE "
            sSQL &= "   WHERE (PD_CODE = ?) "
            ' TO_NUMBER sorts codes numerically, so "10" follows "9" rather than "1"; a code that
            ' is not numeric makes Oracle raise an error, which the Catch turns into a Nothing
            ' result.
            sSQL &= "ORDER BY TO_NUMBER (NVL_CODE) "

            oDBCommand.CommandText = sSQL
            ' Trim strips padding from the code; a Nothing PdCode throws here, inside the Try, and
            ' ends as a logged Nothing return.
            oDBCommand.Parameters.AddWithValue("PD_CODE", PdCode.Trim)
            Using oDataReader As OleDb.OleDbDataReader = oDBCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataTable
        Catch ex As Exception

            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()

        End Try
    End Function

    '*****************************************************************************************
    ' Procedure : SaveEnteredCheckedstatus
    ' DateTime  : 01/07/2010
    ' Purpose   : Save Entered And Checked Variable value
    ' Parameters:[1 ] PatientNo value,[2 ] BmcSlno value,[3 ]PdCode value,[4 ]SubProcCode value,
    '[5 ] BmcCnt value,[6 ] Status value,[7 ] Flag value (E = Entered, C = Checked)
    '*****************************************************************************************
    Public Function SaveEnteredCheckedstatus(Optional ByVal patientno As String = "", Optional ByVal bmcslno As String = "", Optional ByVal pdcmaincode As String = "", Optional ByVal pdcsubcode As String = "", Optional ByVal bmccnt As String = "", Optional ByVal status As String = "", Optional ByVal flag As String = "") As Boolean
        ' Sets either TSC_ENTERED or TSC_CHECKED on matching TESTRESULT rows, picked by flag,
        ' inside a transaction so the update is committed only when it runs without error.
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        Dim oDBTransaction As OleDb.OleDbTransaction = Nothing
        Dim sSQL As String = ""
        Dim scriptSQL As String = ""
        Dim oAppSettings As New AppSettings
        Dim clsfunc As New ClassDbFunctions

        Try
            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            oDBTransaction = oDBConnection.BeginTransaction
            oDBCommand.Transaction = oDBTransaction

            ' Only "E" and "C" (after trimming, compared case-sensitively) pick a statement; any
            ' other flag leaves sSQL empty, so ExecuteNonQuery throws, the transaction is rolled
            ' back and False is returned.
            If flag.Trim = "E" Then
                sSQL = "update TESTRESULT set TSC_ENTERED=? where PT_NO=? and BMC_SLNO=?" & _
                " and PD_CODE=? and TSC_PDCODESUB=? and BMC_CNT=?"


            ElseIf flag.Trim = "C" Then
                sSQL = "update TESTRESULT set TSC_CHECKED=? where PT_NO=? and BMC_SLNO=?" & _
              " and PD_CODE=? and TSC_PDCODESUB=? and BMC_CNT=?"

            End If

            oDBCommand.CommandText = sSQL
            ' OLE DB binds ? markers strictly in the order parameters are added, so the new status
            ' must come first for the SET clause, followed by the five WHERE values in the order
            ' they appear; reordering these lines writes wrong values without any error. Matching
            ' zero rows still commits and returns True.
            oDBCommand.Parameters.AddWithValue("STATUS", Trim(status))
            oDBCommand.Parameters.AddWithValue("PT_NO", Trim(patientno))
            oDBCommand.Parameters.AddWithValue("BMC_SLNO", Trim(bmcslno))
            oDBCommand.Parameters.AddWithValue("PD_CODE", Trim(pdcmaincode))
            oDBCommand.Parameters.AddWithValue("TSC_PDCODESUB", Trim(pdcsubcode))
            oDBCommand.Parameters.AddWithValue("BMC_CNT", Trim(bmccnt))
            oDBCommand.ExecuteNonQuery()
            oDBTransaction.Commit()
            oDBConnection.Close()

            Return True

        Catch ex As Exception
            ' The guard is needed because a failure while opening the connection happens before
            ' BeginTransaction, leaving the transaction Nothing.
            If oDBTransaction IsNot Nothing Then oDBTransaction.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Queues a lab-result-ready SMS for the patient on a bill by inserting a row into SMSCOMMON
    ''' rather than sending it directly. Callers receive the text "True" after the insert, "False"
    ''' when the mobile number is null, and Nothing after a logged failure, because the Boolean
    ''' returns are converted to String.
    ''' </summary>
    Public Function SendSMSWhenLastLabResultVerified(ByVal bmcslno As String, Optional sUrl As String = "") As String
        Dim sHospitalName As String = ""
        Dim sMobileNo As String
        Dim sPatientName As String
        Dim LabResultVerifyMsg As String
        Dim oAppSettings As New AppSettings
        Dim oDBConnection As New OleDbConnection
        Dim oDBCommand As New OleDbCommand
        ' This is read before the Try, so an exception from AppSettings here reaches the caller
        ' without being logged.
        Dim sHospitalShortName As String = oAppSettings.GetHospitalShortName
        Dim dt As New DataTable
        Dim dsSMS As New DataTable
        Dim sSQL As String = ""

        Try


            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            ' BILLMAST is outer-joined to PATIENT with Oracle's (+), so a bill with no patient
            ' record still returns a row. The name prefers the patient record and falls back to
            ' the bill, while the mobile number prefers the bill and falls back to the patient.
            sSQL = " SELECT NVL (PATIENT.PTC_PTNAME, BILLMAST.PTC_NAME) PTNAME, "
            sSQL &= "NVL (BILLMAST.BMC_MOBILENO , PATIENT.PTC_MOBILE) MOBILENO "
            sSQL &= "FROM BILLMAST, PATIENT WHERE BILLMAST.PT_NO = PATIENT.PT_NO(+) AND BILLMAST.BMC_SLNO = ? "

            oDBCommand.CommandText = sSQL
            oDBCommand.Parameters.AddWithValue("BMC_SLNO", If(bmcslno, ""))
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                dt.Load(oDataReader)
            End Using
            ' The same command object is reused for every later statement, so the bill serial
            ' parameter is dropped here; otherwise the final insert would carry four values for
            ' its three markers.
            oDBCommand.Parameters.Clear()
            If Not IsNothing(dt) And dt.Rows.Count > 0 Then
                ' With both mobile columns null there is nowhere to send, so the method stops
                ' before any SMS row is written.
                If Not IsDBNull(dt.Rows(0).Item("MOBILENO")) Then
                    sMobileNo = dt.Rows(0).Item("MOBILENO")
                    sPatientName = dt.Rows(0).Item("PTNAME")
                Else
                    Return False
                End If
            End If

            ' A blank configured short name falls back to the HOSPITAL table's name in initial
            ' capitals, for example "CITY HOSPITAL" becomes "City Hospital"; ExecuteScalar takes
            ' the first column of the first row.
            If sHospitalShortName.Trim.Length = 0 Then
                sSQL = "Select INITCAP(HOC_NAME) HOC_NAME from Hospital"
                oDBCommand.CommandText = sSQL
                sHospitalShortName = oDBCommand.ExecuteScalar
                sHospitalShortName = sHospitalShortName.Trim
            End If

            ' COUNT and MAX without GROUP BY always return exactly one row. NCount tells whether
            ' the MSS module option for this SMS is enabled (sp_execute 'Y', with null treated as
            ' 'N'), and SMSTemplate carries its remarks text as the message template.
            sSQL = " select count(MO_CODE) NCount, max(sp_remarks) SMSTemplate "
            sSQL &= "from serviceparam,modules "
            sSQL &= "where serviceparam.Moc_code = modules.MO_CODE and nvl(sp_execute,'N') ='Y' "
            sSQL &= "and MOC_OPTION='MSS' and MOC_DESC='SMS WHEN LAST LAB RESULT VERIFIED'"
            oDBCommand.CommandText = sSQL
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                dsSMS.Load(oDataReader)
            End Using
            ' When the option is not enabled the template becomes blank, and the check below
            ' substitutes the built-in default text, so a message is still queued.
            If dsSMS.Rows.Count > 0 Then
                If dsSMS.Rows(0).Item("NCount") > 0 Then
                    LabResultVerifyMsg = dsSMS.Rows(0).Item("SMSTemplate").ToString.Trim
                Else
                    LabResultVerifyMsg = ""
                End If
            End If

            If LabResultVerifyMsg.Trim.Length = 0 Then
                LabResultVerifyMsg = "Dear <PATIENT>,</n> Your lab result is ready.</n>Please collect from the hospital."
            End If

            ' Replace compares case-sensitively by default, so only the all-upper and all-lower
            ' tokens are handled and <Patient> would stay in the text. For example "Hi
            ' <patient></n>Visit <HOSPITAL>" becomes "Hi ", the patient name, a line feed, "Visit
            ' " and the short name.
            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "<PATIENT>", sPatientName)
            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "<patient>", sPatientName)

            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "<HOSPITAL>", sHospitalShortName)
            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "<hospital>", sHospitalShortName)

            ' </N> and </n> mark line breaks in the stored template and each becomes a single LF
            ' character.
            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "</N>", vbLf)
            LabResultVerifyMsg = Replace(LabResultVerifyMsg, "</n>", vbLf)

            ' Without a URL the <sUrl> token is left in the message exactly as written.
            If sUrl <> "" Then
                LabResultVerifyMsg = Replace(LabResultVerifyMsg, "<sUrl>", sUrl)
            End If

            ' The JSON copy holds only the patient name and hospital, each passed through
            ' AppointmentDAL.JsonEscape before being wrapped in quotes.
            Dim sJsonData As String = ""
            sJsonData = "{"
            sJsonData &= """PatientName"" : """ & AppointmentDAL.JsonEscape(sPatientName) & ""","
            sJsonData &= """Hospital"" : """ & AppointmentDAL.JsonEscape(sHospitalShortName) & """"
            sJsonData &= "}"
            ' New rows get SMSFLAG 'N', the database's current time, module code LRVER and a fixed
            ' remark. No transaction is used, so the insert stands as soon as ExecuteNonQuery
            ' returns.
            sSQL = " Insert into smscommon (MOBILENO, MESSAGE, SMSFLAG, CREDATE, MODULECODE, REMARKS,SMC_JSONDATA ) "
            sSQL &= " Values (?, ?,'N',SYSDATE,'LRVER','SMS WHEN LAST LAB RESULT VERIFIED',?) "

            oDBCommand.CommandText = sSQL
            oDBCommand.Parameters.AddWithValue("MOBILENO", If(sMobileNo, ""))
            oDBCommand.Parameters.AddWithValue("MESSAGE", If(LabResultVerifyMsg, ""))
            oDBCommand.Parameters.AddWithValue("SMC_JSONDATA", sJsonData)
            oDBCommand.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                         System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()

        End Try
    End Function

    '*****************************************************************************************
    ' Procedure : GetLabCancelReasonMaster
    ' DateTime  : 23/09/2009
    ' Purpose   : To get  cancel reason while cancelling profile result
    '*****************************************************************************************
    Public Function GetLabCancelReasonMaster() As DataTable
        ' Lists cancel reason codes and descriptions limited to type 'L' and status 'Y'; with no
        ' ORDER BY, row order is whatever the database returns.
        Dim oAppSettings As New AppSettings
        Dim oDataTable As DataTable
        Dim sSQL As String = ""
        Dim scriptSQL As String = ""
        Dim oDBCommand As New OleDb.OleDbCommand
        Dim oDBConnection As New OleDb.OleDbConnection

        oDataTable = New DataTable
        Try
            oDBConnection.ConnectionString = oAppSettings.GetConnectionString
            oDBConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser
            oDBCommand.Connection = oDBConnection

            sSQL = "SELECT RS_CODE,RSC_DESC FROM CANCELREASON WHERE RSC_TYPE='L'  and RSC_STATUS='Y' "

            oDBCommand.CommandText = sSQL
            Using oDataReader As OleDb.OleDbDataReader = oDBCommand.ExecuteReader
                oDataTable.Load(oDataReader)
            End Using

            oDBConnection.Close()

            Return oDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                        System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

    '*************************************************************
    'Procedure : GetOPDiagnosis
    'Datetime  : 19-FEB-2010
    'Purpose   : Get the Diagnosis Details
    '*************************************************************
    Public Function GetOPDiagnosis(ByVal PtNo As String, ByVal MhCode As String) As DataTable
        ' Returns one patient's outpatient diagnoses for a hospital code, newest consultation
        ' first, with the doctor name and ICD description looked up for each row.
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        Dim oDBConnection As OleDbConnection = New OleDbConnection
        Dim dtDiagnosis As DataTable
        Dim sSQL As String = ""
        Dim sClinicalUser As String
        dtDiagnosis = New DataTable
        ' GetClinicalUser runs before the Try, so its failure is not logged here. Its value is
        ' spliced into the FROM clause ahead of both table names rather than bound as a parameter.
        sClinicalUser = oAppSettings.GetClinicalUser
        Try
            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            sSQL &= "SELECT T1.DO_CODE, "
            ' The doctor and ICD lookups are scalar subqueries: no match gives a null column, but
            ' more than one match makes Oracle raise an error and the method returns Nothing.
            sSQL &= "  (SELECT T3.DOC_NAME FROM DOCTOR T3 WHERE T1.DO_CODE = T3.DO_CODE "
            sSQL &= "  ) AS DOCNAME, "
            sSQL &= "  T1.VSD_DATE, "
            sSQL &= "  T2.DG_CODE, "
            sSQL &= "  T2.icd_code, "
            sSQL &= "  (SELECT icc_desc FROM icdscodes WHERE icdscodes.ic_code = T2.icd_code "
            sSQL &= "  )           AS DIAGNOSIS, "
            sSQL &= "  T2.ICD_CODE AS ICD_CODE, "
            sSQL &= "  T2.PRIMARY  AS STATUS "
            sSQL &= "FROM " & sClinicalUser & " OPPATIENTCONSULT T1, "
            sSQL &= "  " & sClinicalUser & " OPDIAGNOSIS T2 "
            ' Consultation and diagnosis rows are paired on both OPN_KEY and VSC_SLNO, so the
            ' inner join drops a diagnosis row whose consultation is missing.
            sSQL &= "WHERE T1.OPN_KEY = T2.OPN_KEY "
            sSQL &= "AND T1.VSC_SLNO  =T2.VSC_SLNO "
            sSQL &= "       AND T2.PT_NO = ? "
            sSQL &= "       AND T2.OPC_MHCODE = ? "
            sSQL &= "ORDER BY T1.VSD_DATE DESC"

            oDBCommand.CommandText = sSQL
            ' PT_NO then OPC_MHCODE must be added in this order to match the two ? markers.
            oDBCommand.Parameters.AddWithValue("PT_NO", PtNo.Trim)
            oDBCommand.Parameters.AddWithValue("OPC_MHCODE", MhCode.Trim)
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                dtDiagnosis.Load(oDataReader)
            End Using
            oDBConnection.Close()
            Return dtDiagnosis
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
    '*************************************************************
    'Procedure : getBillDetails
    'Datetime  : 22-JUL-2010
    'Purpose   :Getting Billdetails
    '*************************************************************
    Public Function getBillDetails(ByVal BmcSlno As String) As DataTable
        ' Returns header details for one bill serial: patient number, display name with
        ' salutation, bill date as dd/MM/yyyy text, bill number, age and sex.
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        Dim oDBConnection As OleDbConnection = New OleDbConnection
        Dim dtbilldetails As DataTable
        Dim sSQL As String = ""
        Dim sClinicalUser As String
        dtbilldetails = New DataTable
        sClinicalUser = oAppSettings.GetClinicalUser
        Try
            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            sSQL = " SELECT billmast.PT_NO, "
            ' Dots are stripped from the salutation alias before ". " is appended, so "MR." and
            ' "MR" both give "Mr. ", and INITCAP then capitalises each word; for example alias
            ' "DR." with name "A B" gives "Dr. A B". When no salutation is found, Oracle treats
            ' the null alias as empty and the name starts with ". ".
            sSQL &= "       initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || billmast.PTC_NAME) PTC_NAME ,  "
            sSQL &= "       TO_CHAR (billmast.BMD_DATE, 'dd/MM/yyyy') BMD_DATE, "
            sSQL &= "       billmast.BM_NO, "
            sSQL &= "       billmast.PTN_YEARAGE,billmast.ptc_sex "
            sSQL &= "  FROM billmast,SALUTATION  where billmast.bmc_slno = ? "
            ' The (+) marks SALUTATION as the optional side, so a bill without a matching SA_CODE
            ' is still returned.
            sSQL &= "and billmast.SA_CODE=SALUTATION.SA_CODE(+) "

            oDBCommand.CommandText = sSQL
            oDBCommand.Parameters.AddWithValue("BMC_SLNO", BmcSlno.Trim)
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                dtbilldetails.Load(oDataReader)
            End Using
            oDBConnection.Close()
            Return dtbilldetails
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists lab-category equipment names and codes alphabetically, optionally narrowed by a name
    ''' fragment.
    ''' </summary>
    Public Function GetLabEquipments(ByVal Filter As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        Dim oDBConnection As OleDbConnection = New OleDbConnection
        Dim Equipmentss As DataTable
        Dim sSQL As String = ""
        Dim sClinicalUser As String
        Equipmentss = New DataTable
        sClinicalUser = oAppSettings.GetClinicalUser
        Try
            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            sSQL = " SELECT EQ_NAME, EQ_CODE "
            sSQL &= "  FROM equipments, EQUIPMENT_TYPES "
            sSQL &= " WHERE EQUIPMENTS.EQ_TYPE_CODE = EQUIPMENT_TYPES.EQ_TYPE_CODE "
            sSQL &= "       AND EQUIPMENT_TYPES.CATEGORY = 'L' "
            ' A blank filter returns every lab equipment row. Otherwise both sides are upper-cased
            ' and the text is wrapped in %, so " cbc " matches any name containing CBC. A % or _
            ' typed in the filter acts as a LIKE wildcard, and a Nothing filter throws inside the
            ' Try and returns Nothing.
            If Filter.Trim.Length > 0 Then
                sSQL = sSQL & " and upper(equipments.EQ_NAME) like ?"
                oDBCommand.Parameters.AddWithValue("EQ_NAME", "%" & Filter.Trim.ToUpper & "%")
            End If
            ' The ORDER BY is appended after the optional condition so that the LIKE clause stays
            ' inside WHERE.
            sSQL = sSQL & "      order by  EQ_NAME asc"

            oDBCommand.CommandText = sSQL
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                Equipmentss.Load(oDataReader)
            End Using
            oDBConnection.Close()
            Return Equipmentss
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function

    '*****************************************************************************************
    ' Procedure : GetCorrectivePreventiveActions
    ' DateTime  : 28/JUL/2021
    ' Purpose   : GetCorrectivePreventiveActions
    '*****************************************************************************************
    Public Function GetCorrectivePreventiveActions(ByVal FromDate As DateTime, ByVal ToDate As DateTime, Optional ByVal UnUpdated As Boolean = True) As DataTable
        ' Lists lab retests billed within a date range, with patient, procedure names, pre and
        ' post results and the recorded corrective and preventive actions. UnUpdated chooses
        ' between rows still lacking a corrective action and rows that already have one.
        Dim oAppSettings As AppSettings = New AppSettings
        Dim oDBCommand As OleDbCommand = New OleDbCommand
        Dim oDBConnection As OleDbConnection = New OleDbConnection
        Dim dt As DataTable
        Dim sSQL As String = ""
        Dim sClinicalUser As String
        dt = New DataTable
        sClinicalUser = oAppSettings.GetClinicalUser
        Try
            With oDBConnection
                .ConnectionString = oAppSettings.GetConnectionString
                .Open()
            End With

            With oDBCommand
                .Connection = oDBConnection
            End With

            sSQL = " SELECT LABRETESTSTATUS.BMC_SLNO, LABRETESTSTATUS.pd_code,    "
            sSQL &= "LABRETESTSTATUS.TSC_PDCODESUB,  LABRETESTSTATUS.BMC_CNT, "
            sSQL &= "billdetl.BM_NO, BILLDETL.BMD_DATE,    "
            sSQL &= "LABRETESTSTATUS.PT_NO, "
            ' Builds the name as alias, dot, then name, and collapses a doubled dot, so alias
            ' "MRS." gives "MRS." rather than "MRS..". This subquery inner-joins SALUTATION, so a
            ' patient without a matching salutation gets a null name.
            sSQL &= "(SELECT REPLACE((SALUTATION.SAC_ALIAS)||'.' || INITCAP(PATIENT.PTC_PTNAME), '..', '.') "
            sSQL &= "FROM SALUTATION,patient "
            sSQL &= "WHERE PATIENT.SA_CODE=SALUTATION.SA_CODE "
            sSQL &= "AND PATIENT.PT_NO   = LABRETESTSTATUS.PT_NO)  "
            sSQL &= "ptc_name,     "
            sSQL &= "(SELECT INITCAP(pdc_desc)  "
            sSQL &= "FROM prodescription  "
            sSQL &= "WHERE pd_code = LABRETESTSTATUS.PD_CODE)  "
            sSQL &= "mainProcedure,  "
            sSQL &= "(SELECT INITCAP(pdc_desc)  "
            sSQL &= "FROM prodescription  "
            ' The sub-procedure name comes from the TESTRESULT row with the same bill serial,
            ' procedure, count and sub-code; if more than one such row exists Oracle raises an
            ' error and the whole call returns Nothing.
            sSQL &= "WHERE pd_code =(select TSC_MAIN_PDCODESUB from testresult where TESTRESULT.BMC_SLNO=LABRETESTSTATUS.BMC_SLNO "
            sSQL &= "and TESTRESULT.pd_code = LABRETESTSTATUS.pd_code "
            sSQL &= "and  TESTRESULT.bmc_cnt = LABRETESTSTATUS.BMC_CNT "
            sSQL &= "and TESTRESULT.TSC_PDCODESUB = LABRETESTSTATUS.TSC_PDCODESUB)) Subprocedure, "
            sSQL &= "(SELECT INITCAP(pdc_desc)  "
            sSQL &= "FROM prodescription  "
            sSQL &= "WHERE pd_code = LABRETESTSTATUS.TSC_PDCODESUB) pdc_desc, LABRETESTSTATUS.RTN_CANCOUNT CancelCount, "
            ' Each result prefers the TSC text column and falls back to the TSN column when the
            ' text is null.
            sSQL &= "nvl(LABRETESTSTATUS.TSC_PRERESULT, nvl(LABRETESTSTATUS.TSN_PRERESULT,'')) PreResult, "
            sSQL &= "nvl(LABRETESTSTATUS.TSC_POSTRESULT, nvl(LABRETESTSTATUS.TSN_POSTRESULT,'')) PostResult, "
            sSQL &= "LABRETESTSTATUS.RTC_CORRECTIVEACTION CorrectiveAction, LABRETESTSTATUS.RTC_PREVENTIVEACTION PreventiveAction, LABRETESTSTATUS.TSC_REASON CancelReason "
            sSQL &= "FROM LABRETESTSTATUS "
            sSQL &= ", billdetl "
            sSQL &= "WHERE     billdetl.BMC_SLNO = LABRETESTSTATUS.BMC_SLNO "
            sSQL &= "AND billdetl.pd_code = LABRETESTSTATUS.pd_code "
            sSQL &= "AND billdetl.bmc_cnt = LABRETESTSTATUS.BMC_CNT "
            ' Dates are formatted with the invariant culture so the dd/MM/yyyy text matches the
            ' TO_DATE mask whatever the server culture. The time of day of both arguments is
            ' discarded, and the range runs from 00:00:00 on FromDate to 23:59:59 on ToDate, both
            ' ends inclusive; day 3 to day 5 of a month covers three full days. The dates are
            ' concatenated into the text rather than bound.
            sSQL &= "AND (billdetl.bmd_date BETWEEN TO_DATE ('" & FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00',  'dd/MM/yyyy hh24:mi:ss') "
            sSQL &= " AND TO_DATE ('" & ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',   'dd/MM/yyyy hh24:mi:ss')) "

            If UnUpdated Then
                ' TRIM of an all-space value is null in Oracle and LENGTH of null is null, so NVL
                ' turns both missing and blank actions into 0; True keeps those rows, and False
                ' keeps rows with any non-blank text.
                sSQL &= "AND NVL(LENGTH(TRIM(LABRETESTSTATUS.RTC_CORRECTIVEACTION)),0) = 0   "
            Else
                sSQL &= "AND NVL(LENGTH(TRIM(LABRETESTSTATUS.RTC_CORRECTIVEACTION)),0) > 0   "
            End If

            ' No ORDER BY is applied, so callers must sort the rows themselves if order matters.
            oDBCommand.CommandText = sSQL
            Using oDataReader As OleDbDataReader = oDBCommand.ExecuteReader
                dt.Load(oDataReader)
            End Using
            oDBConnection.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                       System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oDBCommand.Dispose()
            oDBConnection.Dispose()
        End Try
    End Function
End Class
