' Reads investigation (procedure) requests and their pricing from an Oracle database over OLE DB,
' using Oracle functions such as Decode, Nvl and the (+) outer join. The methods load a patient's
' outpatient requests for an appointment, list a template's orderable items with scheme-adjusted
' rates, look up a scheme's approval flag, and find the mark status of one requested item. Each of
' the four query methods opens its own connection from AppSettings and scopes rows to the hospital
' held in the session key HoCode. Each binds positional '?' parameters through ToDbParameterValue
' in the same order as the placeholders appear in the text, and disposes the command and
' connection in Finally. Failures are logged with SaveTextToFile; LoadInvestigationsForAppointment
' then rethrows, while the others return Nothing.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.InvestigationDto

Partial Public Class InvestigationDAL
#Region "Select/Get Methods"
#Region "Select Statements"
#Region "Investigation"

#Region "Req Outside the Hospital"

#Region "Save Req Outside the Hospital"

#Region "Save Lab Req Outside the Hospital"

    ''' <summary>
    ''' Returns the patient's outpatient procedure requests dated on or after the visit date, with
    ''' each row's scheme rate and amount, renamed into the columns the caller binds to.
    ''' </summary>
    Function LoadInvestigationsForAppointment(ByVal VsdDate As Date, ByVal Ptno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand
        Dim objDataTable1 As New DataTable
        Dim objDataTable2 As New DataTable
        Dim objDataTable3 As New DataTable
        Dim strQuery As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            command.Connection = connection

            ' Rate: a request with no scheme (null Sc_Code read as 'N') uses the procedure
            ' rate. Otherwise it uses the Schemeop op rate, or 0 when the outer join finds no
            ' Schemeop row for that scheme and item at the session hospital. Amount = Rate * Qty, e.g. 150 * 2 = 300.
            ' The insurance scheme is preferred over the patient's own scheme, and Ip_No Is
            ' Null keeps outpatient requests only. The visit date is inlined as dd/MM/yyyy
            ' with InvariantCulture so '/' stays a slash under any server culture; it must
            ' match the To_Date mask. Time of day is dropped, so requests from midnight of
            ' that date on are included.
            strQuery = "Select Pdc_Desc,Req.Pd_Code,Qty,Prd_Date,Ouc_Desc,Billed,Decode(Nvl(Req.Sc_Code,'N'),'N',Rate,Nvl(Schemeop.Scn_Oprate,0)) Rate, (Decode(Nvl(Req.Sc_Code,'N'),'N',Rate,Nvl(Schemeop.Scn_Oprate,0)) * Nvl(Qty,0)) Amount " & _
                        "From Schemeop,( Select Patprocdreqdet.Pr_Slno,Patprocdreqdet.Pd_Code,Pdc_Desc,Nvl(Pdn_Rate,0) Rate,Nvl(Prn_Qty,0) Qty,To_Char(Prd_Date,'dd/MM/yyyy') Prd_Date, (Select Initcap(Ouc_Desc) From Outlet Where Ou_Code = Patprocdreqmst.Lb_Code) Ouc_Desc, Decode(Nvl(Patprocdreqdet.Bmc_Slno,'N'),'N','Not Billed','Billed') Billed, Nvl(Patinsurance.Sc_Code,Patient.Sc_Code) Sc_Code From Patprocdreqdet,Patprocdreqmst,Vw_Prodescription,Patient, (Select Policymaster.Sc_Code,Patinsurance.Ins_Slno From Policymaster,Patinsurance Where Policymaster.Po_Code = Patinsurance.Po_Code And Policymaster.In_Code = Patinsurance.In_Code And Policymaster.Mh_Code = ? " & _
                        "And Patinsurance.Ptc_Mhcode = ? " & _
                        "And Patinsurance.Pt_No = ?) Patinsurance " & _
                        "Where Patprocdreqdet.Pr_Slno = Patprocdreqmst.Pr_Slno " & _
                        "And Patprocdreqdet.Pd_Code = Vw_Prodescription.Pd_Code " & _
                        "And Vw_Prodescription.Mh_Code = ? " & _
                        "And Patinsurance.Ins_Slno(+) = Patprocdreqmst.Ins_Slno " & _
                        "And Patprocdreqmst.Pt_No = Patient.Pt_No " & _
                        "And Patprocdreqmst.Ip_No Is Null " & _
                        "And Patprocdreqmst.Pt_No = ? " & _
                        "And Patprocdreqmst.Prd_Date >= To_Date('" & VsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')) Req " & _
                        "Where Req.Sc_Code = Schemeop.Sc_Code(+) And Req.Pd_Code = Schemeop.Pd_Code(+) " & _
                        "And Schemeop.Scc_Mhcode(+) = ? "
            ' The six values bind in text order: policy hospital, insurance hospital,
            ' insurance patient, description hospital, request patient, scheme rate hospital.
            ' A missing session value becomes DBNull, which an equality test never matches.
            command.Parameters.AddWithValue("?", ToDbParameterValue(System.Web.HttpContext.Current.Session("HoCode")))
            command.Parameters.AddWithValue("?", ToDbParameterValue(System.Web.HttpContext.Current.Session("HoCode")))
            command.Parameters.AddWithValue("?", ToDbParameterValue(Ptno))
            command.Parameters.AddWithValue("?", ToDbParameterValue(System.Web.HttpContext.Current.Session("HoCode")))
            command.Parameters.AddWithValue("?", ToDbParameterValue(Ptno))
            command.Parameters.AddWithValue("?", ToDbParameterValue(System.Web.HttpContext.Current.Session("HoCode")))

            ' ExecuteReader runs the query, and Load copies every row into objDataTable1, which
            ' only serves as the source for the reshaped table built below.
            command.CommandText = strQuery
            Using resultSet As OleDbDataReader = command.ExecuteReader()
                objDataTable1.Load(resultSet)
            End Using

            ' Rate and Amount reuse the numeric types that the provider reported, so their values
            ' keep that type. The other columns are added without a type, so they hold strings:
            ' Qty arrives as text, and ReqDate holds the dd/MM/yyyy text that the query already
            ' formatted.
            objDataTable2.Columns.Add("PdCode")
            objDataTable2.Columns.Add("Description")
            objDataTable2.Columns.Add("Rate", objDataTable1.Columns("Rate").DataType)
            objDataTable2.Columns.Add("Amount", objDataTable1.Columns("Amount").DataType)
            objDataTable2.Columns.Add("Qty")
            objDataTable2.Columns.Add("Billed")
            objDataTable2.Columns.Add("BilledStat")
            objDataTable2.Columns.Add("Outlet")
            objDataTable2.Columns.Add("ReqDate")

            For Each drow As DataRow In objDataTable1.Rows
                Dim row As DataRow = objDataTable2.NewRow
                row("PdCode") = drow("PD_CODE")
                row("Description") = drow("PDC_DESC")
                row("Rate") = drow("Rate")
                row("Amount") = drow("Amount")
                row("Qty") = drow("Qty")
                ' Billed is set to 'N' for every row. The query's 'Billed' or 'Not Billed' text
                ' goes to BilledStat; it is 'Billed' when the detail row has a Bmc_Slno.
                row("Billed") = "N"
                row("BilledStat") = drow("Billed")
                row("Outlet") = drow("Ouc_Desc")
                row("ReqDate") = drow("Prd_Date")
                objDataTable2.Rows.Add(row)
                ' AcceptChanges marks the added row Unchanged, so GetChanges or an adapter update
                ' on the returned table sees no pending inserts.
                objDataTable2.AcceptChanges()
            Next

            ' Close runs only on success; the Dispose calls in Finally close the connection on
            ' every path.
            connection.Close()
            Return objDataTable2

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & _
                                     " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                             & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, failure is not swallowed. The caller gets an
            ' exception with the message "Failed to Load Investigations" and the original error as
            ' its inner exception.
            Throw New Exception("Failed to Load Investigations", ex)
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

#End Region

#End Region

#End Region

#End Region

#End Region
#End Region
    ''' <summary>
    ''' Lists the active, bill-screen-enabled items of template TemplateCode for the session
    ''' hospital, with the pricing and approval columns of scheme SchemeCode. SchemeCode and
    ''' TemplateCode must not be Nothing, because their Trim call would throw; the catch block then
    ''' logs the error and returns Nothing.
    ''' </summary>
    Public Function GetTemplateItems(ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal SchemeCode As String = "", Optional ByVal TemplateCode As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand

        Dim objDataTable As New DataTable
        Dim sSQL As String = ""
        Dim sTableName As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            command.Connection = connection

            sTableName = GetInvestTypeString(InvType)
            If DoCode IsNot Nothing Then
                sSQL = " SELECT a.PDCode, "
                sSQL = sSQL & "       a.Description, "
                sSQL = sSQL & "       a.Alias, "
                sSQL = sSQL & "       a.COUCODE, "
                sSQL = sSQL & "       a.ProcRate , "
                sSQL = sSQL & "       a.Outlet, "
                sSQL = sSQL & "       a.PROCNAME, "
                sSQL = sSQL & "       a.TYPE, "
                sSQL = sSQL & "       a.OutletCode OutletCode, "
                sSQL = sSQL & "       a.CPT, "
                ' OPrate: when the scheme has an active (SC_STATUS 'Y') schemeop row for the item
                ' at its hospital, the rate is the op rate less its discount percent; otherwise it
                ' is the item's ProcRate. For example, an op rate of 200 with a 10 percent
                ' discount gives 200 - (10 * 200) / 100 = 180. Oracle's Decode treats a null
                ' result as equal to null, which is how an item with no active row falls back to
                ' ProcRate.
                sSQL = sSQL & "       decode((SELECT (NVL (SCN_OPRATE, 0) "
                sSQL = sSQL & "           - ( (NVL (SCN_DISCOUNTPER, 0) * NVL (SCN_OPRATE, 0)) / 100)) "
                sSQL = sSQL & "       FROM schemeop "
                sSQL = sSQL & "       WHERE sc_code = ? AND pd_code = a.pdcode  and SCC_MHCODE=a.mh_code  and SC_STATUS='Y' ),null,a.ProcRate, "
                ' Each parameter is added immediately after its placeholder is appended, which
                ' keeps the positional order right. The scheme code is bound once for each of the
                ' four schemeop subqueries.
                command.Parameters.AddWithValue("?", ToDbParameterValue(SchemeCode.Trim))
                sSQL = sSQL & "       (SELECT decode(schemeop.sc_CODE,NULL, a.ProcRate ,decode(SC_STATUS,'Y',(NVL (SCN_OPRATE, 0) "
                sSQL = sSQL & "           - ( (NVL (SCN_DISCOUNTPER, 0) * NVL (SCN_OPRATE, 0)) / 100)),NVL (SCN_OPRATE, 0))) "


                sSQL = sSQL & "       FROM schemeop WHERE sc_code = ? AND pd_code = a.pdcode  and SCC_MHCODE=a.mh_code ))"
                command.Parameters.AddWithValue("?", ToDbParameterValue(SchemeCode.Trim))
                sSQL = sSQL & "       OPrate, "
                ' OPApproved is the active row's approval flag, 'N' when unset. It is null when
                ' the scheme has no active row for the item.
                sSQL = sSQL & "       (SELECT NVL (SC_APPROVALREQ, 'N') "
                sSQL = sSQL & "       FROM schemeop "
                sSQL = sSQL & "       WHERE sc_code = ? AND  pd_code = a.pdcode  and SCC_MHCODE=a.mh_code  and SC_STATUS='Y' ) "
                command.Parameters.AddWithValue("?", ToDbParameterValue(SchemeCode.Trim))
                sSQL = sSQL & "       OPApproved, "
                ' OPSchemeCovered holds the item's own pd_code when an active scheme row exists,
                ' and null otherwise, so a non-null value marks the item as covered by the scheme.
                sSQL = sSQL & "       (SELECT pd_code "
                sSQL = sSQL & "       FROM schemeop "
                sSQL = sSQL & "       WHERE sc_code = ? AND   pd_code = a.pdcode  and SCC_MHCODE=a.mh_code  and SC_STATUS='Y' ) "
                command.Parameters.AddWithValue("?", ToDbParameterValue(SchemeCode.Trim))
                sSQL = sSQL & "       OPSchemeCovered ,"
                sSQL = sSQL & "       a.CON_QTY,a.reporttype,a.TXN_SALPER,a.TXN_CESSPER ,a.pgc_OrderChecklist,a.pgc_checklistmandat,a.TestDuration "
                sSQL = sSQL & "        FROM (  SELECT PDESC.PD_CODE PDCode,"
                ' DoCode passed the IsNot Nothing test even when it is empty. Here, VB compares a
                ' Nothing string as equal to an empty one, so this branch runs only for a
                ' non-empty doctor code.
                If DoCode <> Nothing Then
                    ' The doctor's pharmacy setting PSC_SHOWCPTDESC at the session hospital
                    ' chooses the description. When it is 'Y', the CPT description is used if
                    ' present, else PDC_DESC; a missing or 'N' setting gives PDC_DESC.
                    ' sClinicalUser is placed directly in front of the table name.
                    sSQL = sSQL & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    command.Parameters.AddWithValue("?", ToDbParameterValue(DoCode))
                    sSQL = sSQL & "    AND PHC_MHCODE   =?"
                    command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HOCODE")))
                    sSQL = sSQL & "),'Y',decode(pdc_cptdesc,null,PDC_DESC,pdc_cptdesc),PDC_DESC) Description,"
                Else
                    sSQL = sSQL & "         PDC_DESC Description,"
                End If
                sSQL = sSQL & "              PDC_ALIAS Alias,"
                sSQL = sSQL & "              PDESC.COUCODE,"
                sSQL = sSQL & "             PDESC.PDN_RATE ProcRate,PDESC.mh_code,"
                sSQL = sSQL & "              b.bcc_desc Outlet,"
                sSQL = sSQL & "              b.ou_code OutletCode,"
                sSQL = sSQL & "              PDESC.CLINICALPROCCODE PROCNAME,"
                ' TYPE maps the clinical procedure code to LAB 1, RADIOLOGY 2, PROCEDURE 3 and
                ' TREATMENT 4; any other code yields null.
                sSQL = sSQL & "         DECODE (PDESC.CLINICALPROCCODE, "
                sSQL = sSQL & "                 'LAB', 1, "
                sSQL = sSQL & "                 'RADIOLOGY', 2, "
                sSQL = sSQL & "                 'TREATMENT', 4, "
                sSQL = sSQL & "                 'PROCEDURE', 3) "
                sSQL = sSQL & "            TYPE, "
                sSQL = sSQL & "              PDESC.CPT_CODE CPT,"
                sSQL = sSQL & "             commonproceduredetl. CON_QTY,"
                sSQL = sSQL & " PDESC.PDC_REPTYPE reporttype,nvl(TXN_SALPER,0) TXN_SALPER,nvl(TXN_CESSPER,0) TXN_CESSPER, "
                sSQL = sSQL & " nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat, "
                ' TestDuration is empty when the duration is null or 0. Otherwise the number is
                ' joined with its unit: 2 with type 'H' gives '2 Hours', and an unrecognised unit
                ' falls back to ' Days'.
                sSQL = sSQL & " decode(nvl(PDN_DURATION,0),0,'', nvl(PDN_DURATION,0) || decode(PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
                ' The billcounter join supplies the outlet name and code, and commonproceduredetl
                ' ties each item to the template. Tax is outer-joined, so an item without a tax
                ' code still appears with percentages of 0. PROGROUP is inner-joined, so an item
                ' without a group is dropped.
                sSQL = sSQL & "         FROM VW_PRODESCRIPTION PDESC, billcounter b, commonproceduredetl,commonproceduremast,tax,PROGROUP PGRP "
                sSQL = sSQL & "             WHERE b.ou_code = PDESC.ou_code"
                sSQL = sSQL & "              AND pdc_status = 'Y'"
                sSQL = sSQL & "              AND PDESC.PDC_REQINBILLSCRN = 'Y'"
                sSQL = sSQL & "              AND PDESC.pd_code = commonproceduredetl.pd_code"
                sSQL = sSQL & "            AND PDESC.PDC_TAXCODE = TAX.TX_CODE(+)"
                sSQL = sSQL & " AND PDESC.pg_code = PGRP.pg_Code "
                sSQL = sSQL & "              AND commonproceduremast.co_code = commonproceduredetl.co_code"
                sSQL = sSQL & "              AND COMMONPROCEDUREMAST.co_code = ?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(TemplateCode.Trim))
                sSQL = sSQL & "              AND PDESC.mh_code = ?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HoCode")))
                ' The ordering repeats the pharmacy-setting lookup, binding the doctor and
                ' hospital a second time. With the setting 'Y', rows sort by the CPT description
                ' alone, without the PDC_DESC fallback used for display.
                sSQL = sSQL & "  ORDER BY "
                If DoCode <> Nothing Then
                    sSQL = sSQL & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    command.Parameters.AddWithValue("?", ToDbParameterValue(DoCode))
                    sSQL = sSQL & "    AND PHC_MHCODE   =?"
                    command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HOCODE")))
                    sSQL = sSQL & "),'Y',pdc_cptdesc,PDC_DESC)) a"
                Else
                    sSQL = sSQL & "         PDC_DESC) a"
                End If
            End If
            ' When DoCode is Nothing no SQL is built. Executing an empty command text throws,
            ' which is logged, and the method returns Nothing.
            command.CommandText = sSQL
            ' The loaded table keeps the query's aliases as column names, such as OPrate,
            ' OPApproved and OPSchemeCovered.
            Using resultSet As OleDbDataReader = command.ExecuteReader()
                objDataTable.Load(resultSet)
            End Using

            connection.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & _
                                                 " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()

        End Try

    End Function
    ''' <summary>
    ''' Returns the scheme's approval-required flag for one procedure at the session hospital, 'N'
    ''' when the row exists but the flag is unset.
    ''' </summary>
    Public Function GetProcedureApprReqd(ByVal pdcode As String, ByVal ScCode As String) As String
        Dim objAppSettings As New AppSettings
        Dim strQuery As String = ""
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand
        Dim objDbFunc As New ClassDbFunctions
        Dim sThreatenReq As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            command.Connection = connection
            strQuery = "  select nvl(SC_APPROVALREQ,'N') ApprovalRequired from schemeop where SC_CODE=? and PD_CODE=? and scc_mhcode= ?"
            command.Parameters.AddWithValue("?", ToDbParameterValue(ScCode))
            command.Parameters.AddWithValue("?", ToDbParameterValue(pdcode))
            command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HoCode")))
            command.CommandText = strQuery
            ' IIf evaluates all its arguments, so the query runs twice: once for the test and once
            ' for the value. With no matching row the scalar is Nothing, which passes the DBNull
            ' test, so the method returns Nothing.
            sThreatenReq = IIf(Not IsDBNull(command.ExecuteScalar), command.ExecuteScalar, "")
            Return sThreatenReq

        Catch Ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & _
                                                 " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                         & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            ' An error also returns Nothing, so a caller sees the same result for a failed lookup
            ' as for a missing row.
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the mark status of one requested item for a patient's visit at the session hospital.
    ''' It first searches the patient's procedure requests; only when none match does it search the
    ''' insurance procedure requests.
    ''' </summary>
    Public Function CheckItemBilling(ByVal pdcode As String, ByRef DocCode As String, ByVal PatientNo As String, ByVal VisitNo As String, Optional ByVal PkCode As String = "", Optional ByVal _prslno As String = "", Optional ByVal itemSlno As Integer = 0) As String
        Dim objAppSettings As New AppSettings
        Dim strQuery As String = ""
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand
        Dim objDataTable As New DataTable
        Dim objDbFunc As New ClassDbFunctions
        Dim sPriority As String = ""
        Try
            connection.ConnectionString = objAppSettings.GetConnectionString
            connection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            command.Connection = connection
            Dim markstatus As String
            Dim objDt As New DataTable
            markstatus = ""
            ' The first query returns the detail mark ('N' when unset), the priority ('L' when
            ' unset), the remarks and the item code; only the MARK column is read afterwards.
            strQuery = " Select PATPROCDREQDET.pr_slno,nvl(PATPROCDREQDET.PAC_MARK,'N')MARK,"
            strQuery = strQuery & " nvl(PATPROCDREQMST.PRC_PRIORITY,'L')Priority ,"
            strQuery = strQuery & " nvl(PATPROCDREQDET.REMARKS,''),PATPROCDREQDET.PD_CODE From PATPROCDREQMST,PATPROCDREQDET  "
            strQuery = strQuery & " Where PATPROCDREQMST.PR_SLNO=PATPROCDREQDET.PR_SLNO "
            strQuery = strQuery & " and PATPROCDREQMST.PT_NO=? "
            command.Parameters.AddWithValue("?", ToDbParameterValue(PatientNo))
            strQuery = strQuery & " and PATPROCDREQDET.PD_CODE=?"
            command.Parameters.AddWithValue("?", ToDbParameterValue(pdcode))
            If itemSlno > 0 Then
                ' itemSlno is an Integer, so the literal spliced into the SQL can only hold
                ' digits; 0 or less skips this filter.
                strQuery = strQuery & " and PATPROCDREQDET.PRN_ITEMSLNO='" & itemSlno & "'"
            End If
            strQuery = strQuery & " and PATPROCDREQMST.VISIT_SLNO=?"
            command.Parameters.AddWithValue("?", ToDbParameterValue(VisitNo))
            strQuery = strQuery & " and PATPROCDREQMST.PRC_MHCODE = ? "
            command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HoCode")))
            ' The request number and the package code narrow the search only when they are
            ' supplied. Either one is bound after the hospital, matching its position in the text.
            If String.IsNullOrEmpty(_prslno) = False Then
                strQuery = strQuery & " and PATPROCDREQDET.PR_SLNO=? "
                command.Parameters.AddWithValue("?", ToDbParameterValue(_prslno))
            End If
            If String.IsNullOrEmpty(PkCode) = False Then
                strQuery = strQuery & " and PATPROCDREQMST.PK_CODE=?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(PkCode))
            End If

            command.CommandText = strQuery
            Using dataReader As OleDbDataReader = command.ExecuteReader()
                objDt.Load(dataReader)
            End Using

            If (objDt IsNot Nothing) AndAlso (objDt.Rows.Count > 0) Then

                ' The first row's MARK is returned as is, for example 'Y' or 'N'. Without an ORDER
                ' BY, when several requests match, the row that is used depends on the database.
                markstatus = objDt.Rows(0)("MARK")
            Else

                ' Clearing the parameters is required, because the second query has its own
                ' placeholders and stale values would otherwise bind to them by position. PkCode
                ' is not applied to this search.
                command.Parameters.Clear()
                ' The columns here are read by position: ordinal 1 is the insurance mark and
                ' ordinal 2 is the close flag, both defaulted to 'N' so neither comparison sees
                ' null.
                strQuery = " SELECT INSPROCREQDETL.INC_SLNO,   NVL (INSPROCREQDETL.INS_MARK, 'N'),nvl(INC_CLOSE,'N') CLOSE,"
                strQuery = strQuery & "  NVL (INSPROCREQMST.INS_PRIORITY, 'L'),"
                strQuery = strQuery & "  NVL (INSPROCREQDETL.REMARKS, ''),"
                strQuery = strQuery & "  INSPROCREQDETL.PD_CODE"
                strQuery = strQuery & "   FROM INSPROCREQMST, INSPROCREQDETL"
                strQuery = strQuery & "   WHERE INSPROCREQMST.INC_SLNO = INSPROCREQDETL.INC_SLNO"
                strQuery = strQuery & "  AND INSPROCREQMST.PT_NO = ?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(PatientNo))
                strQuery = strQuery & "    AND INSPROCREQDETL.PD_CODE = ?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(pdcode))
                If itemSlno > 0 Then
                    strQuery = strQuery & "    AND INSPROCREQDETL.PRN_ITEMSLNO = '" & itemSlno & "'"
                End If

                strQuery = strQuery & " and INSPROCREQMST.INC_VSCSLNO=?"
                command.Parameters.AddWithValue("?", ToDbParameterValue(VisitNo))
                strQuery = strQuery & " and INSPROCREQMST.INC_MHCODE = ? "
                command.Parameters.AddWithValue("?", ToDbParameterValue(HttpContext.Current.Session("HoCode")))
                If String.IsNullOrEmpty(_prslno) = False Then
                    strQuery = strQuery & " and INSPROCREQDETL.INC_SLNO=? "
                    command.Parameters.AddWithValue("?", ToDbParameterValue(_prslno))
                End If

                command.CommandText = strQuery
                Using dr As OleDbDataReader = command.ExecuteReader
                    If dr.Read Then
                        ' A mark of 'Y' takes precedence over a close flag of 'S'; any other
                        ' combination leaves markstatus empty.
                        If dr.GetValue(1) = "Y" Then

                            markstatus = "Y"
                        ElseIf dr.GetValue(2) = "S" Then

                            markstatus = "S"
                        End If
                    End If
                End Using
            End If
            ' An empty string means no matching request, or an insurance request that is neither
            ' marked nor closed with 'S'. Nothing is returned only when the lookup failed.
            Return markstatus
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & _
                                                 " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name _
                                         & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns Nothing into DBNull.Value, which ADO.NET sends as SQL NULL, so a missing argument or
    ''' session entry binds as NULL in its position; any other value is returned unchanged.
    ''' </summary>
    Private Shared Function ToDbParameterValue(ByVal value As Object) As Object
        If value Is Nothing Then
            Return DBNull.Value
        End If
        Return value
    End Function

End Class
