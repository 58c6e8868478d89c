' Three data-access functions run Oracle queries over OleDb for requisitions and department
' consumption, and each returns the rows as a DataTable. Each call opens its own connection from
' AppSettings, binds positional "?" parameters in the same order as their placeholders in the SQL,
' and loads the result through a data reader. On any exception the error and request URL are
' logged through AppSettings.SaveTextToFile and Nothing is returned, so callers must check for
' Nothing. The Finally block disposes the command and connection on both paths.
Imports System
Imports Cylaza.Sysatro.CAS.Core.Data
Imports System.Data
Imports System.Data.OleDb
Imports System.Runtime.Serialization.Formatters.Binary
Imports System.IO
Imports System.Web
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class IndentDAL
    ''' <summary>
    ''' Returns the items of one requisition that the department has approved and that are waiting
    ''' for general approval, with stock on hand and approval flags. It only returns items whose
    ''' INTENTAUTH status is N, A or P, with a null status counted as N. A srcreqto of "S" reads
    ''' stock from the store identified by St_Code. Any other value treats St_Code as a pharmacy
    ''' code and reads stock from that pharmacy's outlet.
    ''' </summary>
    Public Function GenApprovalItemCheck(ByVal SrcSlno As String, ByVal St_Code As String, ByVal MhCode As String, ByVal srcreqto As String, ByVal Outlet_Code As String) As DataTable
        Dim appSettingObj As New AppSettings()
        Dim Condition As String
        Dim dt As New DataTable
        Dim Command As New System.Data.OleDb.OleDbCommand
        Dim Connection As New OleDb.OleDbConnection()
        Dim ds As DataTable
        Dim sSql As String = ""

        Try
            Connection.ConnectionString = appSettingObj.GetConnectionString()
            Connection.Open()
            Command.Connection = Connection
            If GetHospitalSettings().CentralHospital Then
                Condition += " and"
                Condition += "  Strmeddetl.SDC_MHCODE=?"
            Else
                Condition = ""
            End If
            ' Store branch: the store stock table and the outlet stock table are both outer-joined
            ' with (+), so an item with no stock row still appears, with a null ITN_QOH.
            If srcreqto = "S" Then
                ' Each Approved/Pending/Rejected/Deffered column is the string 'True' or 'False'
                ' taken from Srd_Genauth, with null read as 'N'. For example, a 'P' gives
                ' Pending='True' and the other three 'False', and a null gives all four 'False'.
                ' The GROUP BY has no aggregates, so it collapses identical rows, such as those
                ' from several INTENTAUTH rows for one requisition. ROW_NUMBER is applied after
                ' the grouping, so SRLNO counts the collapsed rows alphabetically by item.
                sSql = " SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) SRLNO,MEDDESC.ITC_ALIAS, INTENTAUTH.SRC_SLNO,STRMEDDETL.SR_NO,MEDCATEGORY.MCC_DESC,STRMEDDETL.IT_CODE,MEDDESC.ITC_DESC, STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,decode(STRMEDDETL.SRD_DEPAUTH,'D','Department')as department,STRMEDDETL.SRN_REMARK ," & _
                    " pstmeddetl.ITN_QOH, uom.UNC_ALIAS, Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'Y','True','False') Approved, " & _
                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'P','True','False') Pending, " & _
                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'R','True','False') Rejected, " & _
                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'D','True','False') Deffered , " & _
                    " STRMEDDETL.SRD_GENAUTH , " & _
                    " STRMEDMAST.SRC_CANCEL, nvl (ITC_ASSESTITEM,'N') ITC_ASSESTITEM  " & _
                    " FROM INTENTAUTH, STRMEDDETL, MEDDESC, MEDCATEGORY, PHAMEDDETL, pstmeddetl, uom  , strmedmast " & _
                    " WHERE STRMEDDETL.SRC_SLNO=? and Nvl(STRMEDDETL.Srd_Depauth,'N') = 'Y'  " & _
                    " and pstmeddetl.ST_CODE(+)=?" & _
                    " AND PHAMEDDETL.OU_CODE(+)= ?" & _
                    " and uom.UN_CODE=meddesc.UN_CODE" & _
                    " and INTENTAUTH.SRC_SLNO=STRMEDDETL.SRC_SLNO" & _
                    " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE" & _
                    " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE" & _
                    " and STRMEDDETL.IT_CODE=pstmeddetl.IT_CODE(+)" & _
                    " AND STRMEDDETL.IT_CODE=PHAMEDDETL.IT_CODE(+) and nvl(INTENTAUTH.IAC_STATUS,'N') In ('N','A','P') " + Condition + _
                    "     AND STRMEDMAST.SRC_SLNO = strmeddetl.src_slno Group By nvl (ITC_ASSESTITEM,'N') , STRMEDDETL.Srn_order,MEDDESC.ITC_ALIAS, INTENTAUTH.SRC_SLNO,STRMEDDETL.SR_NO,MEDCATEGORY.MCC_DESC,STRMEDDETL.IT_CODE,MEDDESC.ITC_DESC," & _
                    " STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRD_DEPAUTH, pstmeddetl.ITN_QOH, uom.UNC_ALIAS,STRMEDDETL.Srd_Genauth ,STRMEDDETL.SRN_REMARK  ,STRMEDDETL.SRD_GENAUTH,STRMEDMAST.SRC_CANCEL" & _
                    " order by  MEDDESC.ITC_DESC"
                ' Bind order matters because OleDb ignores the names and matches parameters by
                ' position: requisition number, store code, then outlet code. A Nothing argument
                ' is sent as an empty string.
                Command.Parameters.AddWithValue("?", If(SrcSlno, ""))
                Command.Parameters.AddWithValue("?", If(St_Code, ""))
                Command.Parameters.AddWithValue("?", If(Outlet_Code, ""))
            Else
                ' Pharmacy branch: the pharmacy code selects the pharmacy row, and its outlet code
                ' links to the outlet stock table. Rows are sorted by the requisition's own
                ' Srn_order, while SRLNO is still numbered by item description.
                sSql = "SELECT ROW_NUMBER( ) OVER (PARTITION BY 1 ORDER BY MEDDESC.ITC_DESC) SRLNO,MEDDESC.ITC_ALIAS, INTENTAUTH.SRC_SLNO,STRMEDDETL.SR_NO,MEDCATEGORY.MCC_DESC,STRMEDDETL.IT_CODE,MEDDESC.ITC_DESC, STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,decode(STRMEDDETL.SRD_DEPAUTH,'D','Department')as department,STRMEDDETL.SRN_REMARK ," & _
                                    " PHAMEDDETL.ITN_QOH, uom.UNC_ALIAS, Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'Y','True','False') Approved, " & _
                                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'P','True','False') Pending, " & _
                                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'R','True','False') Rejected, " & _
                                    " Decode(Nvl(STRMEDDETL.Srd_Genauth,'N'),'D','True','False') Deffered   , " & _
                                    " STRMEDDETL.SRD_GENAUTH ,STRMEDMAST.SRC_CANCEL , nvl (ITC_ASSESTITEM,'N') ITC_ASSESTITEM   " & _
                                    " FROM INTENTAUTH, STRMEDDETL, MEDDESC, MEDCATEGORY, PHAMEDDETL, pharmacy, uom ,strmedmast  " & _
                                    " WHERE STRMEDDETL.SRC_SLNO=? and STRMEDDETL.SRD_DEPAUTH='Y'  " & _
                                    " AND pharmacy.ph_code = ?" & _
                                    " AND pharmacy.ou_code = PHAMEDDETL.ou_code " & _
                                    " and uom.UN_CODE=meddesc.UN_CODE " & _
                                    " and INTENTAUTH.SRC_SLNO=STRMEDDETL.SRC_SLNO " & _
                                    " and STRMEDDETL.IT_CODE= MEDDESC.IT_CODE " & _
                                    " AND MEDDESC.MC_CODE=MEDCATEGORY.MC_CODE " & _
                                    " AND STRMEDDETL.IT_CODE=PHAMEDDETL.IT_CODE(+) and nvl(INTENTAUTH.IAC_STATUS,'N') In ('N','A','P') " + Condition + _
                                    " AND STRMEDMAST.SRC_SLNO = strmeddetl.src_slno Group " & _
                                    " By  nvl(ITC_ASSESTITEM,'N'), STRMEDDETL.Srn_order,MEDDESC.ITC_ALIAS, INTENTAUTH.SRC_SLNO,STRMEDDETL.SR_NO,MEDCATEGORY.MCC_DESC,STRMEDDETL.IT_CODE,MEDDESC.ITC_DESC," & _
                                    " STRMEDDETL.SRN_QOH,STRMEDDETL.SRN_QTY,STRMEDDETL.SRD_DEPAUTH, PHAMEDDETL.ITN_QOH, uom.UNC_ALIAS,STRMEDDETL.SRN_REMARK ,  STRMEDDETL.SRD_GENAUTH," & _
                                    "    STRMEDMAST.SRC_CANCEL " & _
                                    " order by  STRMEDDETL.Srn_order"
                ' Only two placeholders are bound here: requisition number, then St_Code used as
                ' the pharmacy code.
                Command.Parameters.AddWithValue("?", If(SrcSlno, ""))
                Command.Parameters.AddWithValue("?", If(St_Code, ""))
            End If
            ' Condition is non-empty only in the central-hospital case, so this keeps the
            ' parameter count equal to the placeholder count.
            If Condition <> "" Then
                Command.Parameters.AddWithValue("?", If(MhCode, ""))
            End If

            Command.CommandText = sSql
            Using drDataReader As OleDbDataReader = Command.ExecuteReader()
                dt.Load(drDataReader)
            End Using

            Return dt
        Catch ex As Exception
            appSettingObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            Command.Dispose()
            Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up the patient number and name-cased patient name for one department consumption
    ''' record by its serial number.
    ''' </summary>
    Public Function GetConsumpMastDetails(ByVal slno As String) As DataTable

        Dim appSettingObj As New AppSettings()
        Dim connection As New OleDb.OleDbConnection()
        Dim command As New System.Data.OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim Condition As String = ""
        Dim dt As New DataTable
        Try
            connection.ConnectionString = appSettingObj.GetConnectionString()
            connection.Open()
            ' sClinicalUser is a class-level field that is refreshed from AppSettings on each call
            ' before the query runs.
            sClinicalUser = appSettingObj.GetClinicalUser()
            command.Connection = connection

            sSql += "SELECT patient.pt_no, INITCAP (patient.ptc_ptname) ptc_ptname "
            sSql += "  FROM patient, DEPTCONSUMPTIONmast "
            sSql += " WHERE patient.pt_no = DEPTCONSUMPTIONmast.pt_no "
            sSql += "       AND DEPTCONSUMPTIONmast.dec_slno = ? "
            ' The serial number is trimmed before binding, so stray spaces from a form field still
            ' match. A Nothing slno throws here, and the Catch block then returns Nothing.
            command.Parameters.AddWithValue("?", slno.Trim)

            command.CommandText = sSql
            Using drDataReader As OleDbDataReader = command.ExecuteReader()
                dt.Load(drDataReader)
            End Using
            ' Close is called explicitly on the success path. The Finally block still disposes the
            ' connection in every case.
            connection.Close()
            Return dt
        Catch ex As Exception
            appSettingObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a requisition status report between Fdate and Tdate. Type "S" covers requests to
    ''' stores, "P" covers requests to pharmacies, and "" combines both with UNION ALL. The other
    ''' optional filters (item, document number, outlet, hospital code) each add a clause and a
    ''' parameter only when supplied. The outlet argument is either "ALL" or a single outlet code.
    ''' </summary>
    Public Function GetRequisitionStatus(ByVal Fdate As Date, ByVal Tdate As Date, Optional ByVal It_code As String = "", Optional ByVal Type As String = "", Optional ByVal docno As String = "", Optional ByVal outlet As String = "", Optional ByVal ot_mhcode As String = "") As DataTable

        Dim appSettingObj As New AppSettings()
        Dim connection As New OleDb.OleDbConnection()
        Dim command As New System.Data.OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim scondition As String = ""
        Dim centralhos As Boolean
        Try
            connection.ConnectionString = appSettingObj.GetConnectionString()
            connection.Open()
            sClinicalUser = appSettingObj.GetClinicalUser()
            command.Connection = connection

            ' The central-hospital setting decides whether the clinic columns come from
            ' MULTIHOSPITAL per requisition or from the single HOSPITAL row.
            centralhos = GetHospitalSettings().CentralHospital

            If Type = "S" Or Type = "" Then
                ' ROW_NUMBER with a constant partition numbers each half of the report from 1 by
                ' request date. With Type "", the store rows and pharmacy rows are therefore
                ' numbered separately.
                scondition += "  select   row_number() over(partition by 1 order by B.Srd_Date )  slno ,  "
                scondition += "   A.Sr_No  docno , "
                scondition += "        to_char( B.Srd_Date,'dd/mm/yyyy ' )docdate, "
                scondition += "         INITCAP (C.Ouc_Desc) outlet, "
                scondition += "         round( A.Srn_Qty ,2 ) reqqty, "
                scondition += "      round(A.Srn_Supqty , 2)supqty , "
                scondition += "         INITCAP (ITC_DESC)  item,to_char(A.Srd_Depapprdate,'dd/mm/yyyy hh:mi:ss AM') Srd_Depapprdate ,to_char(A.Srd_Genapprdate,'dd/mm/yyyy hh:mi:ss AM') Srd_Genapprdate , "
                ' Department status maps N to Requested, Y to Approved, P to Pending and R to
                ' Rejected, with null read as N. Any other code falls through every DECODE and
                ' gives null.
                scondition += "         DECODE ( "
                scondition += "            NVL (A.Srd_Depauth, 'N'), "
                scondition += "            'N', 'Requested', "
                scondition += "            DECODE ( "
                scondition += "               NVL (A.Srd_Depauth, 'N'), "
                scondition += "               'Y', 'Approved', "
                scondition += "               DECODE (NVL (A.Srd_Depauth, 'N'), "
                scondition += "                       'P', 'Pending', "
                scondition += "                       DECODE (NVL (A.Srd_Depauth, 'N'), 'R', 'Rejected')))) "
                scondition += "            deptapproval, "
                ' When the department rejected a line, genapproval is always null, because the
                ' inner DECODE has no default. Otherwise Y reads Sanctioned and the other codes
                ' read as in deptapproval.
                scondition += "( "
                scondition += "  CASE "
                scondition += "  WHEN A.Srd_Depauth='R' THEN "
                scondition += "    ( DECODE ( NVL (A.Srd_Genauth, 'N'), 'N','') ) "
                scondition += "  ELSE "
                scondition += "    ( DECODE ( NVL (A.Srd_Genauth, 'N'), 'N', 'Requested', DECODE ( NVL (A.Srd_Genauth, 'N'), 'Y', 'Sanctioned', DECODE (NVL (A.Srd_Genauth, 'N'), 'P', 'Pending', DECODE (NVL (A.Srd_Genauth, 'N'), 'R', 'Rejected')))) ) "
                scondition += "  END )genapproval,"
                scondition += "         INITCAP (Src_Request) Requested, "
                ' Store rows count as Issued when the recorded supplied quantity is non-zero. For
                ' example, Srn_Supqty 0 or null gives 'Not Issued'.
                scondition += "         DECODE (NVL (A.SRN_SUPQTY, 0), 0, 'Not Issued', 'Issued') issuestatus,  "
                ' STPH shows the pharmacy name for requests to a pharmacy and the store
                ' description for requests to a store.
                scondition += "         (CASE WHEN  SRC_REQTO='P' Then          "
                scondition += "          (SELECT INITCAP(PHC_NAME)  TYPE  FROM PHARMACY WHERE PH_CODE=B.SRC_PHACODE ) "
                scondition += "          when SRC_REQTO='S' Then "
                scondition += "          (SELECT INITCAP(PSC_DESC)  TYPE  FROM PSTPARAM WHERE ST_CODE=B.ST_CODE ) "
                scondition += "            END)     STPH ,   "
                ' Every branch must produce the same column list in the same order, because the
                ' two halves are joined with UNION ALL when Type is "".
                If centralhos Then
                    scondition += "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinic, "
                    scondition += "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinic, "
                    scondition += "  (SELECT MHC_ALIAS FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinicAlias, "
                    scondition += "  (SELECT MHC_ALIAS FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinicAlias "
                Else
                    ' These scalar subqueries read HOSPITAL without a filter, so they need that
                    ' table to hold exactly one row.
                    scondition += " (SELECT HOC_NAME FROM HOSPITAL) ToClinic, "
                    scondition += " (SELECT HOC_NAME FROM HOSPITAL) FromClinic, "
                    scondition += " (SELECT HOC_ALIAS FROM HOSPITAL) ToClinicAlias, "
                    scondition += " (SELECT HOC_ALIAS FROM HOSPITAL) FromClinicAlias "
                End If
                scondition += " ,INITCAP (B.SRC_REMARKS) Remarks "
                scondition += "    FROM Strmeddetl A, "
                scondition += "         Strmedmast B, "
                scondition += "         Outlet C, "
                scondition += "         Meddesc E "
                scondition += "   WHERE     B.Src_Slno = A.Src_Slno "
                scondition += "         AND B.Ou_Code = C.Ou_Code "
                scondition += "         AND NVL (B.Src_Cancel, 'N') = 'N' "
                scondition += "         AND NVL (A.Src_Cancel, 'N') = 'N' "
                scondition += "         AND A.IT_CODE = E.IT_CODE "
                ' The range covers whole days: from 00:00:00 on Fdate through 23:59:59 on Tdate,
                ' with both dates formatted day-first in the invariant culture to match the
                ' To_Date mask.
                scondition += "         AND B.Srd_Date >= "
                scondition += "                To_Date('" & Fdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
                scondition += "         AND B.Srd_Date <= "
                scondition += "                To_Date('" & Tdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
                ' Restricts rows to outlets assigned to the session's user for the IT module, with
                ' a null module read as 'IT'. The user code comes from Session("UserCode"), so
                ' this requires a live web request.
                scondition = scondition & "         AND B.OU_CODE IN (SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & HttpContext.Current.Session("UserCode") & "' AND NVL(OUC_CMODULE,'IT')='IT' ) "
                ' Placeholders are bound in the order they are appended: hospital code, item,
                ' document number, then outlet. The store branch's order differs from the pharmacy
                ' branch's, and each branch binds in its own SQL order.
                If GetHospitalSettings().CentralHospital Then
                    If ot_mhcode.Trim.Length > 0 Then
                        scondition += "         AND B.SRC_MHCODE = ? "
                        command.Parameters.AddWithValue("?", ot_mhcode)
                    End If
                End If
                If It_code <> "" Then
                    scondition += " and A.it_code  = ? "
                    command.Parameters.AddWithValue("?", It_code)
                End If
                scondition += " and B.SRC_REQTO  = 'S' AND B.SRC_REQSTCODE IS NULL "
                If docno.Trim <> "" Then
                    ' Matches on the last six characters of the document number. For example,
                    ' docno "000123" finds a requisition whose SR_NO ends in 000123.
                    scondition += " and SUBSTR(A.SR_NO,-6)  = ? "
                    command.Parameters.AddWithValue("?", docno)
                End If
                ' "ALL" repeats the assigned-outlet check on the outlet table. Any other value is
                ' bound as one code inside IN (?), so only a single outlet can be chosen this way.
                If outlet = "ALL" Then
                    scondition = scondition & " AND C.OU_CODE IN ( SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & HttpContext.Current.Session("UserCode") & "'  AND NVL(OUC_CMODULE,'IT')='IT' ) "
                Else
                    scondition += " AND C.OU_CODE IN (?) "
                    command.Parameters.AddWithValue("?", If(outlet, ""))
                End If
            End If
            ' With Type "", the store parameters are already in the collection, and the pharmacy
            ' parameters are appended after them, matching the order of placeholders across the
            ' UNION ALL.
            If Type = "" Then
                scondition += " union all "
            End If

            If Type = "P" Or Type = "" Then
                scondition += "  select   row_number() over(partition by 1 order by B.Srd_Date )  slno ,  "
                scondition += "   A.Sr_No  docno , "
                scondition += "        to_char( B.Srd_Date,'dd/mm/yyyy' )docdate, "
                scondition += "         INITCAP (C.Ouc_Desc) outlet, "
                scondition += "         round( A.Srn_Qty ,2 ) reqqty, "
                ' Pharmacy rows compute the supplied quantity as the sum of issued quantities on
                ' department issues for this requisition and item, with 0 when none exist.
                scondition += "   nvl(  (select  sum (DEPTISSUEDETL.idn_qty) from DEPTISSUEDETL ,DEPTISSUEMAST   where DEPTISSUEDETL.imc_slno =  DEPTISSUEMAST.imc_slno and   DEPTISSUEMAST.src_slno = A.src_slno and DEPTISSUEDETL.it_code = A.it_code ),0) supqty,"
                ' Pharmacy rows format the approval timestamps with a two-digit year, while store
                ' rows use a four-digit year.
                scondition += "         INITCAP (ITC_DESC)  item,to_char(A.Srd_Depapprdate,'dd/mm/yy hh:mi:ss AM') Srd_Depapprdate ,to_char(A.Srd_Genapprdate,'dd/mm/yy hh:mi:ss AM') Srd_Genapprdate , "
                scondition += "         DECODE ( "
                scondition += "            NVL (A.Srd_Depauth, 'N'), "
                scondition += "            'N', 'Requested', "
                scondition += "            DECODE ( "
                scondition += "               NVL (A.Srd_Depauth, 'N'), "
                scondition += "               'Y', 'Approved', "
                scondition += "               DECODE (NVL (A.Srd_Depauth, 'N'), "
                scondition += "                       'P', 'Pending', "
                scondition += "                       DECODE (NVL (A.Srd_Depauth, 'N'), 'R', 'Rejected')))) "
                scondition += "            deptapproval, "
                scondition += "( "
                scondition += "  CASE "
                scondition += "  WHEN A.Srd_Depauth='R' THEN "
                scondition += "    ( DECODE ( NVL (A.Srd_Genauth, 'N'), 'N','') ) "
                scondition += "  ELSE "
                scondition += "    ( DECODE ( NVL (A.Srd_Genauth, 'N'), 'N', 'Requested', DECODE ( NVL (A.Srd_Genauth, 'N'), 'Y', 'Sanctioned', DECODE (NVL (A.Srd_Genauth, 'N'), 'P', 'Pending', DECODE (NVL (A.Srd_Genauth, 'N'), 'R', 'Rejected')))) ) " & vbCrLf
                scondition += "  END )genapproval,"
                scondition += "         INITCAP (Src_Request) Requested, "
                ' Pharmacy rows count as Issued when at least one non-cancelled issue detail line
                ' exists for this requisition and item, whatever its quantity.
                scondition += "    decode ((select  count(DEPTISSUEDETL.imc_slno) from DEPTISSUEDETL ,DEPTISSUEMAST   where DEPTISSUEDETL.imc_slno =  DEPTISSUEMAST.imc_slno and   DEPTISSUEMAST.src_slno = A.src_slno and DEPTISSUEDETL.it_code = A.it_code AND NVL(DEPTISSUEDETL.IMC_CANCEL,'N')='N' ),0,'Not Issued','Issued') issuestatus,"
                scondition += "         (CASE WHEN  SRC_REQTO='P' Then          "
                scondition += "          (SELECT INITCAP(PHC_NAME)  TYPE  FROM PHARMACY WHERE PH_CODE=B.SRC_PHACODE ) "
                scondition += "          when SRC_REQTO='S' Then "
                scondition += "          (SELECT INITCAP(PSC_DESC)  TYPE  FROM PSTPARAM WHERE ST_CODE=B.ST_CODE ) "
                scondition += "            END)     STPH,    "
                If centralhos Then
                    scondition += "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinic, "
                    scondition += "  (SELECT MULTIHOSPITAL.MHC_DESC FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinic, "
                    scondition += "  (SELECT MHC_ALIAS FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_DESTMHCODE ) ToClinicAlias, "
                    scondition += "  (SELECT MHC_ALIAS FROM MULTIHOSPITAL  WHERE mh_code= B.SRC_MHCODE     ) FromClinicAlias "
                Else
                    scondition += " (SELECT HOC_NAME FROM HOSPITAL) ToClinic, "
                    scondition += " (SELECT HOC_NAME FROM HOSPITAL) FromClinic, "
                    scondition += " (SELECT HOC_ALIAS FROM HOSPITAL) ToClinicAlias, "
                    scondition += " (SELECT HOC_ALIAS FROM HOSPITAL) FromClinicAlias "
                End If
                scondition += " ,INITCAP (B.SRC_REMARKS) Remarks "
                scondition += "    FROM Strmeddetl A, "
                scondition += "         Strmedmast B, "
                scondition += "         Outlet C, "
                scondition += "         Meddesc E "
                scondition += "   WHERE     B.Src_Slno = A.Src_Slno "
                scondition += "         AND B.Ou_Code = C.Ou_Code "
                scondition += "         AND NVL (B.Src_Cancel, 'N') = 'N' "
                scondition += "         AND NVL (A.Src_Cancel, 'N') = 'N' "
                scondition += "         AND A.IT_CODE = E.IT_CODE "
                scondition += "         AND B.Srd_Date >= "
                scondition += "                To_Date('" & Fdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  00:00:00','dd/MM/yyyy hh24:mi:ss') "
                scondition += "         AND B.Srd_Date <= "
                scondition += "                To_Date('" & Tdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "  23:59:59','dd/MM/yyyy hh24:mi:ss')"
                scondition = scondition & "         AND B.OU_CODE IN (SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & HttpContext.Current.Session("UserCode") & "' AND NVL(OUC_CMODULE,'IT')='IT' ) "
                If GetHospitalSettings().CentralHospital Then
                    If ot_mhcode.Trim.Length > 0 Then
                        scondition += "         AND B.SRC_MHCODE = ? "
                        command.Parameters.AddWithValue("?", ot_mhcode)
                    End If
                End If
                ' In this branch the outlet clause comes before the item and document filters, so
                ' the bind order is hospital code, outlet, item, then document number.
                If outlet = "ALL" Then
                    scondition = scondition & " AND C.OU_CODE IN ( SELECT OU_CODE FROM ASSIGN_OUTLET WHERE  US_CODE='" & HttpContext.Current.Session("UserCode") & "'  AND NVL(OUC_CMODULE,'IT')='IT' ) "
                Else
                    scondition += " AND C.OU_CODE IN (?) "
                    command.Parameters.AddWithValue("?", If(outlet, ""))
                End If
                If It_code <> "" Then
                    scondition += " and A.it_code  = ? "
                    command.Parameters.AddWithValue("?", It_code)
                End If
                ' Only pharmacy requests with no requesting store code are included, which mirrors
                ' the store branch's SRC_REQSTCODE IS NULL filter.
                scondition += " and B.SRC_REQTO  = 'P' AND B.SRC_REQSTCODE IS NULL "
                If docno.Trim <> "" Then
                    scondition += " and SUBSTR(A.SR_NO,-6)  = ? "
                    command.Parameters.AddWithValue("?", docno)
                End If
            End If
            ' A UNION can only be ordered by output column names, so the combined report sorts by
            ' the docno and docdate aliases. docdate is text in day/month/year form, so it sorts
            ' as text.
            If Type = "" Then
                scondition += " order by docno,docdate   "
            Else
                ' A single-branch query can still use the table-qualified columns, so it sorts by
                ' document number and the actual request date.
                scondition += "ORDER BY A.Sr_No, B.Srd_Date "
            End If
            command.CommandText = scondition
            Using drDataReader As OleDbDataReader = command.ExecuteReader()
                dt.Load(drDataReader)
            End Using
            connection.Close()

            Return dt
        Catch ex As Exception
            ' The log entry names the declaring class and method, the exception message and the
            ' raw request URL, so the logging step also needs HttpContext.Current.
            appSettingObj.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
