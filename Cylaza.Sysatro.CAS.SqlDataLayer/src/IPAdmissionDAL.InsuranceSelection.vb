' Reads inpatient-admission lookup data from an Oracle database over OLE DB: a hospital's pan
' limit, the customers linked to a hospital, the insurance serials of a patient's visits on one
' day, the admission reasons on a visit request, and a patient's insurance records. Every method
' opens its own connection from AppSettings.GetConnectionString, binds its ? placeholders by
' position, and loads rows into a DataTable or reads a single scalar. Each then disposes the
' command and connection in Finally. These methods share no state, so they can be called in any
' order. GetInsurances reads the hospital code from the ASP.NET session key HoCode, so it needs a
' live request. Errors are written through SaveTextToFile, after which GetAdmissionReason returns
' Nothing and the others rethrow a wrapped exception.
Imports System
Imports System.Collections.Generic
Imports System.Data
Imports System.Data.SqlClient
Imports System.Web
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Extensions
Imports System.Globalization
Imports System.Configuration
Imports System.Linq
Imports Cylaza.Sysatro.CAS.Core.IPModule
Imports Cylaza.Sysatro.CAS.Core.Common
Imports System.Data.SqlTypes

Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns the pan limit of one hospital code from Multihospital as text. A matched row with a
    ''' null limit reads as 0 because of Nvl. A code with no row makes ExecuteScalar return Nothing,
    ''' and CType passes that through as Nothing. CType from Object to String uses Visual Basic
    ''' conversion, so a numeric value comes back as its string form.
    ''' </summary>
    Public Function GetPanLimit(ByVal sHoCode As String) As String
        Dim cmd As New OleDb.OleDbCommand
        Dim con As New OleDb.OleDbConnection
        Dim strSql As String = ""
        Dim appSetting As New AppSettings
        Dim sPanLimit As String = ""
        Dim oDR As OleDb.OleDbDataReader
        Dim objConSur As New OleDb.OleDbConnection
        Try

            With con
                .ConnectionString = appSetting.GetConnectionString
                .Open()
            End With


            With cmd
                .Connection = con
                strSql = "Select Nvl(Mhn_Panlimit,0) Panlimit  From Multihospital Where Mh_Code =? "
                ' OLE DB binds ? by position and ignores the parameter name. A null code is sent
                ' as an empty string, so the placeholder always has a value.
                .Parameters.AddWithValue("?", If(sHoCode, ""))
                .CommandText = strSql
                sPanLimit = CType(.ExecuteScalar(), String)
            End With
            objConSur.Close()
            ' The connection con is released by con.Dispose in Finally, which runs after this
            ' Return as well as after a throw.
            Return sPanLimit

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request, so this Catch expects to run inside
            ' a web request. The exception is then wrapped and rethrown, so callers see an
            ' exception rather than an empty value.
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to IPAdmissionDAL GetPanLimit.", ex)
        Finally
            cmd.Dispose()
            con.Dispose()

        End Try
    End Function


    ''' <summary>
    ''' Returns customers marked active (CUC_STATUS 'Y') in both CUSTOMER and CUSTOMER_MULTI that
    ''' are linked to one hospital code, sorted by name. CUC_INSURANCE reads 'N' when it is null.
    ''' Callers can narrow the list with an extra condition.
    ''' </summary>
    Public Function GetCustomermulti(Optional ByVal sFilterConditions As String = "", Optional ByVal mhcode As String = "") As DataTable
        Dim oList As New List(Of UserGroupDto)
        Dim appSetting As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oDT = New DataTable
        Dim strSql As String = ""
        Try
            With con
                .ConnectionString = appSetting.GetConnectionString
                .Open()
            End With


            With cmd
                .Connection = con

                strSql = strSql & "SELECT CUSTOMER.CU_CODE, "
                strSql = strSql & "  CUSTOMER.CUC_NAME,nvl(CUC_INSURANCE,'N') CUC_INSURANCE "
                strSql = strSql & "FROM CUSTOMER, "
                strSql = strSql & "  CUSTOMER_MULTI "
                strSql = strSql & "WHERE "
                strSql = strSql & "CUSTOMER.CU_CODE      =CUSTOMER_MULTI.CU_CODE "
                strSql = strSql & "AND CUSTOMER.CUC_STATUS = 'Y' "
                strSql = strSql & "AND CUSTOMER_MULTI.CUC_STATUS = 'Y' "
                strSql = strSql & "AND CUSTOMER_MULTI.MH_CODE=? "
                .Parameters.AddWithValue("?", If(mhcode, ""))

                ' sFilterConditions is appended verbatim after AND, so it must be a complete
                ' condition in Oracle syntax. It must hold no ? marks, because only the MH_CODE
                ' parameter is bound. Column names shared by both tables, such as CU_CODE and
                ' CUC_STATUS, need a table prefix there. Passing Nothing explicitly throws on
                ' .Length, and the Catch then logs and rethrows.
                If sFilterConditions.Length > 0 Then strSql = strSql & " And " & sFilterConditions

                ' ORDER BY is added after the optional filter, so the filter stays inside the
                ' WHERE clause.
                strSql = strSql & " order by CUC_NAME"




                .CommandText = strSql
                ' Load reads every row before the reader is disposed, so the table stays usable
                ' after the connection closes.
                Using oDR = .ExecuteReader()
                    oDT.Load(oDR)
                End Using
            End With
            con.Close()

            Return oDT

        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to IPAdmissionDAL GetDatatableForCustomer.", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    'Get Insurance For IP Billing R4
    Public Function GetInsuranceSelection(ByVal vsddate As Date, ByVal ptno As String, ByVal mhcode As String) As DataTable
        ' Returns the Ins_Slno values of a patient's visits at one hospital on the day of vsddate.
        ' It keeps only visits whose Visitmast entry for the same patient and day is not
        ' cancelled, and a null Vsc_Cancel counts as not cancelled. Several rows may come back.
        Dim appSetting As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oDT = New DataTable
        Dim oDR As OleDb.OleDbDataReader
        Dim strSql As String = ""
        Try
            With con
                .ConnectionString = appSetting.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = con
                ' Only the date part of vsddate is used. It is formatted with the invariant
                ' culture as dd/MM/yyyy and inlined, so the range runs from midnight to 23:59:59
                ' of that day whatever time vsddate carries. A 14:30 value and a 00:00 value on
                ' the same day therefore give the same rows. The Visitmast subquery uses the same
                ' day range but has no hospital filter.
                strSql = "Select Ins_Slno From Visitkey Where Visitkey.Vsd_Date between To_Date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') and To_Date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And Visitkey.Pt_No             =? And Vsc_Mhcode                 =? And Vsc_Slno In (Select Vsc_Slnouniq From Visitmast Where Vsd_Date between To_Date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') and To_Date('" & vsddate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') And Pt_No = ? And Nvl(Vsc_Cancel,'N') = 'N') "
                ' The three ? marks are bound in text order: the patient for Visitkey, the
                ' hospital for Vsc_Mhcode, then the patient again for the subquery. Any reordering
                ' of the SQL needs the same reordering here.
                .Parameters.AddWithValue("?", If(ptno, ""))
                .Parameters.AddWithValue("?", If(mhcode, ""))
                .Parameters.AddWithValue("?", If(ptno, ""))

                .CommandText = strSql
                oDT.Clear()
                oDR = .ExecuteReader()
                Using oDR
                    oDT.Load(oDR)
                End Using
            End With

            con.Close()
            Return oDT
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed to IPAdmissionDAL GetInsuranceSelection.", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active admission reasons (Rsc_Status 'Y') whose code is recorded on the given
    ''' visit request, with their description and Rsn_Days. Here an error is logged and Nothing is
    ''' returned instead of a rethrow. Callers must test for Nothing as well as for an empty table.
    ''' </summary>
    Public Function GetAdmissionReason(ByVal reqNo As String) As DataTable
        Dim appSetting As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oDT = New DataTable
        Dim strSql As String = ""
        Dim sFilterConditions As String = ""
        Try
            sFilterConditions = appSetting.GetClinicalUser()
            With con
                .ConnectionString = appSetting.GetConnectionString
                .Open()
            End With
            With cmd
                .Connection = con
                strSql = strSql & "SELECT Admnreason.Rs_Code , "
                strSql = strSql & "  Admnreason.Rsc_Desc, "
                strSql = strSql & "  Admnreason.Rsn_Days "
                strSql = strSql & "FROM Admnreason "
                strSql = strSql & "WHERE Admnreason.Rsc_Status = 'Y' "
                strSql = strSql & "AND Rs_Code                IN "
                strSql = strSql & "  (SELECT Rs_Code FROM Visitreqmast WHERE Vrq_Slno = ? "
                ' The parameter can be added before the SQL is finished because binding is by
                ' position and this is the only ? mark.
                .Parameters.AddWithValue("?", If(reqNo, ""))
                strSql = strSql & "  )"
                .CommandText = strSql
                Using oDR = .ExecuteReader()
                    oDT.Load(oDR)
                End Using
            End With
            con.Close()
            Return oDT
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns a patient's insurance records with insurer, policy, scheme, TPA and billing customer
    ''' details, ordered by insurance serial. ValidOnly keeps only policies whose end date IND_PTO
    ''' is today or later. The query shape depends on the Multi app setting. In single mode it also
    ''' depends on the hospital's central flag.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal ValidOnly As Boolean) As DataTable
        Dim appSetting As New AppSettings
        Dim con As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim oDT = New DataTable
        Dim strSql As String = ""
        Dim ssqlfinal As String = ""
        Dim sFilterConditions As String = ""
        Dim ssql As String = ""
        Try
            With con
                .ConnectionString = appSetting.GetConnectionString
                .Open()
            End With

            sFilterConditions = appSetting.GetClinicalUser()
            With cmd
                .Connection = con
                ' HOC_CENTRALHOSPITAL is taken from the first row ExecuteScalar returns.
                ' Convert.ToString turns Nothing or DBNull into an empty string, so a missing flag
                ' behaves as not central.
                ssql = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
                .CommandText = ssql
                Dim CenterlHo = Convert.ToString(.ExecuteScalar)
                Dim multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
                ' A missing Multi setting counts as "N". The test below is an exact,
                ' case-sensitive match, so any other value, including "n", selects the
                ' multi-hospital union query.
                If IsNothing(multi) Then
                    multi = "N"
                End If
                If multi = "N" Then
                    ' In single mode one query is used, with TPAMASTER outer-joined through (+).
                    ' Insurances without a TPA are therefore kept, with null TPA name and receiver
                    ' id. The billing customer always comes from the insurer's CU_CODE. This shape
                    ' has no INC_COPAYDED_SPLIT column, unlike the union below, so callers must
                    ' allow for its absence.
                    ssqlfinal = " SELECT PT_NO PATIENTNO, TPAMASTER.TPA_NAME TPANAME,INSURANCEMASTER.INC_DESC INSURANCENAME,POLICYMASTER.POC_NAME POLICYNAME,POLICYMASTER.PO_CODE PO_CODE,INS_POLICYNO POLICYNUMBER,  "
                    ssqlfinal = ssqlfinal & "IND_PFDATE FROMDATE , IND_PTO TODATE, INS_SLNO INSURANCESERIALNO,  "
                    ssqlfinal = ssqlfinal & "POLICYMASTER.SC_CODE SCHEMECODE,nvl(POLICYMASTER.POC_IPAPPROVALREQ,'N') POC_IPAPPROVALREQ, SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION,  "
                    ssqlfinal = ssqlfinal & "OP_DEDUCTAMT OPDEDUCTAMT, OP_COPAYMENTPER OPCOPAYMENTPER,OPN_DEDUCTPER DEDUCTPER, PH_COPAYMENTPER PHCOPAYMENTPER,OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER,  "
                    ssqlfinal = ssqlfinal & "OP_COPAYFORALL OPCOPAYFORALL, OP_COPERBASEDON OPCOPERBASEDON, "
                    ssqlfinal = ssqlfinal & "TPAMASTER.TPC_RECEIVERID  TPARECEIVERID,INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                    ssqlfinal = ssqlfinal & "INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                    ssqlfinal = ssqlfinal & "NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID,INS_CARDFILENAME,PATINSURANCE.IN_CODE,NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO,CUSTOMER.CUC_NAME,CUSTOMER.CU_CODE "
                    ssqlfinal = ssqlfinal & "FROM PATINSURANCE,INSURANCEMASTER,POLICYMASTER,SCHEMEMAST , TPAMASTER,CUSTOMER "
                    ssqlfinal = ssqlfinal & "WHERE   "
                    ssqlfinal = ssqlfinal & "PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE AND   "
                    ssqlfinal = ssqlfinal & "PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND   "
                    ssqlfinal = ssqlfinal & "PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE AND  "
                    ssqlfinal = ssqlfinal & "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND "
                    ssqlfinal = ssqlfinal & "POLICYMASTER.SC_CODE= SCHEMEMAST.SC_CODE AND   "
                    ssqlfinal = ssqlfinal & "INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE AND "
                    ssqlfinal = ssqlfinal & "PATINSURANCE.PT_NO =? "
                    .Parameters.AddWithValue("?", If(PatientNo, ""))
                    If ValidOnly = True Then
                        ' trunc(sysdate) drops the time of day, so a policy ending today still
                        ' counts as valid. This clause has no ? mark, so it does not shift
                        ' parameter positions.
                        ssqlfinal = ssqlfinal & " and IND_PTO >= trunc(sysdate) "
                    End If

                    ' Only a central hospital, with the flag exactly "Y", restricts rows to the
                    ' session hospital, on both the patient insurance and the policy. Session
                    ' HoCode must be set, or ToString throws and the Catch logs and rethrows.
                    ' These two parameters follow PT_NO, in the order of their ? marks.
                    If CenterlHo = "Y" Then
                        ssqlfinal = ssqlfinal & "   AND PATINSURANCE.PTC_MHCODE=? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                        ssqlfinal = ssqlfinal & "AND POLICYMASTER.MH_CODE    = ? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                    End If
                    ssqlfinal = ssqlfinal & "  order by INS_SLNO asc "

                Else

                    With cmd
                        ' In multi mode the query is a UNION ALL of two halves. The first covers
                        ' insurances without a TPA (TP_CODE null), the second those with one, and
                        ' both are always limited to the session hospital. The first half fills
                        ' the TPA columns with '' so both halves have the same column list, which
                        ' UNION ALL needs.
                        ssqlfinal = ssqlfinal & "SELECT PT_NO PATIENTNO, "
                        ssqlfinal = ssqlfinal & "  '' TPANAME, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_COPAYDED_SPLIT, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.POC_NAME POLICYNAME, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.PO_CODE PO_CODE, "
                        ssqlfinal = ssqlfinal & "  INS_POLICYNO POLICYNUMBER, "
                        ssqlfinal = ssqlfinal & "  IND_PFDATE FROMDATE , "
                        ssqlfinal = ssqlfinal & "  IND_PTO TODATE, "
                        ssqlfinal = ssqlfinal & "  INS_SLNO INSURANCESERIALNO, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.SC_CODE SCHEMECODE, "
                        ssqlfinal = ssqlfinal & "  nvl(POLICYMASTER.POC_IPAPPROVALREQ,'N') POC_IPAPPROVALREQ, "
                        ssqlfinal = ssqlfinal & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
                        ssqlfinal = ssqlfinal & "  OP_DEDUCTAMT OPDEDUCTAMT, "
                        ssqlfinal = ssqlfinal & "  OP_COPAYMENTPER OPCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OPN_DEDUCTPER DEDUCTPER, "
                        ssqlfinal = ssqlfinal & "  PH_COPAYMENTPER PHCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OP_COPAYFORALL OPCOPAYFORALL, "
                        ssqlfinal = ssqlfinal & "  OP_COPERBASEDON OPCOPERBASEDON, "
                        ssqlfinal = ssqlfinal & "  '' TPARECEIVERID, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
                        ssqlfinal = ssqlfinal & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                        ssqlfinal = ssqlfinal & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
                        ssqlfinal = ssqlfinal & "  INS_CARDFILENAME, "
                        ssqlfinal = ssqlfinal & "  PATINSURANCE.IN_CODE, "
                        ssqlfinal = ssqlfinal & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER.CUC_NAME, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER.CU_CODE "
                        ssqlfinal = ssqlfinal & "FROM PATINSURANCE, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER, "
                        ssqlfinal = ssqlfinal & "  SCHEMEMAST, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER "
                        ssqlfinal = ssqlfinal & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                        ssqlfinal = ssqlfinal & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                        ssqlfinal = ssqlfinal & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PT_NO       =? "
                        .Parameters.AddWithValue("?", If(PatientNo, ""))
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.TP_CODE   IS NULL "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PTC_MHCODE = ? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                        ssqlfinal = ssqlfinal & "AND POLICYMASTER.MH_CODE    = ? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)

                        If ValidOnly = True Then
                            ssqlfinal = ssqlfinal & " and IND_PTO >= trunc(sysdate) "

                        End If
                        ' Each half carries its own ValidOnly clause, added before UNION ALL, so
                        ' the date rule applies to both. There are six parameters in all, in this
                        ' order: patient, hospital, hospital for the first half, then the same
                        ' three for the second.
                        ssqlfinal = ssqlfinal & "UNION ALL "
                        ssqlfinal = ssqlfinal & "SELECT PT_NO PATIENTNO, "
                        ssqlfinal = ssqlfinal & "  TPAMASTER.TPA_NAME TPANAME, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_COPAYDED_SPLIT, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.POC_NAME POLICYNAME, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.PO_CODE PO_CODE, "
                        ssqlfinal = ssqlfinal & "  INS_POLICYNO POLICYNUMBER, "
                        ssqlfinal = ssqlfinal & "  IND_PFDATE FROMDATE , "
                        ssqlfinal = ssqlfinal & "  IND_PTO TODATE, "
                        ssqlfinal = ssqlfinal & "  INS_SLNO INSURANCESERIALNO, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.SC_CODE SCHEMECODE, "
                        ssqlfinal = ssqlfinal & "  nvl(POLICYMASTER.POC_IPAPPROVALREQ,'N') POC_IPAPPROVALREQ, "
                        ssqlfinal = ssqlfinal & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
                        ssqlfinal = ssqlfinal & "  OP_DEDUCTAMT OPDEDUCTAMT, "
                        ssqlfinal = ssqlfinal & "  OP_COPAYMENTPER OPCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OPN_DEDUCTPER DEDUCTPER, "
                        ssqlfinal = ssqlfinal & "  PH_COPAYMENTPER PHCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OP_CONCOPAYMENTPER OPCONSULTCOPAYMENTPER, "
                        ssqlfinal = ssqlfinal & "  OP_COPAYFORALL OPCOPAYFORALL, "
                        ssqlfinal = ssqlfinal & "  OP_COPERBASEDON OPCOPERBASEDON, "
                        ssqlfinal = ssqlfinal & "  TPAMASTER.TPC_RECEIVERID TPARECEIVERID, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
                        ssqlfinal = ssqlfinal & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                        ssqlfinal = ssqlfinal & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
                        ssqlfinal = ssqlfinal & "  INS_CARDFILENAME, "
                        ssqlfinal = ssqlfinal & "  PATINSURANCE.IN_CODE, "
                        ssqlfinal = ssqlfinal & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER.CUC_NAME, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER.CU_CODE "
                        ssqlfinal = ssqlfinal & "FROM PATINSURANCE, "
                        ssqlfinal = ssqlfinal & "  INSURANCEMASTER, "
                        ssqlfinal = ssqlfinal & "  POLICYMASTER, "
                        ssqlfinal = ssqlfinal & "  SCHEMEMAST, "
                        ssqlfinal = ssqlfinal & "  TPAMASTER, "
                        ssqlfinal = ssqlfinal & "  CUSTOMER "
                        ssqlfinal = ssqlfinal & "WHERE PATINSURANCE.IN_CODE =INSURANCEMASTER.IN_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE "
                        ' In this half the policy is matched on TP_CODE as well as PO_CODE.
                        ' TPAMASTER is an inner join, so a TP_CODE with no TPA row drops that
                        ' insurance from the result.
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.TP_CODE   = POLICYMASTER.TP_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.TP_CODE   = TPAMASTER.TP_CODE "
                        ssqlfinal = ssqlfinal & "AND POLICYMASTER.SC_CODE   = SCHEMEMAST.SC_CODE "
                        ' The billing customer is chosen per row. When INC_BILLINGCUSTOMERINTPA is
                        ' 'Y' it is the insurer's CU_CODE. Otherwise, including null, which is
                        ' read as 'N', it is the TPA's CU_CODE. For example, an insurer flagged
                        ' 'N' under a TPA whose customer is C2 gives the CUC_NAME and CU_CODE of
                        ' C2.
                        ssqlfinal = ssqlfinal & "AND decode(nvl(INSURANCEMASTER.INC_BILLINGCUSTOMERINTPA,'N'),'Y', INSURANCEMASTER.CU_CODE,TPAMASTER.CU_CODE)  = CUSTOMER.CU_CODE "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PT_NO       =? "
                        .Parameters.AddWithValue("?", If(PatientNo, ""))
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                        ssqlfinal = ssqlfinal & "AND PATINSURANCE.PTC_MHCODE = ? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)
                        ssqlfinal = ssqlfinal & "AND POLICYMASTER.MH_CODE   = ? "
                        .Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim)

                        If ValidOnly = True Then
                            ssqlfinal = ssqlfinal & " and IND_PTO >= trunc(sysdate) "

                        End If
                        ' ORDER BY uses the column alias INSURANCESERIALNO and applies to the
                        ' whole union, so rows from both halves are interleaved by serial.
                        ssqlfinal = ssqlfinal & "ORDER BY INSURANCESERIALNO ASC"
                    End With
                End If
                ' CommandText is set only after the whole string is built. The parameters were
                ' added alongside it, in the same order as their ? marks, so the two must stay in
                ' step.
                .CommandText = ssqlfinal
                Using oDR = .ExecuteReader()
                    oDT.Load(oDR)
                End Using
            End With
            con.Close()
            Return oDT
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Errors are logged with the request URL and rethrown wrapped, so callers get an
            ' exception rather than Nothing.
            Throw New Exception("Failed to IPAdmissionDAL GetInsurances.", ex)
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function


End Class
