' Reads billing data from an Oracle database over OleDb for the billing screens: outpatient
' procedure orders for a patient on one day, a procedure's rate-edit flag, held bills and their
' lines, and the schemes linked to a visit or admission. Each method opens its own connection from
' AppSettings, builds SQL text with positional "?" markers, and adds parameters in the same order
' the markers appear. Results come back as a DataTable or a string. On failure every method logs
' through SaveTextToFile with the request's RawUrl. LoadInvestigationOrdersbyPntNoDate then
' rethrows, while the others return Nothing, so callers must handle both outcomes.
Imports System
Imports System.Data
Imports System.Data.OracleClient
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Reflection
Imports System.Web
Partial Public Class BillingDAL
#Region "Fetch - Stage4 - Procedure Order Details"
    ''' <summary>
    ''' Returns one row per order line for orders the patient placed with the given doctor on
    ''' OrderDate. Only orders tied to a visit and not to an inpatient number are included, and
    ''' cancelled orders are left out. Lines are kept when they are unmarked or already carry a bill
    ''' serial. The outlet comes from the session value "HoCode", so this must run inside a web
    ''' request that has a session.
    ''' </summary>
    Public Function LoadInvestigationOrdersbyPntNoDate(Optional ByVal PntNo As String = "", Optional OrderDate As Date = #1/1/0001#, Optional ByVal cnsltDR As String = "") As DataTable
        Dim oItems As New DataTable
        Dim objAppSettings As New AppSettings()
        Dim sbQuery As String = ""
        Dim oConnection As New OleDb.OleDbConnection()
        Dim oCommand As New OleDb.OleDbCommand()
        Dim dbFunctions As New ClassDbFunctions()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            ' The command shares this connection, which the Finally block disposes whether or not
            ' the query succeeds.
            oCommand.Connection = oConnection

            ' When PRD_ORDERED_DATE is null, the request date PRD_DATE is used instead, both for
            ' display and for the date filter.
            sbQuery += " select NVL(TO_CHAR(PATPROCDREQMST.PRD_ORDERED_DATE,'dd/MM/yyyy'),TO_CHAR(PATPROCDREQMST.PRD_DATE,'dd/MM/yyyy')) AS PRD_ORDERED_DATE,PATPROCDREQMST.PR_SLNO OrderNo, "
            sbQuery += " TO_CHAR(PATPROCDREQMST.PRD_DATE,'dd/MM/yyyy') As PRD_DATE,"
            sbQuery += " prodescription.pdc_desc,"
            sbQuery += " Patprocdreqdet.Pd_Code,"
            sbQuery += " Patprocdreqdet.PRN_QTY,"
            sbQuery += " Patprocdreqdet.REMARKS,"
            sbQuery += " PATPROCDREQMST.PT_NO As PT_NO,INITCAP (patient.ptc_ptname) ptc_ptname, PATPROCDREQMST.PRC_MHCODE,  "
            ' The age is built from its non-zero parts only. For example, year 5, month 3 and day
            ' 0 give "5Y 3M ", and all zeros give an empty string.
            sbQuery += " DECODE (NVL (patient.PTN_YEARAGE, 0), 0,"
            sbQuery += " '',"
            sbQuery += " patient.PTN_YEARAGE  || 'Y ') || DECODE (NVL (patient.PTN_MONTHAGE, 0), 0, '', patient.PTN_MONTHAGE  || 'M ') || DECODE (NVL (patient.PTN_DAYAGE, 0), 0, '', patient.PTN_DAYAGE  || 'D ') AS PtAge,  initcap(pattype.ptc_desc) ptc_desc, "
            sbQuery += " salutation.sac_alias sac_alias, INITCAP (doctor.doc_name)         AS doc_name,"
            ' Sex codes other than M, F, O and T fall through DECODE to null.
            sbQuery += " PATPROCDREQMST.DO_CODE, DECODE(ptc_sex, 'M', 'Male', 'F', 'Female', 'O', 'Other', 'T', 'Transgender') AS PtGender, "
            sbQuery += " patient.PTC_EMAIL                 AS PTC_EMAIL"
            sbQuery += "      from patient, Patprocdreqmst, doctor, pattype, Salutation, PATPROCDREQDET, prodescription "
            sbQuery += "     where"
            sbQuery += "     patient.sa_code = salutation.sa_code"
            sbQuery += " AND PATPROCDREQMST.do_code  = doctor.DO_CODE  "
            sbQuery += " AND PATPROCDREQMST.PR_SLNO=Patprocdreqdet.Pr_Slno"
            ' The (+) makes pattype an outer join, so a patient without a type still appears, with
            ' a null ptc_desc.
            sbQuery += " AND patient.pt_code    = pattype.pt_code(+)   "
            sbQuery += " AND patient.pt_no      = PATPROCDREQMST.pt_no "
            sbQuery += " AND NVL(PATPROCDREQMST.PRC_CANCEL,'N') != 'C' "
            sbQuery += " AND PATPROCDREQMST.VISIT_SLNO IS NOT NULL"
            sbQuery += " AND PATPROCDREQMST.IP_NO IS NULL"
            ' The date is written into the SQL as literal text instead of a parameter, covering
            ' 00:00:00 to 23:59:59 of that day. The invariant culture keeps the dd/MM/yyyy text
            ' matching the TO_DATE mask whatever the server culture is. If OrderDate is left at
            ' its default, the filter becomes 01/01/0001.
            sbQuery += " AND NVL(PRD_ORDERED_DATE,PRD_DATE) between TO_DATE('" & OrderDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss')    "
            sbQuery += " and TO_DATE('" & OrderDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            sbQuery += " AND patprocdreqdet.pd_code = prodescription.pd_code"
            ' OleDb binds "?" markers by position, so these three must stay in the same order as
            ' the AddWithValue calls below: patient, doctor, outlet.
            sbQuery += " AND PATPROCDREQMST.PT_NO=?"
            sbQuery += " AND PATPROCDREQMST.do_code=?"
            sbQuery += " AND PATPROCDREQMST.PRC_MHCODE=?"
            sbQuery += " AND (NVL(Patprocdreqdet.PAC_MARK,'N')='N' OR Patprocdreqdet.BMC_SLNO is not null)"
            sbQuery += " order by PATPROCDREQMST.PRD_ORDERED_DATE ASC"
            oCommand.CommandText = sbQuery
            ' A Nothing patient number or doctor code becomes an empty string, which matches no
            ' row, so the result is empty instead of an error.
            oCommand.Parameters.AddWithValue("?", If(PntNo, ""))
            oCommand.Parameters.AddWithValue("?", If(cnsltDR, ""))
            ' Concatenating with "" turns a missing session value into an empty string.
            oCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode") & "")
            Using oDataReader As System.Data.OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oItems.Load(oDataReader)
            End Using
            oConnection.Close()
            Return oItems
        Catch exp As System.Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, exp, "", "")
            ' Unlike the other methods here, this one rethrows after logging, wrapping the
            ' original exception as the inner one.
            Throw New Exception("Failed to BillingDAL LoadInvestigationOrdersbyPntNoDate.", exp)
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region
#Region " Get Procedure Wise Rate Edit Status "
    ''' <summary>
    ''' Returns the PDC_RATEDIT flag of an active procedure that is allowed on the billing screen,
    ''' for the given outlet and procedure code. NVL makes a null flag read as "N". If no row
    ''' matches, ExecuteScalar gives Nothing and the concatenation turns it into "". The result is
    ''' therefore the flag, "N", or "" when not found, and Nothing on error.
    ''' </summary>
    Public Function GetProcedureWiseRateEditStatus(ByVal mhCode As String, ByVal pdCode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim sbQuery As String = ""
        Dim oConnection As New OleDb.OleDbConnection()
        Dim oCommand As New OleDb.OleDbCommand()
        Dim dbFunctions As New ClassDbFunctions()
        Dim strRateEdit As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sbQuery = "SELECT NVL(VW_PRODESCRIPTION.PDC_RATEDIT,'N')PDC_RATEDIT "
            sbQuery += "FROM VW_PRODESCRIPTION "
            sbQuery += "WHERE VW_PRODESCRIPTION.PDC_STATUS      = 'Y' "
            sbQuery += "AND VW_PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y' "
            ' Parameters are added below in marker order: outlet code first, then procedure code.
            sbQuery += "AND VW_PRODESCRIPTION.MH_CODE(+)        =? "
            sbQuery += "AND VW_PRODESCRIPTION.PD_CODE           =? "
            oCommand.CommandText = sbQuery
            oCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            oCommand.Parameters.AddWithValue("?", If(pdCode, ""))
            strRateEdit = oCommand.ExecuteScalar() & ""
            Return strRateEdit
        Catch ex As System.Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returns Nothing rather than "", so callers that compare the result must allow for
            ' null.
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region
#Region "Hold Bill"
    ''' <summary>
    ''' Lists held bills for an outlet, optionally narrowed by patient number or by exact patient
    ''' name. A patient number takes precedence, so the name is ignored whenever ptNo is given. With
    ''' neither filter, every held bill of the outlet is returned. Returns Nothing on error.
    ''' </summary>
    Public Function GetHoldBillDetails(ouCode As String, Optional ptNo As String = "", Optional sPatname As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim oCommand As New OleDb.OleDbCommand()
        Dim oConnection As New OleDb.OleDbConnection()
        Dim oDt As New DataTable()
        Dim sbQuery As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' Slno numbers the held bills in order, from the highest Bmn_Slno down.
            sbQuery = "Select Row_Number() Over (Order By Bmn_Slno Desc) Slno, Bmn_Slno,Bmd_Date,Pt_No,Salutation.Sac_Alias,Initcap(Ptc_Name) Ptname, Bmc_Loadd1 Address1,Bmc_Loadd2 Address2, Decode(Ptc_Sex,'M','Male','F','Female','O','Other','T','Transgender') Gender,Decode(Nvl(Ptn_Yearage,0),0,'',Ptn_Yearage || 'Y ' ) ||  Decode(Nvl(Ptn_Monthage,0),0,'',Ptn_Monthage || 'M ') || Decode(Nvl(Ptn_Dayage,0),0,'',Ptn_Dayage || 'D ') As Ptage From Billmast_Hold, Salutation Where Billmast_Hold.Sa_Code = Salutation.Sa_Code(+) And Billmast_Hold.Ou_Code = ? "
            oCommand.Parameters.AddWithValue("?", If(ouCode, ""))

            ' A Nothing ptNo compares equal to "" in VB, so it is treated the same as an omitted
            ' filter.
            If ptNo <> "" Then
                sbQuery = sbQuery & " And Billmast_Hold.Pt_No = ? "
                oCommand.Parameters.AddWithValue("?", ptNo)
            ElseIf sPatname <> "" Then
                ' The name must match in full after upper-casing on both sides. For example, "john
                ' doe" matches a stored "John Doe" but not "John Doe Jr".
                sbQuery = sbQuery & " And upper(Billmast_Hold.PTC_NAME) = ? "
                oCommand.Parameters.AddWithValue("?", sPatname.ToUpper())
            End If

            oCommand.CommandText = sbQuery
            Using oDataReader As System.Data.OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(oDataReader)
            End Using
            Return oDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads the header and every line of one held bill as a flat table, with the header columns
    ''' repeated on each line and lines sorted by Bmc_Cnt. Salutation, the procedure view for the
    ''' bill's outlet, procedure group, outlet and user are inner joins, so a line missing any of
    ''' these drops out. Other lookups are left joins and may be null. Returns Nothing on error.
    ''' </summary>
    Public Function LoadHoldBillDetails(bmnSlno As String, Optional sAliasbased As String = "") As DataTable
        Dim objAppSettings As New AppSettings()
        Dim oCommand As New OleDb.OleDbCommand()
        Dim oConnection As New OleDb.OleDbConnection()
        Dim oDt As New DataTable()
        Dim sbQuery As String = ""
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection

            ' PDC_DESC treats a CPT code of '0' or null as absent. For example, desc "ECG", alias
            ' "E1" and CPT "93000" give "ECG (E1) (93000)", and without a CPT code they give "ECG
            ' (E1)".
            sbQuery = "Select  S.Sac_Alias ,   B.Sa_Code ,   B.Ptc_Name,   B.Ptc_Sex ,   B.Ptn_Dayage ,   B.Ptn_Monthage ,   B.Ptn_Yearage,   B.Bmc_Loadd1 ,   B.Bmc_Loadd2 ,   B.Bmc_Mobileno ,   B.Bmc_Nationality ,   B.Bmc_Ptcode,   P.Ptc_Desc,   B.Ou_Code,   B.Bm_No Bm_No,   B.Ins_Slno,   To_Char(B.Bmd_Date,'dd/MM/yyyy') Bmd_Date,   To_Char(B.Bmd_Date,'dd/mm/yyyy hh:mi:ss AM') Bmd_Datei,   B.Cn_Code ,   B.Bmc_Cacr Bmc_Cacr,   B.Bmc_Ipop Bmc_Ipop,   B.Pt_No Pt_No,   B.Do_Code Do_Code,   C.Doc_Name Doc_Name,   Bd.Bd_Code Bd_No ,   B.Ip_No Ip_No,   B.Rpn_Ptpayable,   D.Bmc_Cnt,   V.Pd_Code Procedurecode ,   V.Pdc_Desc Procedure,             CASE                   WHEN NVL(V.CPT_CODE,'0')='0'     THEN (V.PDC_DESC       || ' ('       || V.PDC_ALIAS       ||')')     ELSE (V.PDC_DESC       || ' ('       || V.PDC_ALIAS       ||') ('       ||V.CPT_CODE       ||')')   END AS PDC_DESC,"
            ' Only "C" selects code-first alias text. With CPT "93000" and alias "E1", "C" gives
            ' "93000(E1)", and any other value gives "(93000)E1". With no CPT code, both give just
            ' "E1".
            If sAliasbased = "C" Then
                sbQuery += "   CASE"
                sbQuery += "     WHEN V.CPT_CODE IS NULL"
                sbQuery += "     THEN V.PDC_ALIAS"
                sbQuery += "     ELSE ( V.CPT_CODE || '(' || V.PDC_ALIAS || ')')"
                sbQuery += "  END Alias,"
            Else
                sbQuery += "   CASE"
                sbQuery += "     WHEN V.CPT_CODE IS NULL"
                sbQuery += "     THEN V.PDC_ALIAS"
                sbQuery += "     ELSE ('('"
                sbQuery += "       || V.CPT_CODE"
                sbQuery += "       || ')'"
                sbQuery += "       ||V.PDC_ALIAS )"
                sbQuery += "   END Alias,"
            End If
            ' Saved, Removed and Edited are constant '0' columns, and Itemslno is Oracle ROWNUM.
            ' Currancy is read from the Hospital table by a scalar subquery, which assumes that
            ' table holds a single row. The only marker is the bill serial in the Where clause.
            sbQuery = sbQuery & "  G.Pc_Code Categorycode,   Prc.Pcc_Desc Category,   D.Lb_Code Labcode,   L.Lbc_Desc Lab,   Nvl(D.Pdn_Qty,'0') Units ,   Nvl(D.Pdn_Rate,'0') Rate,   Nvl(D.Bmn_Disper,'0') Disc,   Nvl(D.Bmn_Disamt,'0') Discamt,   Nvl(D.Bmn_Netamt,'0') Netamt ,   Nvl(V.Pdc_Dedcons,'N')Pdc_Dedcons,   Nvl(B.Vsc_Slno,'')Vsc_Slno,   Nvl(D.Bmn_Deductper,'0') Ded,   Nvl(D.Bmn_Deduct,'0') Deduct,   Nvl(D.Rpn_Copaymentper,'0') Co,   Nvl(D.Rpn_Copayment,'0') Copayamt,   D.Da_Code Discauthcode,   A.Dac_Desc Discauth ,   D.Dc_Code Discountcategorycode,   Dc.Dcc_Desc Discountcategory ,   '0' Saved,   '0' Removed,   '0' Edited,   (Rownum) Itemslno ,   Nvl(D.Bmc_Consolidateipopstatus,'N') Pk,   Nvl(D.Rpc_Scheme,'N') Insured,   B.Bmc_Remarks Bmc_Remarks,   Nvl(B.Rpn_Ptpayable,'0')Rpn_Ptpayable,   B.Bmn_Netamt Bmn_Netamt,   Nvl(B.Bmn_Credit,'0') Bmn_Credit,   Nvl(B.Bmn_Groamt,'0') Bmn_Groamt,   Nvl(B.Bmn_Disamt,'0') Bmn_Disamt,   Nvl(B.Bmn_Totdeduct,'0') Bmn_Totdeduct,   Nvl(B.Bmn_Advamount,'0') Bmn_Advamount,   Dd.Dpc_Desc,   B.Pk_Code Pk_Code ,   D.Pk_Code Pkcode,   Nvl(D.Pk_Code,' ')Packagecode,   Pk.Pkc_Desc ,   B.Bmc_Docode,   Nvl(Pcc_Type,'')Pcc_Type,   Rc.Doc_Name Refdoc_Name,   Rh.RH_CODE, Rh.RHC_DESC RefHospital,  B.Cu_Code,   Ct.Cuc_Name,   Nvl(B.Bmn_Refund,'0') Bmn_Refund,   D.Bdc_Pickupby,   Bd.Bdc_No,   Nvl(B.Ins_Slno,'')Ins_Slno,   Nvl(B.Sc_Code,'')Sc_Code,   Nvl(B.Bmn_Colledcash,'0') Bmn_Colledcash,   B.Bmc_Accno,   To_Char(B.Bmd_Chqdate,'dd/mm/yyyy')Bmd_Chqdate,   Nvl(B.Bmn_Cash,'0')Bmn_Cash,   Nvl(B.Bmn_Cheque,'0')Bmn_Cheque,   Nvl(B.Bmn_Card,'0')Bmn_Card,   B.Bmc_Chqno,   To_Char(B.Bmd_Expdate,'dd/mm/yyyy') Bmd_Expdate,   B.Bmc_Cardno,   B.Bmc_Cardname,   B.Bmc_Cardappcode,   Nvl(B.Bmn_Balancecashreturn,'0')Bmn_Balancecashreturn,   B.Bmc_Ccauthcode,   B.Bmc_Name,   Nvl(B.Rpn_Totcopayment,'0')Rpn_Totcopayment,   Nvl(B.Bmc_Cancel,'N')Bmc_Cancel,   U.Ouc_Desc,   Us.Usc_Name,   To_Char(D.Bdc_Pickupdate ,'dd/mm/yyyy hh:mi:ss AM') As Bdc_Pickupdate,   Initcap (Dd.Dpc_Alias) Dpc_Alias,   Nvl(D.Ins_Approvalcode,'')Ins_Approvalcode,   Nvl(D.Bmc_Scoll,'N')Bmc_Scoll,   Nvl(D.Bmc_Approvalreq,'N')Bmc_Approvalreq,   Nvl(Schememast.Scc_Desc,'')Scc_Desc,   Nvl(Nr.Nsc_Desc,'')Nsc_Desc,   rt.rtc_desc,   Nvl(B.Bmc_Coperbasedon,'N')Bmc_Coperbasedon,   (Select Currancy From Hospital   )Currancy,   Nvl(V.Pdc_Ratedit,'N')Pdc_Ratedit,   Nvl(D.Bdc_Remarks,'')Bdc_Remarks,   Nvl(V.Pdc_Ratedit,'')Pdc_Ratedit,   Nvl(D.Bdc_Toothno,'0')Bdc_Toothno,   Nvl(Bmc_Do_Code,'')Bmc_Do_Code,   Nvl(D.Pr_Slno,'')Pr_Slno,   Nvl(D.Bdc_Zerorate,'') Bdc_Zerorate,   Nvl(Initcap(Tax.Txc_Desc),'') Tax,   Nvl(Bdc_Taxcode,'') TaxCode,   Nvl(Bdn_Taxper,0) Taxsaleper,   Nvl(Bdn_Taxsplitper,0) Bdn_Taxsplitper,   Nvl(Bdn_Tottax,0) Taxamt,   Nvl(Bdn_Taxsplit1,0) Bdn_Taxsplit1,   Nvl(Bdn_Taxsplit2,0) Bdn_Taxsplit2,   Nvl(Bdn_Tottaxch,0) Bdn_Tottaxch,   Nvl(Bdn_Taxsplit1ch,0) Bdn_Taxsplit1ch,   Nvl(Bdn_Taxsplit2ch,0) Bdn_Taxsplit2ch,   Nvl(Bdn_Tottaxcr,0) Bdn_Tottaxcr,   Nvl(Bdn_Taxsplit1cr,0) Bdn_Taxsplit1cr,   Nvl(Bdn_Taxsplit2cr,0) Bdn_Taxsplit2cr,   Nvl(Pdn_Minimumrate,0) Minrate,   Nvl(Pdn_Maximumrate,0) Maxrate,   Nvl(D.Bdn_Cessper,0) Bdn_Cessper,   Nvl(D.Bdn_Totcess,0) Bdn_Totcess,   Nvl(D.Bdn_Totcessch,0) Bdn_Totcessch,   Nvl(D.Bdn_Totcesscr,0) Bdn_Totcesscr,   D.Pp_Code,B.BMC_EMAIL,Nvl(D.Bdn_Refundamt,0) Bdn_Refundamt,   Schemedetl.Scheme_Desc, Schemedetl.Short_Code, Schemedetl.Scheme_Cptcode From Billmast_Hold B Join Billdetl_Hold D On (D.Bmn_Slno=B.Bmn_Slno ) Join Salutation S On (S.Sa_Code =B.Sa_Code ) Left Join Doctor C On (C.Do_Code =B.Do_Code ) Left Join Speciality Sp On (C.Sp_Code=Sp.Sp_Code ) Left Join Department Dd On (Sp.Dp_Code=Dd.Dp_Code ) Join Vw_Prodescription V On (V.Pd_Code =D.Pd_Code And V.Mh_Code =B.Mh_Code ) Join Progroup G On (G.Pg_Code =V.Pg_Code ) Left Join Procategory Prc On (Prc.Pc_Code= G.Pc_Code ) Left Join Pattype P On (P.Pt_Code =B.Bmc_Ptcode ) Left Join Discountauthority A On (A.Da_Code =D.Da_Code ) Left Join Discountcategory Dc On (Dc.Dc_Code =D.Dc_Code ) Left Join Labmast L On L.Lb_Code =D.Lb_Code Left Join Refdoctor Rc On (Rc.Do_Code =B.Bmc_Docode ) left join refhosp rh on (rh.rh_code=B.rh_code) Left Join Packagemaster Pk On (Pk.Pk_Code =B.Pk_Code ) Left Join Customer Ct On (Ct.Cu_Code =B.Cu_Code ) Left Join Bed Bd On Bd.Bd_Code =B.Bd_No Left JOIN roomtype Rt ON (Bd.RT_CODE = Rt.RT_CODE) Left Join Nurstation Nr On Nr.Ns_Code =Bd.Ns_Code Join Outlet U On B.Ou_Code = U.Ou_Code Join Users Us On B.Us_Code = Us.Us_Code Left Join Schememast On B.Sc_Code  = Schememast.Sc_Code Left Join Schemedetl On B.Sc_Code  = Schemedetl.Sc_Code And D.Pd_Code = Schemedetl.Pd_Code Left Join Tax On D.Bdc_Taxcode = Tax.Tx_Code Where B.Bmn_Slno = ? Order By D.Bmc_Cnt Asc"
            oCommand.CommandText = sbQuery
            ' Concatenating after the Using block would be too late, because the whole column list
            ' is built before CommandText is set.
            oCommand.Parameters.AddWithValue("?", If(bmnSlno, ""))
            Using oDataReader As System.Data.OleDb.OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(oDataReader)
            End Using
            Return oDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region
#Region "Fetch Scheme Details For Patient"
    ''' <summary>
    ''' Returns the schemes linked to a visit, to an inpatient admission, or to both, for the given
    ''' outlet code. The WHERE clause is built from whichever keys are non-empty. With both keys it
    ''' becomes "visit subquery Or admission subquery". With neither, no filter is added and every
    ''' scheme in Schememast is returned. Returns Nothing on error.
    ''' </summary>
    Public Function SchemeDetailsForPatient(vscSlno As String, ipNo As String, mhCode As String) As DataTable
        Dim sbQuery As String = ""
        Dim oDt As New DataTable
        Dim objAppSettings As New AppSettings()
        Dim oConnection As New OleDb.OleDbConnection()
        Dim oCommand As New OleDb.OleDbCommand()
        Dim dbFunctions As New ClassDbFunctions()
        Try
            oConnection.ConnectionString = objAppSettings.GetConnectionString()
            oConnection.Open()
            oCommand.Connection = oConnection
            sbQuery = "Select Sc_Code,Scc_Desc From Schememast "
            If vscSlno <> "" Then
                ' Each subquery has two markers, so mhCode is added again for each one. With both
                ' keys given, the parameter order is visit serial, outlet, inpatient number,
                ' outlet.
                sbQuery = sbQuery & " Where Sc_Code In (Select Sc_Code From Visitkey Where Vsc_Slno = ? And Vsc_Mhcode = ?) "
                oCommand.Parameters.AddWithValue("?", vscSlno)
                oCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            End If
            If ipNo <> "" Then
                ' The keyword depends on whether the visit clause was already added: "Or" joins
                ' the two subqueries, and "Where" starts the clause when only the admission key is
                ' given.
                sbQuery = sbQuery & If(vscSlno <> "", " Or", " Where") & " Sc_Code In (Select Sc_Code From Ipadmiss Where Ip_No = ? And Ipc_Mhcode = ?)"
                oCommand.Parameters.AddWithValue("?", ipNo)
                oCommand.Parameters.AddWithValue("?", If(mhCode, ""))
            End If
            oCommand.CommandText = sbQuery
            Using oDatareader As OleDbDataReader = oCommand.ExecuteReader()
                oDt.Load(oDatareader)
            End Using
            oConnection.Close()
            Return oDt
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function
#End Region
End Class
