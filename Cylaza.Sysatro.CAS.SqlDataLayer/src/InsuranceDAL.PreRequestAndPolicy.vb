' Reads insurance pre-approval requests and policy details from an Oracle-dialect database over
' OleDb and returns them as DataTables for the InsuranceDAL class. Each method opens its own
' connection from AppSettings.GetConnectionString and builds its SQL text piece by piece with
' positional ? placeholders. Parameters are added in exactly the order their placeholders appear
' in the text. Filtering depends on shared web state: the session values CentralHospital and
' HoCode, and the Multi application setting, which is treated as "N" when it is absent. On any
' exception a method logs the error through AppSettings.SaveTextToFile and returns Nothing, and
' the Finally block disposes the command and the connection.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports FentaVo.Resources
Imports System.Collections.Generic
Imports Cylaza.Sysatro.CAS.Core.Sysatro
Imports System.Globalization
Imports FentaVo.Utilities
Imports System.Web
Partial Public Class InsuranceDAL
    ''' <summary>
    ''' Returns every row for one pre-approval request serial number, or Nothing on failure. The
    ''' result can hold more than one row per request because each attached file row in INS_FILEDETL
    ''' is outer-joined in. It first runs a small bed lookup whose result decides whether bed rows
    ''' must also match the request's hospital code.
    ''' </summary>
    Public Function GetInsurancePreRequest(ByVal PreReqSlNo As String) As DataTable
        Dim val As String
        Dim objDSError As New AppSettings
        Dim objCommandError As New OleDbCommand
        Dim ocnErroor As New OleDbConnection
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dtRes As DataTable
        Try

            ocnErroor.ConnectionString = objDSError.GetConnectionString()
            ocnErroor.Open()
            objCommandError.Connection = ocnErroor
            ' Pre-query: reads the BED code joined to this request; it yields no value when the
            ' request has no matching bed.
            strSQL = "select B.BD_CODE from INSPREREQMST INS, BED B where INS.BD_CODE=B.BD_CODE AND INS.INSPRE_SLNO=? "
            objCommandError.CommandText = strSQL
            objCommandError.Parameters.AddWithValue("PreReqSlNo", If(PreReqSlNo, ""))
            ' ExecuteScalar runs twice, once for the DBNull test and once for the value. When no
            ' row comes back the result is Nothing, so val stays Nothing, and VB treats a Nothing
            ' string as equal to "" in the val <> "" checks below.
            If Not IsDBNull(objCommandError.ExecuteScalar()) Then
                val = objCommandError.ExecuteScalar()
            End If
            ' cn is late-bound Object, so the cn = "Y" tests below compare whatever the session
            ' holds against the string "Y".
            Dim cn As Object = HttpContext.Current.Session("CentralHospital")
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If

            ' Clearing is required because the same command object is reused for the main query,
            ' and a leftover PreReqSlNo parameter would shift every positional ? by one.
            objCommandError.Parameters.Clear()
            strSQL = ""
            strSQL = " SELECT "
            strSQL = strSQL + "   IPM.INSPRE_SLNO PreReqSlNo,DOCTOR.DOC_NAME DoctorName,"
            strSQL = strSQL + "   IPM.PRE_NO PreReqNo,DECODE(IPM.INSIPOP,'I','IP','O','OP') TYPE,"
            strSQL = strSQL + "   TO_CHAR (IPM.INSPRE_DATE, 'dd/mm/yyyy') PreReqDate,"
            strSQL = strSQL + "   IPM.INS_SLNO ins_Slno,"
            strSQL = strSQL + "   IPM.PT_NO PatientNo,"
            strSQL = strSQL + "   IPM.TP_CODE TpaCode,"
            strSQL = strSQL + "   IPM.IN_CODE InsCode,"
            strSQL = strSQL + "   IPM.PO_CODE PolicyCode,"
            strSQL = strSQL + "   IPM.PO_TYPE PolicyType,"
            strSQL = strSQL + "   IPM.INS_POLICYNO PolicyNo,"
            strSQL = strSQL + "   B.BDC_NO BedNo,"
            strSQL = strSQL + "   IPM.INSPRE_AMT PreReqAmnt,"
            strSQL = strSQL + "   IPM.INSPRE_REQ_USER PreReqUser,"
            strSQL = strSQL + "   IPM.INS_STAYDAY  NoOfDays,"
            strSQL = strSQL + "   IPM.INSPRE_REMARK PreReqRemarks,"
            strSQL = strSQL + "   IPM.INSPRE_STATUS PreReqStatus,"
            strSQL = strSQL + "   IPM.INSPRE_EXTSTATUS ExtendStatus,"
            ' For ExtendStatus 'N' these DECODEs pick the original approval fields, and for 'E'
            ' they pick the extension fields; any other status value gives NULL in every such
            ' column.
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_REASON,'E',IPM.INS_EXTREASON)  INS_REASON,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSAPPROVCODE,'E',IPM.EXTAPPROVCODE)  ApproveCode,"
            strSQL = strSQL + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVDATE,'E',IPM.INS_EXTAPPROVDATE), 'dd/mm/yyyy') ApprDate,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVAMT,'E',IPM.INS_EXTAPPROVAMT) ApprAmnt,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPOVENTED_USER,'E',IPM.INS_EXTAPPOVENTED_USER) ApprUser,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROV_REMARK,'E',IPM.INS_EXTAPPROV_REMARK) ApprRemarks,"
            strSQL = strSQL + "   TO_CHAR (IPM.EDIT_DATE, 'dd/mm/yyyy') EditDate,"
            strSQL = strSQL + "   IPM.EDIT_USER EditUser,"
            strSQL = strSQL + "   TO_CHAR (IPM.CANCEL_DTE, 'dd/mm/yyyy') CancelDate,"
            strSQL = strSQL + "   IPM.CANCEL_USER CancelUser,"
            strSQL = strSQL + "   IPM.INS_CANCEL CancelStatus,"
            strSQL = strSQL + "   IPM.CANCEL_REMARK CancelRemarks,"
            strSQL = strSQL + "   IM.INC_DESC InsDesc,"
            strSQL = strSQL + "   IM.INC_CONTACTNO InsContactNo,"
            strSQL = strSQL + "   IM.INC_PERSON InsContactPerson,"
            strSQL = strSQL + "   IM.IND_GRACEPERIOD InsGracePeriod,"
            strSQL = strSQL + "   IM.INC_BILLMODE InsBillMode,"
            ' This branch only takes requests with no TPA code (see the TP_CODE IS NULL
            ' condition), so TpaName is a blank literal here to keep the column list aligned with
            ' the second SELECT of the UNION ALL.
            strSQL = strSQL + "   '' TpaName,"
            strSQL = strSQL + "   POM.POC_NAME PolicyName,"
            strSQL = strSQL + "   PM.PTC_PTNAME PatientName,"
            strSQL = strSQL + "   PM.PTC_TYPE PatientType,"
            strSQL = strSQL + "   PM.PTC_SEX Sex,"
            strSQL = strSQL + "   PM.PTD_DOB Dob,"
            strSQL = strSQL + "   PM.PTN_DAYAGE DayAge,"
            strSQL = strSQL + "   PM.PTN_MONTHAGE MonthAge,PM.PTC_PATIENTIMAGENAME PatientPhoto,"
            strSQL = strSQL + "   PM.PTN_YEARAGE YearAge,"
            strSQL = strSQL + "   PM.PTC_MOBILE PatientMob,IPM.INSPRE_EXTAMT,IPM.INS_EXTSTAYDAY,TO_CHAR (IPM.INS_EXTDATE, 'dd/mm/yyyy') INS_EXTDATE,IPM.INS_EXTREASON, "
            strSQL = strSQL + "   NVL(SA.SAC_ALIAS, SAC_DESC) SalDesc,INC_SENDFILEPATH sfilepath,INC_SENDREMARK sremark,INC_APPROVFILEPATH afilepath, Inc_Queryadd qask,Inc_QueryReplid rply,IPM.INS_DOCODE, "
            strSQL = strSQL + "  F.IDC_FILEPATH filepath,F.IQC_SLNO,F.IDN_SEQUENCE,F.IDC_STATUS"
            strSQL = strSQL + " FROM "
            strSQL = strSQL + "   INSPREREQMST IPM,"
            strSQL = strSQL + "   INSURANCEMASTER IM,"
            strSQL = strSQL + "   POLICYMASTER POM,"
            strSQL = strSQL + "   PATIENT PM,"
            strSQL = strSQL + "   SALUTATION SA,"
            strSQL = strSQL + "   DOCTOR ,"
            strSQL = strSQL + "   BED B,"
            strSQL = strSQL + "   INS_FILEDETL F"
            strSQL = strSQL + " WHERE "
            strSQL = strSQL + "   IPM.IN_CODE =IM.IN_CODE (+) AND"
            ' In this branch the policy must belong to the same insurer as the request, which ties
            ' POLICYMASTER to INSURANCEMASTER through IN_CODE.
            strSQL = strSQL + "   IPM.PO_CODE = POM.PO_CODE AND IM.IN_CODE =POM.IN_CODE  AND "
            strSQL = strSQL + "   IPM.BD_CODE=B.BD_CODE(+) AND"
            strSQL = strSQL + "   IPM.PT_NO=PM.PT_NO  AND IPM.TP_CODE IS NULL AND "
            strSQL = strSQL + "   IPM.INS_DOCODE =DOCTOR.DO_CODE (+) AND"
            ' F.IQC_SLNO(+) makes the file-detail join optional, so a request with no files still
            ' returns one row with null file columns, while a request with three files returns
            ' three rows.
            strSQL = strSQL + "   PM.SA_CODE=SA.SA_CODE AND F.IQC_SLNO(+)=IPM.INSPRE_SLNO "
            strSQL = strSQL + "   and IPM.INSPRE_SLNO = ? "
            ' Positional binding: this value fills the INSPRE_SLNO ? of the first SELECT, so it
            ' must be added before any HoCode parameter of this branch.
            objCommandError.Parameters.AddWithValue("PreReqSlNo", If(PreReqSlNo, ""))
            ' For a central hospital the request must belong to the session's HoCode. Bed rows are
            ' also tied to that hospital only when the pre-query found a bed code.
            If cn = "Y" Then
                strSQL = strSQL + "      AND IPM.MH_CODE=? "
                objCommandError.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
                If val <> "" Then
                    strSQL = strSQL + "      AND B.BDC_MHCODE=IPM.MH_CODE "
                End If
            End If
            ' With both the central flag and Multi set to "Y", policies are restricted to the
            ' session hospital as well. In that case each branch contributes three parameters, six
            ' in total, against four when only the central flag is "Y" and two otherwise.
            If (cn = "Y" And Multi = "Y") Then
                strSQL = strSQL + " AND POM.mh_code=? "
                objCommandError.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            ' The second SELECT repeats the same column list so UNION ALL can stack the results.
            ' Because it is UNION ALL, a row satisfying both branches' conditions appears twice.
            strSQL = strSQL + " UNION ALL "
            strSQL = strSQL + " SELECT "
            strSQL = strSQL + "   IPM.INSPRE_SLNO PreReqSlNo,DOCTOR.DOC_NAME DoctorName,"
            strSQL = strSQL + "   IPM.PRE_NO PreReqNo,DECODE(IPM.INSIPOP,'I','IP','O','OP') TYPE,"
            strSQL = strSQL + "   TO_CHAR (IPM.INSPRE_DATE, 'dd/mm/yyyy') PreReqDate,"
            strSQL = strSQL + "   IPM.INS_SLNO ins_Slno,"
            strSQL = strSQL + "   IPM.PT_NO PatientNo,"
            strSQL = strSQL + "   IPM.TP_CODE TpaCode,"
            strSQL = strSQL + "   IPM.IN_CODE InsCode,"
            strSQL = strSQL + "   IPM.PO_CODE PolicyCode,"
            strSQL = strSQL + "   IPM.PO_TYPE PolicyType,"
            strSQL = strSQL + "   IPM.INS_POLICYNO PolicyNo,"
            strSQL = strSQL + "   B.BDC_NO BedNo,"
            strSQL = strSQL + "   IPM.INSPRE_AMT PreReqAmnt,"
            strSQL = strSQL + "   IPM.INSPRE_REQ_USER PreReqUser,"
            strSQL = strSQL + "   IPM.INS_STAYDAY  NoOfDays,"
            strSQL = strSQL + "   IPM.INSPRE_REMARK PreReqRemarks,"
            strSQL = strSQL + "   IPM.INSPRE_STATUS PreReqStatus,"
            strSQL = strSQL + "   IPM.INSPRE_EXTSTATUS ExtendStatus,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_REASON,'E',IPM.INS_EXTREASON)  INS_REASON,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INSAPPROVCODE,'E',IPM.EXTAPPROVCODE)  ApproveCode,"
            strSQL = strSQL + "   TO_CHAR (DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVDATE,'E',IPM.INS_EXTAPPROVDATE), 'dd/mm/yyyy') ApprDate,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROVAMT,'E',IPM.INS_EXTAPPROVAMT) ApprAmnt,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPOVENTED_USER,'E',IPM.INS_EXTAPPOVENTED_USER) ApprUser,"
            strSQL = strSQL + "   DECODE(IPM.INSPRE_EXTSTATUS,'N',IPM.INS_APPROV_REMARK,'E',IPM.INS_EXTAPPROV_REMARK) ApprRemarks,"
            strSQL = strSQL + "   TO_CHAR (IPM.EDIT_DATE, 'dd/mm/yyyy') EditDate,"
            strSQL = strSQL + "   IPM.EDIT_USER EditUser,"
            strSQL = strSQL + "   TO_CHAR (IPM.CANCEL_DTE, 'dd/mm/yyyy') CancelDate,"
            strSQL = strSQL + "   IPM.CANCEL_USER CancelUser,"
            strSQL = strSQL + "   IPM.INS_CANCEL CancelStatus,"
            strSQL = strSQL + "   IPM.CANCEL_REMARK CancelRemarks,"
            strSQL = strSQL + "   IM.INC_DESC InsDesc,"
            strSQL = strSQL + "   IM.INC_CONTACTNO InsContactNo,"
            strSQL = strSQL + "   IM.INC_PERSON InsContactPerson,"
            strSQL = strSQL + "   IM.IND_GRACEPERIOD InsGracePeriod,"
            strSQL = strSQL + "   IM.INC_BILLMODE InsBillMode,"
            ' The TPA name comes from the outer-joined TPAMASTER here, so it is NULL when the
            ' request has no matching TPA row.
            strSQL = strSQL + "   TPM.TPA_NAME TpaName,"
            strSQL = strSQL + "   POM.POC_NAME PolicyName,"
            strSQL = strSQL + "   PM.PTC_PTNAME PatientName,"
            strSQL = strSQL + "   PM.PTC_TYPE PatientType,"
            strSQL = strSQL + "   PM.PTC_SEX Sex,"
            strSQL = strSQL + "   PM.PTD_DOB Dob,"
            strSQL = strSQL + "   PM.PTN_DAYAGE DayAge,"
            strSQL = strSQL + "   PM.PTN_MONTHAGE MonthAge,PM.PTC_PATIENTIMAGENAME PatientPhoto,"
            strSQL = strSQL + "   PM.PTN_YEARAGE YearAge,"
            strSQL = strSQL + "   PM.PTC_MOBILE PatientMob,IPM.INSPRE_EXTAMT,IPM.INS_EXTSTAYDAY,TO_CHAR (IPM.INS_EXTDATE, 'dd/mm/yyyy') INS_EXTDATE,IPM.INS_EXTREASON, "
            strSQL = strSQL + "   NVL(SA.SAC_ALIAS, SAC_DESC) SalDesc,INC_SENDFILEPATH sfilepath,INC_SENDREMARK sremark,INC_APPROVFILEPATH afilepath, Inc_Queryadd qask,Inc_QueryReplid rply,IPM.INS_DOCODE, "
            strSQL = strSQL + "  F.IDC_FILEPATH filepath,F.IQC_SLNO,F.IDN_SEQUENCE,F.IDC_STATUS"
            strSQL = strSQL + " FROM "
            strSQL = strSQL + "   INSPREREQMST IPM,"
            strSQL = strSQL + "   INSURANCEMASTER IM,"
            strSQL = strSQL + "   TPAMASTER TPM,"
            strSQL = strSQL + "   POLICYMASTER POM,"
            strSQL = strSQL + "   PATIENT PM,"
            strSQL = strSQL + "   SALUTATION SA,"
            strSQL = strSQL + "   DOCTOR ,"
            strSQL = strSQL + "   BED B,"
            strSQL = strSQL + "   INS_FILEDETL F"
            strSQL = strSQL + " WHERE "
            strSQL = strSQL + "   IPM.IN_CODE =IM.IN_CODE (+) AND"
            strSQL = strSQL + "   IPM.TP_CODE=TPM.TP_CODE (+) AND"
            ' In this branch the policy is matched through the request's TP_CODE instead of
            ' through the insurer code.
            strSQL = strSQL + "   IPM.TP_CODE=POM.TP_CODE (+) AND"
            strSQL = strSQL + "   IPM.PO_CODE = POM.PO_CODE  AND "
            strSQL = strSQL + "   IPM.BD_CODE=B.BD_CODE(+) AND"
            strSQL = strSQL + "   IPM.PT_NO=PM.PT_NO AND"
            strSQL = strSQL + "   IPM.INS_DOCODE =DOCTOR.DO_CODE (+) AND"
            strSQL = strSQL + "   PM.SA_CODE=SA.SA_CODE AND F.IQC_SLNO(+)=IPM.INSPRE_SLNO "
            strSQL = strSQL + "   and IPM.INSPRE_SLNO = ? "
            ' Second copy of the serial number for the second SELECT's ?. The HoCode parameters
            ' that follow must again mirror the conditions appended to the text in the same order.
            objCommandError.Parameters.AddWithValue("PreReqSlNo", If(PreReqSlNo, ""))
            If cn = "Y" Then
                strSQL = strSQL + "      AND IPM.MH_CODE=? "
                objCommandError.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
                If val <> "" Then
                    strSQL = strSQL + "      AND B.BDC_MHCODE=IPM.MH_CODE "
                End If
            End If
            If (cn = "Y" And Multi = "Y") Then
                strSQL = strSQL + " AND POM.mh_code=? "
                objCommandError.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' ORDER BY applies to the whole UNION ALL result and uses the column alias shared by
            ' both branches.
            strSQL = strSQL + " ORDER BY PreReqSlNo"

            objCommandError.CommandText = strSQL
            ' Load drains the reader into dt; the Using block closes the reader before the
            ' connection is disposed in Finally.
            Using dR As OleDbDataReader = objCommandError.ExecuteReader
                dt.Load(dR)
            End Using

            dtRes = dt

        Catch ex As Exception
            ' The log line records the class name, method name, exception message and request URL.
            ' The method then returns Nothing, so callers must test for Nothing before reading
            ' rows.
            objDSError.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtRes = Nothing
        Finally
            objCommandError.Dispose()
            ocnErroor.Dispose()
        End Try

        Return dtRes
    End Function
    ''' <summary>
    ''' Returns policies from POLICYMASTER with scheme data outer-joined from SCHEMEMAST, optionally
    ''' narrowed by a name fragment, insurer or TPA, hospital, or one policy code. InsCode, Tpacode,
    ''' _FltrCondition and PoCode are read through .Length or .Trim on the paths that use them, so a
    ''' Nothing there raises an exception that ends in the Catch block and a Nothing result.
    ''' </summary>
    Public Function GetPolicy(ByVal InsCode As String, ByVal Tpacode As String, Optional ByVal _FltrCondition As String = "", Optional ByVal PoCode As String = "") As DataTable
        Dim objDS As New AppSettings
        Dim oconn As New OleDbConnection
        Dim objCommand As New OleDbCommand
        Dim General As New List(Of UserGroupDto)
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dtRes As DataTable
        Try
            oconn.ConnectionString = objDS.GetConnectionString()
            oconn.Open()
            objCommand.Connection = oconn
            Dim cn As Object = HttpContext.Current.Session("CentralHospital")
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If

            strSQL = " SELECT "
            strSQL = strSQL + "   PO_CODE,"
            strSQL = strSQL + "   IN_CODE,"
            strSQL = strSQL + "   POC_NAME,POC_TYPE,"
            strSQL = strSQL + "   POC_STATUS,"
            strSQL = strSQL + "  POLICYMASTER.sc_code,SCHEMEMAST.SCC_DESC, "
            ' NVL turns missing deduction and co-payment figures into 0, so callers can do
            ' arithmetic on them without null checks.
            strSQL = strSQL + "       NVL (PO_OPDEDUCTAMT, 0) PO_OPDEDUCTAMT, "
            strSQL = strSQL + "       NVL (PO_OPCOPAYMENTPER, 0) PO_OPCOPAYMENTPER, "
            strSQL = strSQL + "       NVL (PO_PHCOPAYMENTPER, 0) PO_PHCOPAYMENTPER, "
            strSQL = strSQL + "       NVL (PO_IPCOPAYMENTPER, 0) PO_IPCOPAYMENTPER, "
            strSQL = strSQL + "       NVL (PO_OPDEDUCTPER, 0) PO_OPDEDUCTPER, "
            strSQL = strSQL + "       NVL (PO_PRODEDUCTPER, 0) PO_PRODEDUCTPER, "
            strSQL = strSQL + "       NVL (PO_PRODEDUCTAMT, 0) PO_PRODEDUCTAMT, "
            strSQL = strSQL + "       NVL (PO_PHIPCOPAYMENTPER, 0) PO_PHIPCOPAYMENTPER, "
            strSQL = strSQL + "       PO_MAXLIMIT, "
            strSQL = strSQL + "       PO_IPMAXLIMIT, "
            strSQL = strSQL + "       PO_COPAYFORALL, "
            strSQL = strSQL + "       PO_CONCOPAYMENTPER, "
            strSQL = strSQL + "       NVL (POC_COPERBASEDON, 'N') POC_COPERBASEDON, "
            strSQL = strSQL + "       NVL (PON_MAXCEILING, 0) PON_MAXCEILING,PON_MIN_LEN_POLICYNO PolicyNoMin,PON_MAX_LEN_POLICYNO  PolicyNoMax,nvl(POC_MAXLIMITONGROSS,'N') POC_MAXLIMITONGROSS,nvl(PO_PHMAXLIMITBASED,'N')PO_PHMAXLIMITBASED, "
            ' A scheme validity of NULL or 0 becomes 365 days: NULL becomes 0 through the inner
            ' NVL, and DECODE maps 0 to 365. A stored 180 stays 180.
            strSQL = strSQL + "       nvl(SCC_VALIDATEDEPTMAXLIMIT,'N') SCC_VALIDATEDEPTMAXLIMIT, decode(nvl(SCN_VALIDITYDAYS,0),0,365,nvl(SCN_VALIDITYDAYS,0)) SCN_VALIDITYDAYS "
            strSQL = strSQL + " FROM "
            strSQL = strSQL + "      POLICYMASTER ,SCHEMEMAST "
            strSQL = strSQL + " WHERE  POLICYMASTER.SC_CODE=SCHEMEMAST.SC_CODE(+)   "
            ' Case-insensitive contains match: a filter of " gold " is trimmed and upper-cased to
            ' the parameter "%GOLD%" and compared against Upper(POC_NAME).
            If _FltrCondition.Trim.Length > 0 Then
                strSQL = strSQL + "    AND   Upper(POC_NAME)  LIKE ?"
                objCommand.Parameters.AddWithValue("FltrCondition", "%" & _FltrCondition.Trim.ToUpper() & "%")
            End If
            ' In central multi-hospital mode a non-empty TPA code takes priority and the insurer
            ' code is ignored; otherwise the insurer code is applied, with Nothing bound as "".
            ' Outside that mode only InsCode is considered, and an empty InsCode applies no
            ' insurer filter at all.
            If cn = "Y" And Multi = "Y" Then
                If Tpacode.Length > 0 Then
                    strSQL = strSQL + "  AND TP_CODE=?"
                    objCommand.Parameters.AddWithValue("Tpacode", Tpacode)
                Else
                    strSQL = strSQL + "  AND IN_CODE=?"
                    objCommand.Parameters.AddWithValue("InsCode", If(InsCode, ""))
                End If
            ElseIf InsCode.Length > 0 Then
                strSQL = strSQL + "  AND IN_CODE=?"
                objCommand.Parameters.AddWithValue("InsCode", InsCode)
            End If
            ' Restricts policies to the session hospital code; this parameter is added after the
            ' name and insurer/TPA parameters to match placeholder order.
            If cn = "Y" And Multi = "Y" Then
                strSQL = strSQL + " AND POLICYMASTER.MH_CODE=? "
                objCommand.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' When a policy code is given, that policy is returned whatever its POC_STATUS, so
            ' inactive policies can still be loaded. Without it only policies whose status is 'Y'
            ' are listed.
            If PoCode.Trim.Length > 0 Then ' get the policy details in edit mode
                strSQL = strSQL + " AND PO_CODE=?"
                objCommand.Parameters.AddWithValue("PoCode", PoCode)
            Else ' normal behaviour
                strSQL = strSQL + " AND  POC_STATUS='Y' "
            End If
            strSQL = strSQL + " ORDER BY POLICYMASTER.POC_NAME ASC"

            objCommand.CommandText = strSQL
            Using dR As OleDbDataReader = objCommand.ExecuteReader
                dt.Load(dR)
            End Using

            ' Closing here is redundant with Dispose in Finally but harmless; the table has
            ' already been fully loaded.
            oconn.Close()
            dtRes = dt
        Catch ex As Exception
            objDS.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtRes = Nothing
        Finally
            objCommand.Dispose()
            oconn.Dispose()
        End Try
        Return dtRes
    End Function

    ''' <summary>
    ''' Lists pre-approval requests in a date range for the session hospital, with optional status,
    ''' insurer, TPA and patient filters. Status is either "ALL" or a comma-separated list of
    ''' single-letter codes.
    ''' </summary>
    Public Function GetPreapprovalRequestList(ByVal FromDate As Date, ByVal ToDAte As Date, Optional ByVal Status As String = "ALL", Optional ByVal insurance As String = "", Optional ByVal tpa As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim objds As New AppSettings
        Dim ocomm As New OleDb.OleDbCommand
        Dim oconn As New OleDb.OleDbConnection
        Dim dset As New DataSet
        Dim dt As New DataTable
        Dim strSQL As String = ""
        Dim dtRes As DataTable
        Try
            oconn.ConnectionString = objds.GetConnectionString()
            oconn.Open()
            ocomm.Connection = oconn
            Dim cn As Object = HttpContext.Current.Session("CentralHospital")
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If

            strSQL = " Select IPM.INSPRE_SLNO slno, PM.PT_NO patientno, "
            strSQL = strSQL & "initcap(PM.PTC_PTNAME) patientname, "
            strSQL = strSQL & "initcap(TPM.TPA_NAME) tpa, "
            strSQL = strSQL & "initcap(IM.INC_DESC) insurance, "
            strSQL = strSQL & "initcap(POM.POC_NAME)   PolicyName, "
            strSQL = strSQL & "IPM.INS_POLICYNO PolicyNo, "
            strSQL = strSQL & "IPM.BD_CODE BedNo,"
            ' Dates are rendered as text in dd/Mon/yyyy form here, unlike the dd/mm/yyyy form used
            ' by GetInsurancePreRequest.
            strSQL = strSQL & "nvl(IPM.INS_STAYDAY,'') Days,"
            strSQL = strSQL & "nvl(IPM.INS_EXTSTAYDAY,'') ExDays,"
            strSQL = strSQL & "to_char(IPM.INSPRE_DATE,'dd/Mon/yyyy') ReqDate, "
            strSQL = strSQL & "to_char(IPM.INS_EXTDATE,'dd/Mon/yyyy') ExReqDate, "
            strSQL = strSQL & "IPM.INSPRE_AMT PreReqAmt, "
            strSQL = strSQL & "IPM.INSPRE_EXTAMT ExPreReqAmt, "
            strSQL = strSQL & "IPM.INS_APPROVAMT ApprovdAmt, "
            strSQL = strSQL & "IPM.INS_EXTAPPROVAMT ExApprovdAmt, "
            ' Maps the one-letter request status to a display label; a code not listed here yields
            ' NULL.
            strSQL = strSQL & "Decode(IPM.INSPRE_STATUS ,'N','Pending','A','Approved','R','Rejected','S','Sent','I', 'Inter.Queryask','E','Iner.QueryReplay','Q','Exte.QueryAsk','D','Exet.QueryReplay','W', 'Exte.QuerySubmitted') status, "
            strSQL = strSQL & "Decode(IPM.INSPRE_EXTSTATUS,'N','Normal','E','Extended') exstatus, "
            strSQL = strSQL & "to_char(IPM.INS_APPROVDATE,'dd/Mon/yyyy') ApprDate, "
            strSQL = strSQL & "to_char(IPM.INS_EXTAPPROVDATE,'dd/Mon/yyyy') ExApprDate, "
            strSQL = strSQL & "nvl(IPM.INS_APPROV_REMARK,'') Remarks,"
            strSQL = strSQL & "nvl(IPM.INSAPPROVCODE,'') Approvalcode, "
            strSQL = strSQL & "nvl(IPM.EXTAPPROVCODE,'') ExApprovalcode "
            strSQL = strSQL & "From INSPREREQMST IPM, "
            strSQL = strSQL & "INSURANCEMASTER IM, "
            strSQL = strSQL & "POLICYMASTER POM, "
            strSQL = strSQL & "PATIENT PM, "
            strSQL = strSQL & "SALUTATION SA, "
            strSQL = strSQL & "TPAMASTER TPM "
            strSQL = strSQL & "Where IPM.IN_CODE =IM.IN_CODE (+) AND "
            strSQL = strSQL & "IPM.TP_CODE=TPM.TP_CODE (+) AND "
            strSQL = strSQL & "IPM.PO_CODE = POM.PO_CODE AND IM.IN_CODE =POM.IN_CODE  AND  "
            strSQL = strSQL & "IPM.PT_NO=PM.PT_NO AND "
            strSQL = strSQL & "PM.SA_CODE=SA.SA_CODE "
            ' Normal requests ('N') are matched on their request date and extended ones ('E') on
            ' their extension date. The range runs from 00:00:00 on FromDate to 23:59:59 on
            ' ToDAte, so passing the same day twice covers that whole day. The dates are written
            ' into the SQL as dd/MM/yyyy text with the invariant culture so that to_date reads
            ' them with the matching mask.
            strSQL = strSQL & " and ((IPM.INSPRE_DATE BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL & " and  to_date('" & ToDAte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='N' )  "
            strSQL = strSQL & " or "
            strSQL = strSQL & "  (IPM.INS_EXTDATE BETWEEN to_date('" & FromDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
            strSQL = strSQL & " and  to_date('" & ToDAte.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') and IPM.INSPRE_EXTSTATUS ='E' ))  "
            ' Each comma-separated code gets its own placeholder and parameter: Status "A,R"
            ' produces "in (?,?)" bound to "A" then "R". The codes are not trimmed, so "A, R"
            ' binds " R".
            If Status <> "ALL" Then
                Dim statusMarks As New List(Of String)
                For Each statusCode As String In Status.Split(","c)
                    statusMarks.Add("?")
                    ocomm.Parameters.AddWithValue("Status", statusCode)
                Next
                strSQL = strSQL & " and IPM.INSPRE_STATUS in (" & String.Join(",", statusMarks) & ") "
            End If
            ' The optional filters are appended in a fixed order (insurance, tpa, ptno), and their
            ' parameters are added in that same order to keep positional binding correct.
            If insurance <> "" Then
                strSQL = strSQL & "and IM.IN_CODE =?"
                ocomm.Parameters.AddWithValue("insurance", insurance)
            End If
            If tpa <> "" Then
                strSQL = strSQL & "and TPM.TP_CODE =?"
                ocomm.Parameters.AddWithValue("tpa", tpa)
            End If
            If ptno <> "" Then
                strSQL = strSQL & "and PM.PT_NO =?"
                ocomm.Parameters.AddWithValue("ptno", ptno)
            End If
            ' Unlike the other methods, the hospital filter on the request is always applied here,
            ' so Session("HoCode") must be set. If it is missing, ToString fails and the method
            ' returns Nothing.
            strSQL = strSQL & " and IPM.MH_CODE=? "
            ocomm.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            If (cn = "Y" And Multi = "Y") Then
                strSQL = strSQL & " and POM.MH_CODE=? "
                ocomm.Parameters.AddWithValue("HoCode", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' Newest requests come first, ordered by the original request date even for extended
            ' rows.
            strSQL = strSQL & "ORDER BY IPM.INSPRE_DATE DESC "

            ocomm.CommandText = strSQL
            Using dR As OleDbDataReader = ocomm.ExecuteReader
                dt.Load(dR)
            End Using
            oconn.Close()
            dtRes = dt
        Catch ex As Exception
            objds.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
            System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            dtRes = Nothing
        Finally
            ocomm.Dispose()
            oconn.Dispose()
        End Try
        ' Returns the loaded table, or Nothing if any step above threw.
        Return dtRes
    End Function
End Class
