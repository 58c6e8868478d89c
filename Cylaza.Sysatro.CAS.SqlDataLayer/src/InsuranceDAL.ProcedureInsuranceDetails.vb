' Reads insurance pre-authorisation request data from the database through OleDb and returns each
' result as a DataTable. Each function opens its own connection from the AppSettings connection
' string and builds SQL text with positional "?" markers. It binds the values and loads the reader
' into a new table. Hospital scoping comes from the web session values "CentralHospital" and
' "HoCode", so every call needs a live HttpContext. Any exception is logged through SaveTextToFile
' and the function returns Nothing rather than an empty table, so callers must handle both.
' GetInsuranceDetailsByProcedureId produces an ipop column of 'OP' or 'IP', which is the value
' GetInsuranceClaimfiles tests to choose between visit and admission documents.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreFunctions
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration

Partial Public Class InsuranceDAL

#Region "Procedure_Precert_32_transferred_29_12_2017"
    ''' <summary>
    ''' Returns the procedure lines of one request (INC_SLNO) with rates, status and approval
    ''' details. A first query reads the request's IP_NO to choose between two SQL shapes. With no
    ''' admission it uses the outpatient scheme table (schemeop) and SCN_OPRATE. With an admission
    ''' it goes through admission, bed and room type to SCHEMEIP and uses SCN_IPRATE. flag "" keeps
    ''' only pending lines, "ALL" and "View" apply no status filter, and any other value is read as
    ''' a comma-separated list of marks. _Eauthflag "Y" takes the remarks column from
    ''' INC_DENIALCODE.
    ''' </summary>
    Public Function GetProcedureDetails_pro(ByVal ProcSlNo As String, Optional ByVal flag As String = "", Optional ByVal _Eauthflag As String = "N") As DataTable

        Dim amCommand As New OleDbCommand
        Dim amConnection As New OleDbConnection
        Dim oCoreAppSettings As New AppSettings
        Dim SQLString As String = String.Empty
        Dim dtResult As New DataTable
        Try

            ' Open the connection
            amConnection.ConnectionString = oCoreAppSettings.GetConnectionString()
            amConnection.Open()
            amCommand.Connection = amConnection
            ' Kept as Object and compared to "Y" further down; only "Y" adds the hospital-code
            ' filter to the query.
            Dim ss As Object = HttpContext.Current.Session("CentralHospital")
            Dim Ip As String = ""
            SQLString = "SELECT IP_NO FROM INSPROCREQmst WHERE INC_SLNO=?"
            amCommand.CommandText = SQLString
            ' OleDb binds by position, not by the "@slno" name. If() turns a Nothing argument into
            ' empty text before binding.
            amCommand.Parameters.AddWithValue("@slno", If(ProcSlNo, String.Empty))
            ' When no request row exists, ExecuteScalar returns Nothing rather than DBNull, so Ip
            ' becomes Nothing. VB string comparison treats Nothing as equal to "", so an unknown
            ' request and a null IP_NO both take the outpatient branch below.
            If Not IsDBNull(amCommand.ExecuteScalar) Then
                Ip = amCommand.ExecuteScalar
            End If
            ' The same command object is reused for the main query. Clearing here stops the
            ' lookup's parameter from taking the first "?" slot and shifting every later binding.
            amCommand.Parameters.Clear()
            ' An empty Ip means there is no inpatient admission, so rates come from the outpatient
            ' scheme.
            If Ip = "" Then
                SQLString = "  SELECT INSPROCREQDETL.INC_SLNO,(SELECT PCC_DESC from PROCATEGORY where pc_code= PROGROUP.PC_CODE) PCC_DESC , PRODESCRIPTION.PDC_DESC ,PRODESCRIPTION.CPT_CODE,"
                SQLString = SQLString & "  PRODESCRIPTION.PDC_ALIAS, "
                ' The serial number follows lb_code order, independent of the final ORDER BY
                ' INS_DATE DESC. Displayed rows can therefore appear with non-consecutive SiNo
                ' values.
                SQLString = SQLString & "         progroup.pc_code pc_code, ROW_NUMBER() OVER (ORDER BY lb_code) SiNo ,"
                SQLString = SQLString & "         INSPROCREQDETL.PD_CODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PP_CODE PP_CODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PRN_QTY PRN_QTY, "
                SQLString = SQLString & "         INS_MARK, "
                ' Only Y, R and N get a label. Any other mark, including null, gives a null
                ' Status.
                SQLString = SQLString & "         DECODE(INS_MARK,'Y','Approved','R','Rejected','N','Pending') Status, "
                SQLString = SQLString & "         INSPROCREQDETL.MARK_USCODE MARK_USCODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PR_SLNO PR_SLNO, "
                SQLString = SQLString & "         NVL (SCN_OPRATE, 0) SCN_OPRATE, "
                ' NetAmnt is rate times quantity less the discount percentage. Example: rate 200,
                ' quantity 3 and discount 10 give 600 - 60 = 540. A null discount makes the
                ' subtracted part 0 (result 600), and a null rate gives 0.
                SQLString = SQLString & "         NVL(SCN_DISCOUNTPER,0) SCN_DISCOUNTPER,NVL (SCN_OPRATE * INSPROCREQDETL.PRN_QTY, 0) - (NVL (( NVL (SCN_OPRATE * INSPROCREQDETL.PRN_QTY, 0)) * SCN_DISCOUNTPER, 0)/100) NetAmnt, "
                SQLString = SQLString & "         INSPROCREQDETL.lb_code, "
                ' "View" and "Y,N,R" add approval code, remarks and the approval and expiry dates
                ' from the patient procedure request detail.
                If flag = "View" Or flag = "Y,N,R" Then
                    SQLString = SQLString & "        PATPROCDREQDET.INS_APPROVALCODE INS_APPROVALCODE,PATPROCDREQDET.REMARKS INS_REMARKS,  TO_CHAR (PATPROCDREQDET.ins_APPDATE, 'dd/mm/yyyy') INS_APPDATE, TO_CHAR (PATPROCDREQDET.PRD_APPEXPDATE, 'dd/mm/yyyy') PRD_APPEXPDATE, " 'for getting modified details in preauth criteria grid
                End If
                SQLString = SQLString & "         PATPROCDREQDET.INS_APPROVALCODE  approvalcode, "
                ' Both branches return the column under the same name, remarks, so consumers read
                ' one column either way.
                If _Eauthflag = "Y" Then
                    SQLString = SQLString & "         INSPROCREQDETL.INC_DENIALCODE remarks,  "
                Else
                    SQLString = SQLString & "         INSPROCREQDETL.remarks,  "
                End If
                SQLString = SQLString & "         INSPROCREQDETL.INC_FILEPATH  "
                SQLString = SQLString & "          ,TO_CHAR (patprocdreqdet.INS_APPDATE, 'dd/mm/yyyy') INS_APPDATE,   "
                SQLString = SQLString & "    DECODE(PATPROCDREQDET.PAC_REJECT,'',TO_CHAR (patprocdreqdet.PRD_APPEXPDATE, 'dd/mm/yyyy')) INS_EXPDATE,"
                SQLString = SQLString & "    patprocdreqdet.remarks procremarks "
                SQLString = SQLString & "    FROM INSPROCREQmst, "
                SQLString = SQLString & "         INSPROCREQDETL, "
                SQLString = SQLString & "         PRODESCRIPTION, "
                SQLString = SQLString & "         PROGROUP, "
                SQLString = SQLString & "         visitkey, "
                SQLString = SQLString & "         schemeop "
                ' Joins use the older comma/WHERE form; the (+) markers below make the patient
                ' procedure detail an outer join.
                SQLString = SQLString & "         ,PATPROCDREQdet "
                SQLString = SQLString & "   WHERE     INSPROCREQmst.inc_slno = INSPROCREQDETL.inc_slno "
                SQLString = SQLString & "         AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
                SQLString = SQLString & "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                SQLString = SQLString & "         AND INSPROCREQmst.VSC_SLNO = visitkey.VSC_SLNO "
                SQLString = SQLString & "         AND visitkey.SC_CODE = SCHEMEop.SC_CODE "
                SQLString = SQLString & "         AND INSPROCREQDETL.PD_CODE = SCHEMEop.PD_CODE "
                ' Each parameter is added right after its "?" is appended, which keeps the binding
                ' order identical to the marker order.
                SQLString = SQLString & "         AND INSPROCREQmst.INC_SLNO = ? "
                amCommand.Parameters.AddWithValue("@slno", If(ProcSlNo, String.Empty))
                ' Outer join on request number, procedure and item number. Lines with no approval
                ' record are still returned, with null approval columns.
                SQLString = SQLString & "         AND insprocreqdetl.pr_slno=PATPROCDREQdet.Pr_slno(+) "
                SQLString = SQLString & "         AND insprocreqdetl.pd_code =patprocdreqdet.pd_code(+) "
                SQLString = SQLString & "         AND insprocreqdetl.prn_itemslno = patprocdreqdet.prn_itemslno(+) "

                ' For a central hospital the request must belong to the session's HoCode, and the
                ' scheme rate must be for that same hospital. A missing HoCode session value
                ' throws on ToString, which the Catch turns into a Nothing result.
                If ss = "Y" Then
                    SQLString = SQLString & "         AND INSPROCREQmst.INC_MHCODE=? "
                    amCommand.Parameters.AddWithValue("@hocode", HttpContext.Current.Session("HoCode").ToString.Trim)
                    SQLString = SQLString & "         AND schemeop.SCC_MHCODE=INSPROCREQmst.INC_MHCODE "
                End If

                ' A Nothing flag also compares equal to "" here, so it gets the pending-only
                ' filter. Null marks count as 'N' through NVL.
                If flag = "" Then
                    SQLString = SQLString & "         AND NVL (INS_MARK, 'N') = 'N' "
                ElseIf flag <> "ALL" And flag <> "View" Then
                    ' Builds one "?" per listed mark. Example: flag "Y,R" adds @mark1 = "Y" and
                    ' @mark2 = "R", and appends "in( ?,?)".
                    Dim markPlaceholders As New List(Of String)
                    For Each markValue As String In flag.Split(","c)
                        markPlaceholders.Add("?")
                        ' The numbered name only keeps parameter names distinct; the value's
                        ' position in the list is what binds it to its marker.
                        amCommand.Parameters.AddWithValue("@mark" & markPlaceholders.Count, markValue)
                    Next
                    SQLString = SQLString & " and nvl(ins_mark,'N') in( " & String.Join(",", markPlaceholders) & ")"
                End If
                SQLString = SQLString & "ORDER BY INS_DATE DESC "
            Else
                ' Inpatient query: same core columns as the outpatient branch, plus request header
                ' fields such as IP_NO, OU_CODE, DO_CODE, PT_NO, BD_CODE and INS_SLNO.
                SQLString = "  SELECT INSPROCREQDETL.INC_SLNO,(SELECT PCC_DESC from PROCATEGORY where pc_code= PROGROUP.PC_CODE) PCC_DESC , PRODESCRIPTION.PDC_DESC ,PRODESCRIPTION.CPT_CODE,PRODESCRIPTION.PDC_DESC , "
                SQLString = SQLString & "         PRODESCRIPTION.PDC_ALIAS,progroup.pc_code pc_code, ROW_NUMBER() OVER (ORDER BY lb_code) SiNo,"
                SQLString = SQLString & "         INSPROCREQDETL.PD_CODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PP_CODE PP_CODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PRN_QTY PRN_QTY, "
                SQLString = SQLString & "         INS_MARK, "
                SQLString = SQLString & "         DECODE(INS_MARK,'Y','Approved','R','Rejected','N','Pending') Status, "
                SQLString = SQLString & "         INSPROCREQDETL.MARK_USCODE MARK_USCODE, "
                SQLString = SQLString & "         INSPROCREQDETL.PR_SLNO PR_SLNO, "
                ' The inpatient rate is aliased SCN_OPRATE, so both branches expose the rate under
                ' one column name.
                SQLString = SQLString & "         NVL (SCN_IPRATE,0) SCN_OPRATE , "
                SQLString = SQLString & "         NVL(SCN_DISCOUNTPER,0) SCN_DISCOUNTPER,NVL (SCN_IPRATE * INSPROCREQDETL.PRN_QTY, 0) - (NVL (( NVL (SCN_IPRATE * INSPROCREQDETL.PRN_QTY, 0)) * SCN_DISCOUNTPER, 0)/100) NetAmnt, "
                SQLString = SQLString & "         INSPROCREQmst.IP_NO, "
                SQLString = SQLString & "         INSPROCREQmst.OU_CODE, "
                SQLString = SQLString & "         INSPROCREQmst.DO_CODE, "
                SQLString = SQLString & "         INSPROCREQmst.PT_NO, "
                SQLString = SQLString & "         INSPROCREQDETL.LB_CODE, "
                SQLString = SQLString & "         INSPROCREQmst.INS_PRIORITY, "
                SQLString = SQLString & "         INSPROCREQmst.BD_CODE, "
                SQLString = SQLString & "         INSPROCREQmst.INS_SLNO, "
                ' Same extra approval columns as the outpatient branch, under the same flag
                ' values.
                If flag = "View" Or flag = "Y,N,R" Then
                    SQLString = SQLString & "        PATPROCDREQDET.INS_APPROVALCODE INS_APPROVALCODE,PATPROCDREQDET.REMARKS INS_REMARKS,  TO_CHAR (PATPROCDREQDET.ins_APPDATE, 'dd/mm/yyyy') INS_APPDATE, TO_CHAR (PATPROCDREQDET.PRD_APPEXPDATE, 'dd/mm/yyyy') PRD_APPEXPDATE, " 'for getting modified details in preauth criteria grid
                End If

                SQLString = SQLString & "           PATPROCDREQDET.INS_APPROVALCODE  approvalcode, "
                If _Eauthflag = "Y" Then
                    SQLString = SQLString & "         INSPROCREQDETL.INC_DENIALCODE remarks,  "
                Else
                    SQLString = SQLString & "         INSPROCREQDETL.remarks,  "
                End If

                SQLString = SQLString & "         INSPROCREQDETL.INC_FILEPATH,  "
                SQLString = SQLString & "    DECODE(PATPROCDREQDET.PAC_REJECT,'',TO_CHAR (patprocdreqdet.PRD_APPEXPDATE, 'dd/mm/yyyy')) INS_EXPDATE,"
                SQLString = SQLString & "          TO_CHAR (patprocdreqdet.INS_APPDATE, 'dd/mm/yyyy') INS_APPDATE,   "
                SQLString = SQLString & "    patprocdreqdet.remarks procremarks "
                SQLString = SQLString & "    FROM INSPROCREQmst, "
                SQLString = SQLString & "         INSPROCREQDETL, "
                SQLString = SQLString & "         PRODESCRIPTION, "
                SQLString = SQLString & "         PROGROUP, "
                SQLString = SQLString & "         IPADMISS, "
                SQLString = SQLString & "         SCHEMEIP, "
                SQLString = SQLString & "         BED, "
                SQLString = SQLString & "         ROOMTYPE "
                SQLString = SQLString & "         ,PATPROCDREQdet "
                SQLString = SQLString & "   WHERE     INSPROCREQmst.inc_slno = INSPROCREQDETL.inc_slno "
                SQLString = SQLString & "         AND INSPROCREQDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
                SQLString = SQLString & "         AND PRODESCRIPTION.PG_CODE = PROGROUP.PG_CODE "
                ' The rate lookup follows admission to bed to room type to scheme. The rate
                ' therefore depends on the scheme, the room category of the admitted bed and the
                ' procedure code. An admission without a matching bed or room-type scheme row
                ' drops the line.
                SQLString = SQLString & "         AND INSPROCREQmst.IP_NO = IPADMISS.IP_NO "
                SQLString = SQLString & "         AND IPADMISS.BD_CODE = BED.BD_CODE "
                SQLString = SQLString & "         AND BED.RT_CODE = ROOMTYPE.RT_CODE "
                SQLString = SQLString & "         AND IPADMISS.SC_CODE = SCHEMEIP.SC_CODE "
                SQLString = SQLString & "         AND ROOMTYPE.RC_CODE = SCHEMEIP.RC_CODE "
                SQLString = SQLString & "         AND INSPROCREQDETL.PD_CODE = SCHEMEIP.PD_CODE "
                ' Bound immediately so it keeps the first "?" position in this branch, as in the
                ' outpatient branch.
                SQLString = SQLString & "         AND INSPROCREQmst.INC_SLNO = ? "
                amCommand.Parameters.AddWithValue("@slno", If(ProcSlNo, String.Empty))
                SQLString = SQLString & "         AND insprocreqdetl.pr_slno=PATPROCDREQdet.Pr_slno(+) "
                SQLString = SQLString & "         AND insprocreqdetl.pd_code =patprocdreqdet.pd_code(+) "
                SQLString = SQLString & "         AND insprocreqdetl.prn_itemslno = patprocdreqdet.prn_itemslno(+) "
                ' Same central-hospital scoping as the outpatient branch, applied to the inpatient
                ' scheme table.
                If ss = "Y" Then
                    SQLString = SQLString & "         AND INSPROCREQmst.INC_MHCODE=? "
                    amCommand.Parameters.AddWithValue("@hocode", HttpContext.Current.Session("HoCode").ToString.Trim)
                    SQLString = SQLString & "         AND SCHEMEIP.SCC_MHCODE=INSPROCREQmst.INC_MHCODE "
                End If

                ' Identical mark filtering to the outpatient branch; both branches must stay in
                ' step so callers see the same filter behaviour.
                If flag = "" Then
                    SQLString = SQLString & "         AND NVL (INS_MARK, 'N') = 'N' "
                ElseIf flag <> "ALL" And flag <> "View" Then
                    Dim markPlaceholders As New List(Of String)
                    For Each markValue As String In flag.Split(","c)
                        markPlaceholders.Add("?")
                        amCommand.Parameters.AddWithValue("@mark" & markPlaceholders.Count, markValue)
                    Next
                    SQLString = SQLString & " and nvl(ins_mark,'N') in( " & String.Join(",", markPlaceholders) & ")"
                End If
                SQLString = SQLString & "ORDER BY INS_DATE DESC  "
            End If

            ' Set only after all fragments are appended; the parameter count must equal the number
            ' of "?" markers in the final text.
            amCommand.CommandText = SQLString
            Using dataReader As OleDbDataReader = amCommand.ExecuteReader()
                ' DataTable.Load creates columns from the reader's schema, so the column set
                ' follows the branch and flag that were taken.
                dtResult.Load(dataReader)
            End Using
            ' Return
            Return dtResult

        Catch ex As Exception
            ' Logs the class name, method name, message and request URL, then returns Nothing.
            ' This call also reads HttpContext.Current.
            oCoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The Finally block runs after Return as well, so the command and connection are
            ' disposed on every path.
            amCommand.Dispose()
            amConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the header of one request joined to patient, policy, insurer, TPA, doctor, scheme,
    ''' outlet, bed and salutation. It adds one row per attached file from INS_FILEDETL, so a
    ''' request with three files yields three rows that share the same header values. _Flag "Y" adds
    ''' a BMC_SLNO column.
    ''' </summary>
    Public Function GetInsuranceDetailsByProcedureId(ByVal ProcSlNo As String, Optional ByVal _Flag As String = "", Optional ByVal tpa As String = "") As DataTable

        Dim amCommand As New OleDbCommand
        Dim amConnection As New OleDbConnection
        Dim oCoreAppSettings As New AppSettings
        Dim SQLString As String = String.Empty
        Dim dtResult As New DataTable
        Try

            ' Open the connection
            amConnection.ConnectionString = oCoreAppSettings.GetConnectionString()
            amConnection.Open()
            amCommand.Connection = amConnection
            Dim ss As Object = HttpContext.Current.Session("CentralHospital")
            ' SQLString starts empty, so appending from the first line is equivalent to assigning.
            SQLString = SQLString & "SELECT TO_CHAR (IPM.INS_DATE, 'dd/mm/yyyy') INS_DATE, "
            SQLString = SQLString & "       IPM.INS_PRIORITY, "
            SQLString = SQLString & "       IPM.PT_NO, "
            SQLString = SQLString & "       PINS.IN_CODE, "
            SQLString = SQLString & "       PINS.INS_POLICYNO, "
            ' A null IP_NO becomes '0' and is labelled 'OP'; any admission number gives 'IP'.
            SQLString = SQLString & "         DECODE (NVL (IPM.IP_NO, '0'), '0', 'OP', 'IP') ipop, "
            SQLString = SQLString & "       PINS.POC_TYPE, "
            SQLString = SQLString & "       PINS.TPA_ID, "
            SQLString = SQLString & "       IM.INC_DESC, "
            SQLString = SQLString & "       TPA.TPA_NAME, "
            SQLString = SQLString & "       PM.POC_NAME, "
            SQLString = SQLString & "       PAT.PTC_PTNAME, "
            ' Builds a display name from the salutation alias with dots removed, then applies
            ' initcap. Example: alias "Mr." and name "ABC DEF" give "Mr. Abc Def".
            SQLString = SQLString & " initcap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || PAT.PTC_PTNAME) PatientName ,"
            SQLString = SQLString & "       PAT.PTC_SEX, "
            SQLString = SQLString & "       PAT.PTN_DAYAGE, "
            SQLString = SQLString & "       PAT.PTN_MONTHAGE, "
            SQLString = SQLString & "       PAT.PTN_YEARAGE, "
            SQLString = SQLString & "       DM.DOC_NAME, "
            SQLString = SQLString & "       SCM.SCC_DESC ,"
            SQLString = SQLString & "       OM.OUC_DESC ,"
            SQLString = SQLString & "       IPM.INC_CLOSE ,"
            SQLString = SQLString & "       PINS.TP_CODE ,F.IDC_STATUS,"
            SQLString = SQLString & "       BED.BDC_NO"
            ' The F.* columns come from the outer-joined file detail and are null when the request
            ' has no file rows.
            SQLString = SQLString & " ,'' sfilepath,INC_VSCSLNO vscslno ,IPM.VSC_SLNO,DM.DO_CODE,IPM.IP_NO,F.IDC_FILEPATH apprfilepath,F.IQC_SLNO,F.IDN_SEQUENCE,F.IDN_QUERYSEQUENCE "
            If _Flag = "Y" Then
                ' Scalar subquery over the request's lines. If the lines link to more than one
                ' distinct BMC_SLNO, the database raises a single-row subquery error, and the
                ' Catch returns Nothing.
                SQLString = SQLString & ",(SELECT distinct BMC_SLNO FROM PATPROCDREQMST,INSPROCREQDETL WHERE PATPROCDREQMST.PR_SLNO=INSPROCREQDETL.PR_SLNO  AND INSPROCREQDETL.INC_SLNO=IPM.INC_SLNO)BMC_SLNO "
            End If
            SQLString = SQLString & "  FROM INSPROCREQmst IPM, "
            SQLString = SQLString & "       Patinsurance PINS, "
            SQLString = SQLString & "       insurancemaster IM, "
            SQLString = SQLString & "       Tpamaster TPA, "
            SQLString = SQLString & "       policymaster PM, "
            SQLString = SQLString & "       patient PAT, "
            SQLString = SQLString & "       Doctor DM, "
            SQLString = SQLString & "       SCHEMEMAST SCM ,"
            SQLString = SQLString & "       OUTLET OM ,"
            SQLString = SQLString & "       BED,"
            SQLString = SQLString & "       SALUTATION,"
            SQLString = SQLString & " INS_FILEDETL F "
            SQLString = SQLString & " WHERE     IPM.INS_SLNO = PINS.INS_SLNO "
            SQLString = SQLString & "       AND IPM.DO_CODE = DM.DO_CODE "
            SQLString = SQLString & "       AND SALUTATION.SA_CODE = PAT.SA_CODE "
            ' Outlet, bed, TPA and scheme are outer joins and may be absent. Doctor, patient,
            ' salutation, insurer and policy are inner joins, so a request missing any of these
            ' returns no rows.
            SQLString = SQLString & "        AND OM.OU_CODE (+)  =IPM.OU_CODE "
            SQLString = SQLString & "        AND BED.BD_CODE (+) =IPM.BD_CODE  "
            SQLString = SQLString & "       AND IM.IN_CODE = PINS.IN_CODE "
            SQLString = SQLString & "       AND TPA.TP_CODE(+) = PINS.TP_CODE "
            SQLString = SQLString & "       AND PM.PO_CODE = PINS.PO_CODE "
            SQLString = SQLString & "       AND PAT.PT_NO = IPM.PT_NO "
            SQLString = SQLString & "       AND SCM.SC_CODE (+)= PM.SC_CODE "

            ' Outer join on the request number: no file rows still gives one row, and several file
            ' rows multiply the result.
            SQLString = SQLString & " AND F.IQC_SLNO(+)=IPM.INC_SLNO "
            SQLString = SQLString & "         AND IPM.INC_SLNO = ? "
            amCommand.Parameters.AddWithValue("@slno", If(ProcSlNo, String.Empty))
            ' Unlike GetProcedureDetails_pro, the hospital filter is applied on every call, not
            ' only for a central hospital.
            SQLString = SQLString & " AND IPM.INC_MHCODE=? "
            amCommand.Parameters.AddWithValue("@hocode", HttpContext.Current.Session("HoCode").ToString.Trim)
            ' A missing "Multi" app setting is treated as "N".
            Dim Multi As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(Multi) Then
                Multi = "N"
            End If
            ' Only when the session is a central hospital and Multi is "Y" is the policy limited
            ' to the session hospital. In that case it may match the patient insurance by insurer
            ' or by TPA; otherwise the policy must match by insurer.
            If (ss = "Y" And Multi = "Y") Then

                SQLString = SQLString & " AND PM.MH_CODE=? "
                ' The same HoCode value is bound again because each "?" needs its own positional
                ' parameter.
                amCommand.Parameters.AddWithValue("@mhcode", HttpContext.Current.Session("HoCode").ToString.Trim)
                SQLString = SQLString & "      AND (PM.IN_CODE = PINS.IN_CODE or PM.TP_CODE = PINS.TP_CODE) "
            Else
                SQLString = SQLString & "       AND PM.IN_CODE = PINS.IN_CODE "
            End If
            ' Orders the per-file rows by their sequence number; the header columns repeat on each
            ' row.
            SQLString = SQLString & "order by F.IDN_SEQUENCE "
            amCommand.CommandText = SQLString
            Using dataReader As OleDbDataReader = amCommand.ExecuteReader()
                dtResult.Load(dataReader)
            End Using
            ' Return
            Return dtResult

        Catch ex As Exception
            ' Same logging and Nothing result as the other functions.
            oCoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            amCommand.Dispose()
            amConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the patient document file names tied to one request. Documents are matched by
    ''' patient number and either the visit number (ipop "OP") or the admission number (any other
    ''' ipop value). The request must belong to the session hospital.
    ''' </summary>
    Public Function GetInsuranceClaimfiles(ByVal slno As String, ByVal pt_no As String, ByVal visit_slno As String, ByVal ipop As String) As DataTable
        Dim amCommand As New OleDbCommand
        Dim amConnection As New OleDbConnection
        Dim oCoreAppSettings As New AppSettings
        Dim SQLString As String = String.Empty
        Dim dtResult As New DataTable
        Try
            ' Open the connection
            amConnection.ConnectionString = oCoreAppSettings.GetConnectionString()
            amConnection.Open()
            amCommand.Connection = amConnection
            SQLString = ""
            ' The two tables are listed without a direct join; the OR condition further down is
            ' what links a document to the request.
            SQLString = SQLString & " Select patdocumentdetl.PTC_FILENAME sfilepath,INSPROCREQMST.INC_SLNO,patdocumentdetl.pdn_slno pdnslno"
            SQLString = SQLString & "  FROM patdocumentdetl,"
            SQLString = SQLString & "    INSPROCREQMST "
            SQLString = SQLString & " WHERE patdocumentdetl.PT_NO  =?"
            amCommand.Parameters.AddWithValue("@ptno", If(pt_no, String.Empty))
            ' Both branches append exactly one "?", so the single parameter added after this If
            ' fills it in either case.
            If ipop = "OP" Then
                SQLString = SQLString & " AND patdocumentdetl.VSC_SLNO =?"
            Else
                SQLString = SQLString & " AND patdocumentdetl.IP_NO =?"
            End If
            ' visit_slno holds a visit number for "OP" and an admission number otherwise, matching
            ' the column chosen above.
            amCommand.Parameters.AddWithValue("@visitslno", If(visit_slno, String.Empty))
            SQLString = SQLString & " AND INSPROCREQMST.INC_SLNO =?"
            amCommand.Parameters.AddWithValue("@slno", If(slno, String.Empty))
            ' A document qualifies if it shares either the request's visit number or its admission
            ' number with the request.
            SQLString = SQLString & " AND (INSPROCREQMST.INC_VSCSLNO=patdocumentdetl.VSC_SLNO or INSPROCREQMST.IP_NO=patdocumentdetl.IP_NO) "
            SQLString = SQLString & " AND INSPROCREQMST.INC_MHCODE=? "
            ' Bound last to match the last "?"; a missing HoCode session value throws here and the
            ' Catch returns Nothing.
            amCommand.Parameters.AddWithValue("@hocode", HttpContext.Current.Session("HoCode").ToString.Trim)
            amCommand.CommandText = SQLString
            Using dataReader As OleDbDataReader = amCommand.ExecuteReader()
                dtResult.Load(dataReader)
            End Using
            Return dtResult
        Catch ex As Exception
            ' Logs with the request URL and returns Nothing; the Finally block still disposes the
            ' command and connection.
            oCoreAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            amCommand.Dispose()
            amConnection.Dispose()
        End Try
    End Function
#End Region

End Class
