' Data-access methods that read assessment, third-party administrator (TPA), scheme, insurer,
' doctor and rejection-reason lists from an Oracle database over OLE DB and return them as
' DataTables. Every method follows the same path: it opens its own connection from AppSettings,
' builds SQL by appending text, binds values to positional "?" markers, loads a reader into a new
' DataTable, and disposes the command and connection in Finally. Several methods read the session
' keys "CentralHospital" and "HoCode" (or "hoCode") and the "Multi" app setting to decide whether
' to restrict rows to the current hospital through the *_MULTI link tables. Any exception is
' logged and turned into a Nothing result, so callers must tell Nothing (failure) apart from an
' empty table (no rows).
Imports System
Imports System.Configuration
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.Model
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection


Partial Public Class InsuranceDAL

    ''' <summary>
    ''' Returns assessment rows joined to their patient insurance and policy, with TPA and insurer
    ''' names. When AssessmentCode is blank, every matching assessment is returned, still limited to
    ''' the session hospital when the central-hospital flag is set. A Nothing AssessmentCode throws
    ''' at Trim, and the catch block then returns Nothing.
    ''' </summary>
    Public Function GetAssessmentDetails(Optional AssessmentCode As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oDTAssessment As DataTable
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        oDTAssessment = New DataTable
        Dim sSQL As String = ""
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With
            ' The raw session object is kept, so the comparison below is late-bound. Only a value
            ' equal to "Y" adds the hospital filter.
            Dim ch As Object = HttpContext.Current.Session("CentralHospital")
            oCmd.Connection = oConn
            sSQL = " SELECT PAN_CODE,A.PAN_ESTAMOUNT,A.PT_NO,I.POC_TYPE, "

            sSQL &= "       B.INS_POLICYNO, "

            sSQL &= "       G.TPA_NAME, "

            sSQL &= "       H.INC_DESC, "

            sSQL &= "       I.POC_NAME, "

            sSQL &= "       A.PAC_ASSTPAINSCODE, "
            sSQL &= "       I.PO_CODE "
            sSQL &= "  FROM PATIENTASSESSMENT A, "
            sSQL &= "       PATINSURANCE B, "
            sSQL &= "       TPAmaster G, "
            sSQL &= "       insurancemaster H, "
            sSQL &= "       POLICYMASTER I "
            sSQL &= " WHERE     A.INS_SLNO = B.INS_SLNO "
            ' The Oracle (+) marks make TPAmaster and insurancemaster optional. PAC_ASSTPAINSCODE
            ' holds either a TPA code or an insurer code, so usually only one of G.TPA_NAME and
            ' H.INC_DESC is filled and the other is null.
            sSQL &= "       AND A.PAC_ASSTPAINSCODE = G.TP_CODE(+) "
            sSQL &= "       AND A.PAC_ASSTPAINSCODE = H.IN_CODE(+) "
            sSQL &= "       AND B.PO_CODE = I.PO_CODE        AND B.IN_CODE=I.IN_CODE  "
            ' OLE DB binds "?" markers by position, not by name. This parameter must be added
            ' before the PAN_CODE one because its marker comes first in the text.
            If ch = "Y" Then
                sSQL = sSQL + " AND A.MH_CODE=B.PTC_MHCODE   AND B.PTC_MHCODE=? "
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            ' Example: with "CentralHospital" = "Y" and AssessmentCode "A10", the parameters are
            ' [HoCode, "A10"], in the same order as their markers.
            If AssessmentCode.Trim().Length > 0 Then
                sSQL = sSQL + "              AND PAN_CODE = ? "
                oCmd.Parameters.AddWithValue("?", AssessmentCode)
            End If
            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDTAssessment.Load(oReader)
            End Using
            oConn.Close()
            Return oDTAssessment
        Catch ex As Exception
            ' The log entry includes the request's RawUrl, so this handler depends on
            ' HttpContext.Current being present, just as the session reads above do.
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active TPAs whose upper-cased name contains the trimmed, upper-cased filter, as
    ''' CODE, NAME, a constant TYPE of 'T' and PAYER. An empty filter becomes LIKE '%%', which
    ''' matches every non-null name.
    ''' </summary>
    Public Function GetTPA(Optional sFilterConditions As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDT As DataTable
        Dim sSQL As String = ""
        oDT = New DataTable
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With

            oCmd.Connection = oConn
            Dim ch As Object = HttpContext.Current.Session("CentralHospital")
            ' A missing "Multi" app setting is treated as "N". Hospital scoping then needs both
            ' this setting and the session flag to be "Y".
            Dim multiPlatformRequired As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If (IsNothing(multiPlatformRequired)) Then
                multiPlatformRequired = "N"
            End If
            ' Scoped branch: a TPA is listed only if it has an active TPA_MULTI row for the
            ' session hospital, and that hospital's active CUSTOMER_MULTI row shares the TPA's
            ' CU_CODE. The name filter marker comes before the hospital marker, so the parameters
            ' are added in that order.
            If (ch = "Y" And multiPlatformRequired = "Y") Then
                sSQL = "SELECT A.TP_CODE CODE,A.TPA_NAME NAME ,'T' TYPE,A.TPC_RECEIVERID PAYER "
                sSQL = sSQL + " FROM TPAmaster A,CUSTOMER_MULTI cusm,TPA_MULTI  C "

                sSQL = sSQL + " WHERE  "
                sSQL = sSQL + " A.TPA_STATUS='Y' AND Upper(A.TPA_NAME)  LIKE '%' || ? || '%' "
                oCmd.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper())
                sSQL = sSQL + "  AND C.tp_code=A.tp_code"
                sSQL = sSQL + "  AND C.TPC_STATUS ='Y'  "
                sSQL = sSQL + "  AND C.MH_CODE    =? "
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL = sSQL + "  AND C.mh_code  =  cusm.MH_CODE    "
                sSQL = sSQL + "  AND cusm.CUC_STATUS ='Y' AND A.CU_CODE=cusm.CU_CODE "
                sSQL = sSQL + " ORDER BY NAME "
            Else
                ' Unscoped branch: one parameter, the name filter, and no hospital restriction.
                sSQL = "SELECT TP_CODE CODE,TPA_NAME NAME ,'T' TYPE,TPC_RECEIVERID PAYER "
                sSQL = sSQL + " FROM TPAmaster "
                sSQL = sSQL + " WHERE  "
                sSQL = sSQL + " TPA_STATUS='Y' AND Upper(TPA_NAME)  LIKE '%' || ? || '%' "
                oCmd.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper())
                sSQL = sSQL + " ORDER BY NAME "

            End If
            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDT.Load(oReader)
            End Using
            oConn.Close()
            Return oDT
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active cancel reasons of type 'I' with initcap-formatted descriptions.
    ''' sFilterConditions plays no part in the query.
    ''' </summary>
    Public Function GetRejCat(Optional sFilterConditions As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDT As DataTable
        Dim sSQL As String = ""
        oDT = New DataTable
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With

            oCmd.Connection = oConn
            sSQL = ""
            sSQL = sSQL & "SELECT RS_CODE, "
            sSQL = sSQL & "  initcap(RSC_DESC) RSC_DESC "
            sSQL = sSQL & "FROM CANCELREASON "
            sSQL = sSQL & "WHERE RSC_STATUS='Y' "
            sSQL = sSQL & "AND RSC_TYPE    ='I' "

            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDT.Load(oReader)
            End Using
            oConn.Close()
            Return oDT
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns doctor details joined to speciality, department, creating user and optional
    ''' salutation, ordered by name. Parameters are bound in marker order: the hospital code
    ''' (central mode only), then the name filter, then the speciality code.
    ''' </summary>
    Public Function GetDoctors(sfilter As String, spe As String, Optional MhCode As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim sSQL As String = ""
        Dim oDTDrs As New DataTable
        Dim orderBy As String = ""
        Dim where As String = ""

        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With
            oCmd.Connection = oConn

            sSQL = "SELECT A.DO_CODE DoCode, initcap(DOC_NAME) DocName, DOC_ALIAS DocShortName, B.SPC_ALIAS SP_ShortName, A.SP_CODE SpCode, initcap(B.SPC_DESC) DocSpeciality,nvl(E.SAC_ALIAS,'Dr') SalutAlias, "
            sSQL = sSQL & " initcap(DOC_QUAL) DocQualification, initcap(DOC_CADD1) DocAddress1, initcap(DOC_CADD2) DocAddress2, initcap(DOC_CADD3) DocAddress3, initcap(DOC_CADD4) DocAddress4, "
            sSQL = sSQL & " DOC_PHONE DocPhone, DOC_MOBILE DocMobile, DOC_REGNO DocRegNo, DOD_REGDT DocRegDate, (CASE A.DOC_STATUS WHEN 'Y' THEN 'Yes' ELSE 'No' END) Active,"
            sSQL = sSQL & " DOD_EDDATE EditDate, A.US_CODE UserCode, C.USC_NAME UserName, C.USC_ALIAS UserShortName,B.DP_CODE DepartmentCode,initcap(d.DPC_DESC) DPC_DESC,d.dpc_HeadDisSummprint,NVL(A.DON_WEBTIMEAPPCOUNT,0) DON_WEBTIMEAPPCOUNT,nvl(DOC_NOTINAPPOIMENT,'N') DOC_NOTINAPPOIMENT,A.DT_CODE "
            sSQL = sSQL & " FROM DOCTOR A,SPECIALITY B, USERS C,department d,"
            sSQL = sSQL + "salutation E"
            Dim ch As Object = HttpContext.Current.Session("CentralHospital")
            ' DOCTOR_MULTI and MULTIHOSPITAL join the FROM list only in central mode, and only
            ' then does the WHERE clause below refer to them. The two checks must stay in step or
            ' the SQL will name tables it never listed.
            If ch = "Y" Then
                sSQL = sSQL & ",DOCTOR_MULTI,MULTIHOSPITAL"
            End If
            sSQL = sSQL & " WHERE A.SP_CODE= B.SP_CODE And A.US_CODE= C.US_CODE AND b.DP_CODE=d.DP_CODE(+)"
            If ch = "Y" Then
                ' An explicit MhCode takes priority over the session "hoCode". With neither,
                ' doctors linked to any hospital are returned, once for each active DOCTOR_MULTI
                ' row. NVL treats a null link status as active.
                If (MhCode.Trim.Length > 0) Then
                    sSQL = sSQL + " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=? AND DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                    oCmd.Parameters.AddWithValue("?", MhCode.Trim)
                ElseIf (HttpContext.Current.Session("hoCode") <> "") Then
                    sSQL = sSQL + " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=? AND DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"
                    oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("hoCode").ToString().Trim())
                Else
                    sSQL = sSQL + " AND A.DO_CODE = DOCTOR_MULTI.DO_CODE AND DOCTOR_MULTI.MH_CODE=MULTIHOSPITAL.MH_CODE AND NVL(DOCTOR_MULTI.DOC_STATUS,'Y')='Y'"

                End If
            End If

            ' sfilter is upper-cased but not trimmed or checked for Nothing. A Nothing value fails
            ' here and the method returns Nothing. Example: "ram" binds "RAM" and matches "Sriram"
            ' and "Ramesh".
            If sfilter.Length > 0 Then
                sSQL = sSQL + " AND UPPER(DOC_NAME) like '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", sfilter.ToUpper)
            End If
            ' The outer join keeps doctors who have no salutation. The NVL in the select list then
            ' gives them "Dr" as SalutAlias.
            sSQL = sSQL + " and A.SA_CODE=E.SA_CODE(+)"
            ' An empty spe adds no speciality filter. A Nothing spe compares equal to "" in Visual
            ' Basic, so it also adds none.
            If (spe <> "") Then
                sSQL = sSQL + "   AND B.sp_code =? "
                oCmd.Parameters.AddWithValue("?", spe)
            End If
            sSQL = sSQL + " order by DOC_NAME"
            oCmd.CommandText = sSQL


            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDTDrs.Load(oReader)
            End Using
            oConn.Close()
            Return oDTDrs
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 30 active TPAs with contact details and scheme description, ordered by name.
    ''' The result is scoped to the session hospital when both the central flag and the "Multi"
    ''' setting are "Y".
    ''' </summary>
    Public Function GetTPAName(Optional sFilter As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDT As DataTable
        Dim sSQL As String = ""
        oDT = New DataTable
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With
            oCmd.Connection = oConn
            Dim ch As Object = HttpContext.Current.Session("CentralHospital")
            Dim multiPlatformRequired As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If (IsNothing(multiPlatformRequired)) Then
                multiPlatformRequired = "N"
            End If
            sSQL = "   SELECT A.TP_CODE TPACode, "
            sSQL = sSQL & "         A.TPA_NAME TPAName, "
            sSQL = sSQL & "         A.TPA_ADD1 TPAAddress1, "
            sSQL = sSQL & "         A.TPA_ADD2 TPAAddress2, "
            sSQL = sSQL & "         A.TPA_ADD3 TPAAddress3, "
            sSQL = sSQL & "         A.TPA_PHNO TPAPhone, "
            sSQL = sSQL & "         A.TPA_MOBILE TPAMobile, "
            sSQL = sSQL & "         A.TPA_FAX TPAFax, "
            sSQL = sSQL & "         A.TPA_WEBSITE TPAWebsite, "
            sSQL = sSQL & "        A.TPC_RECEIVERID TPAReceiverID, "
            sSQL = sSQL & "        A.TPA_SCCODE TPASchemeCode, "
            sSQL = sSQL & "         A.TPC_REMARKS TPARemarks, "
            sSQL = sSQL & "         B.SCC_DESC SCHEME  "
            sSQL = sSQL & "    FROM TPAMASTER A,SCHEMEMAST B  "
            ' The extra tables and their join conditions are added by two separate checks of the
            ' same condition. Both must agree or the query will refer to aliases C or cusm that
            ' are not in the FROM list.
            If (ch = "Y" And multiPlatformRequired = "Y") Then
                sSQL &= "  ,TPA_MULTI  C, CUSTOMER_MULTI cusm "
            End If
            sSQL = sSQL & "   WHERE TPA_STATUS = 'Y'   "
            If (ch = "Y" And multiPlatformRequired = "Y") Then
                sSQL = sSQL + "  AND C.tp_code=A.tp_code"
                sSQL = sSQL + "  AND C.TPC_STATUS ='Y'  "
                sSQL = sSQL + "  AND A.CU_CODE  =cusm.CU_CODE"
                sSQL = sSQL + "  AND cusm.MH_CODE    =? "
                oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                sSQL = sSQL + "  AND C.mh_code  =  cusm.MH_CODE    "
                sSQL = sSQL + "  AND cusm.CUC_STATUS ='Y'  "
            End If
            ' When the filter is present its marker follows the hospital marker, so the parameter
            ' order is [HoCode, filter] in scoped mode and [filter] otherwise.
            If sFilter.Trim().Length > 0 Then
                sSQL = sSQL & " And Upper(TPA_NAME) like '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", sFilter.ToUpper())
            End If
            ' The (+) join keeps TPAs that have no scheme, with SCHEME left null.
            sSQL = sSQL & "  AND A.TPA_SCCODE=B.SC_CODE(+)   "
            sSQL = sSQL & " ORDER BY TPA_NAME "
            ' The ORDER BY runs inside the subquery before ROWNUM is applied, so the result is the
            ' first 30 names alphabetically. Applying ROWNUM in the same query as the ORDER BY
            ' would cap the rows before sorting.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 30"

            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDT.Load(oReader)
            End Using
            oConn.Close()
            Return oDT
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns up to 30 active schemes ordered by description, with an optional contains-style
    ''' search on the upper-cased description.
    ''' </summary>
    Public Function GetScheme(Optional sFilter As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDT As DataTable
        Dim sSQL As String = ""
        oDT = New DataTable
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With
            oCmd.Connection = oConn
            sSQL = "SELECT SC_CODE SCHEMECODE,"
            sSQL = sSQL & "SCC_DESC SCHEMENAME,"
            sSQL = sSQL & "SCC_ALIAS SCHEMEALIAS,"
            sSQL = sSQL & "SCC_REMARKS SCHEMEREMARKS"
            sSQL = sSQL & " FROM SCHEMEMAST"
            sSQL = sSQL & " WHERE SCHEMEMAST.SCC_STATUS = 'Y'  "
            If sFilter.Trim().Length > 0 Then
                sSQL = sSQL & " And Upper(SCC_DESC) like '%' || ? || '%'"
                oCmd.Parameters.AddWithValue("?", sFilter.ToUpper())
            End If
            sSQL = sSQL & " ORDER BY SCC_DESC"
            ' Wrapping the query lets the 30-row limit apply after sorting, as in GetTPAName.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 30"
            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDT.Load(oReader)
            End Using
            oConn.Close()
            Return oDT
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active insurers as CODE, NAME, Validnreq, inc_memidformat, TYPE and PAYER. Null
    ''' online-validation and type values are returned as 'N'. Which insurers appear depends on
    ''' whether hospital scoping is on and whether a TPA code is given. Topup = "Y" leaves out the
    ''' insurer Incode, except in the scoped branch that has a TPA code.
    ''' </summary>
    Public Function GetInsuranceList(TpaCode As String, Optional sFilterConditions As String = "", Optional Topup As String = "", Optional Incode As String = "") As DataTable
        Dim GlobalVariables As New AppSettings
        Dim oCmd As New OleDbCommand
        Dim oConn As New OleDbConnection
        Dim oDT As DataTable
        Dim sSQL As String = ""
        oDT = New DataTable
        Try
            With oConn
                .ConnectionString = GlobalVariables.GetConnectionString()
                .Open()
            End With
            oCmd.Connection = oConn
            Dim ch As Object = HttpContext.Current.Session("CentralHospital")
            Dim multiPlatformRequired As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If (IsNothing(multiPlatformRequired)) Then
                multiPlatformRequired = "N"
            End If
            If (ch = "Y" And multiPlatformRequired = "Y") Then
                ' Scoped with a TPA: insurers are limited to those linked to the TPA in TPADETL,
                ' with no hospital join. The filter marker, when present, comes before the TPA
                ' marker. Example: filter "star" with TPA "T1" binds ["STAR", "T1"].
                If (TpaCode <> "") Then
                    sSQL = "SELECT  ins.IN_CODE CODE,ins.INC_DESC NAME,NVL(ins.INC_ONLINEVALIDATION,'N') Validnreq,ins.inc_memidformat,NVL(INC_TYPE,'N') TYPE,ins.INC_PAYERID PAYER "
                    sSQL = sSQL + " FROM insurancemaster ins"
                    sSQL = sSQL + " WHERE  "
                    sSQL = sSQL + " ins.INC_STATUS='Y'  "
                    If (sFilterConditions <> "") Then
                        sSQL = sSQL + "     AND Upper(ins.INC_DESC)  LIKE '%' || ? || '%' "
                        oCmd.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper())
                    End If
                    sSQL &= "         AND ins.IN_CODE IN (SELECT IN_CODE "
                    sSQL &= "                           FROM TPADETL "
                    sSQL &= "                          WHERE TP_CODE = ?) "
                    oCmd.Parameters.AddWithValue("?", TpaCode)
                    sSQL = sSQL + " ORDER BY NAME "
                Else

                    ' Scoped without a TPA: insurers need an active insurance_multi row and an
                    ' active CUSTOMER_MULTI row for the session hospital with a matching CU_CODE.
                    ' Parameter order is filter (optional), HoCode, then Incode (when topping up).
                    sSQL = "SELECT  ins.IN_CODE CODE,ins.INC_DESC NAME,NVL(ins.INC_ONLINEVALIDATION,'N') Validnreq,ins.inc_memidformat,NVL(INC_TYPE,'N') TYPE,ins.INC_PAYERID PAYER "
                    sSQL = sSQL + " FROM insurancemaster ins,CUSTOMER_MULTI cusm,insurance_multi insm "
                    sSQL = sSQL + " WHERE  "
                    sSQL = sSQL + " ins.INC_STATUS='Y'  AND insm.INC_STATUS='Y' "
                    If (sFilterConditions <> "") Then
                        sSQL = sSQL + " AND Upper(ins.INC_DESC)  LIKE '%' || ? || '%' "
                        oCmd.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper())
                    End If

                    sSQL = sSQL + "  AND cusm.MH_CODE    =? "
                    oCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                    sSQL = sSQL + "  AND insm.mh_code=cusm.mh_code"
                    sSQL = sSQL + "  AND cusm.CUC_STATUS ='Y' AND ins.CU_CODE=cusm.CU_CODE AND ins.IN_CODE=insm.IN_CODE "
                    ' The appended text has no leading space, so it relies on the previous
                    ' fragment ending with a space.
                    If Topup = "Y" Then

                        sSQL = sSQL + "AND ins.IN_CODE<>?"
                        oCmd.Parameters.AddWithValue("?", Incode)
                    End If

                    sSQL = sSQL + " ORDER BY NAME "
                End If
            Else

                ' Unscoped: Inc_Billmode decides which list an insurer appears in. A null bill
                ' mode counts as 'I'.
                sSQL = "SELECT  IN_CODE CODE,INC_DESC NAME,NVL(INC_ONLINEVALIDATION,'N') Validnreq,inc_memidformat,NVL(INC_TYPE,'N') TYPE,INC_PAYERID PAYER "
                sSQL = sSQL + " FROM insurancemaster "
                sSQL = sSQL + " WHERE  "
                sSQL = sSQL + " INC_STATUS='Y' "
                ' With a TPA, only bill modes 'T' and 'B' that are linked in TPADETL qualify.
                ' Without one, 'I' and 'B' qualify. An insurer with mode 'B' can appear in both
                ' lists, and one with a null mode appears only in the direct list.
                If TpaCode <> "" Then
                    sSQL = sSQL + "AND Nvl(Inc_Billmode,'I') In ('T','B') "
                    sSQL &= "         AND IN_CODE  IN (SELECT IN_CODE "
                    sSQL &= "                           FROM TPADETL "
                    sSQL &= "                          WHERE TP_CODE = ?) "
                    oCmd.Parameters.AddWithValue("?", TpaCode)
                Else
                    sSQL = sSQL + "AND Nvl(Inc_Billmode,'I') In ('I','B') "
                End If

                If (sFilterConditions <> "") Then
                    sSQL = sSQL + " AND Upper(INC_DESC)  LIKE '%' || ? || '%' "
                    oCmd.Parameters.AddWithValue("?", sFilterConditions.Trim().ToUpper())
                End If
                ' Example: TPA "T1", filter "star", Topup "Y", Incode "I5" binds ["T1", "STAR",
                ' "I5"], matching the order of the three markers in the text.
                If Topup = "Y" Then

                    sSQL = sSQL + "AND insurancemaster.IN_CODE<>?"
                    oCmd.Parameters.AddWithValue("?", Incode)
                End If
                sSQL = sSQL + " ORDER BY NAME "

            End If

            oCmd.CommandText = sSQL
            Using oReader As OleDbDataReader = oCmd.ExecuteReader()
                oDT.Load(oReader)
            End Using
            oConn.Close()
            Return oDT
        Catch ex As Exception
            GlobalVariables.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message() + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function


End Class
