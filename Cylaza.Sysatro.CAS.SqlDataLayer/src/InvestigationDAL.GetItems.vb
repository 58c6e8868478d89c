' Builds and runs one Oracle query that lists the orderable investigation and procedure items for
' the session's hospital and returns them as a DataTable. With a doctor code, the list carries
' that doctor's favourites, display names, ranks and ICD-based suggestions, and can be narrowed to
' favourites or to the doctor's department. When all categories are requested, it also appends the
' common procedure templates through UNION ALL. Without a doctor code, a plainer list of active
' billable items ordered by description is returned. Scheme pricing, tax and cess amounts and word
' filters are written into the SQL text, and the hospital code is read from the web session, so a
' live request is needed.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core.SRVDto
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class InvestigationDAL


    ''' <summary>
    ''' Returns the item table, or Nothing after a logged failure; a query that matches nothing
    ''' gives an empty table. bFavourites, LoadDeptWisePrcd, ConsultType and ICDList only affect the
    ''' doctor branch, because the branch without a doctor code ignores them. SchemeCode switches on
    ''' scheme pricing, Insured picks the Scheme flag value, ListSchemeStateY keeps only items with
    ''' an active scheme row, and sFilter holds search words.
    ''' </summary>
    Public Function GetItems(ByVal InvType As InvestigationDto.InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal ListSchemeStateY As Boolean = False, Optional ByVal ConsultType As String = "O", Optional ByVal LoadDeptWisePrcd As Boolean = False, Optional ByVal InsSlNo As String = "", Optional ByVal ICDList As List(Of String) = Nothing)
        Dim objAppSettings As New AppSettings()
        Dim oOleDbConnection As OleDbConnection = New OleDbConnection()
        Dim oOleDbCommand As OleDbCommand = New OleDbCommand
        Dim oDataTable As DataTable = New DataTable
        Dim stSql As String = ""
        Dim i, j, x As Integer
        Dim sFilters() As String
        Dim stICDCode As String
        Try
            ' Split with no arguments breaks the filter on white space, so "chest x ray" becomes
            ' three words, each of which must match. A Nothing sFilter throws here, and the catch
            ' logs it and returns Nothing.
            sFilters = sFilter.Split
            ' These values are written into the SQL as quoted literals, so each single quote is
            ' doubled to keep the literal closed. For example, O'K becomes O''K.
            If DoCode IsNot Nothing Then DoCode = DoCode.Replace("'", "''")
            If SchemeCode IsNot Nothing Then SchemeCode = SchemeCode.Replace("'", "''")
            If ConsultType IsNot Nothing Then ConsultType = ConsultType.Replace("'", "''")
            oOleDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oOleDbConnection.Open()
            sClinicalUser = objAppSettings.GetClinicalUser
            oOleDbCommand.Connection = oOleDbConnection
            ' The returned string is compared with "ALL" below. "ALL" drops the CLINICALPROCCODE
            ' filter and, together with an empty result, allows the template rows to be appended.
            Dim PDCC As String = GetInvestTypeString(InvType)
            ' A non-empty doctor code chooses the doctor-aware query. An empty code chooses the
            ' generic list in the Else branch.
            If DoCode.Length > 0 Then
                stSql = " SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode, "
                If DoCode <> Nothing Then
                    ' The shown description follows the doctor's PSC_SHOWCPTDESC setting for the
                    ' session hospital. When it is 'Y', pdc_cptdesc is used if present; otherwise,
                    ' or when the setting is not 'Y', the doctor's favourite name DPC_FAVNAME is
                    ' used, falling back to PDC_DESC. NVL2(a,a,b) gives the same value as
                    ' NVL(a,b).
                    stSql += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code='" & DoCode & "'"
                    stSql += "    AND PHC_MHCODE   ='" & HttpContext.Current.Session("HOCODE") & "'"
                    stSql += "),'Y',decode(pdc_cptdesc,Null,NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC),pdc_cptdesc),NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC)"
                    stSql += ") Description,"
                Else
                    stSql += "     NVL2(drprocedure.DPC_FAVNAME,drprocedure.DPC_FAVNAME,PDC_DESC) Description,"
                End If
                ' The category becomes a numeric TYPE: LAB 1, RADIOLOGY 2, PROCEDURE 3, TREATMENT
                ' 4, and any other category gives NULL. Template rows in the union use 7.
                stSql += "         DECODE (PDESC.CLINICALPROCCODE, "
                stSql += "                 'LAB', 1, "
                stSql += "                 'RADIOLOGY', 2, "
                stSql += "                 'TREATMENT', 4, "
                stSql += "                 'PROCEDURE', 3) "
                stSql += "            TYPE, "
                stSql += "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                ' favourite is 'Y' only when the outer join found a drprocedure row for this
                ' doctor and consult type.
                stSql += "         nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT , decode(drprocedure.do_code,null,'N','Y') favourite,"
                ' With a scheme, Rate is PDN_RATE when no scheme row matched. If the scheme row's
                ' SC_STATUS is 'Y', Rate is SCN_OPRATE minus its discount percentage; otherwise it
                ' is SCN_OPRATE or 0. For example, an operating rate of 500 with 10 percent gives
                ' 450, and taxAmount repeats that rate times TXN_SALPER over 100, so 18 percent
                ' gives 81.
                If SchemeCode.Length > 0 Then
                    stSql += "      Scheme.sc_CODE SchemeCode,"
                    stSql += "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired,"
                    ' IIf is evaluated in VB while building the text, so Scheme is 'N' without a
                    ' scheme row and otherwise the literal 'I' for insured or 'Y'.
                    stSql += "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                    stSql += "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,decode(nvl(Scheme.SC_STATUS,'N'),'Y',Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100), nvl(Scheme.SCN_OPRATE,0))) Rate,  "
                    stSql += "    (nvl( DECODE(Scheme.sc_CODE,NULL, PDESC.PDN_RATE ,DECODE(NVL(Scheme.SC_STATUS,'N'),'Y',Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*NVL(Scheme.SCN_OPRATE,0))/100), NVL(Scheme.SCN_OPRATE,0))),0)* nvl(TXN_SALPER,0)/100) taxAmount,"
                    stSql += "    (nvl( DECODE(Scheme.sc_CODE,NULL, PDESC.PDN_RATE ,DECODE(NVL(Scheme.SC_STATUS,'N'),'Y',Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*NVL(Scheme.SCN_OPRATE,0))/100), NVL(Scheme.SCN_OPRATE,0))),0)* nvl(TXN_CESSPER,0)/100) CessAmount, "
                    stSql += " nvl(TAX.TXN_SALPER,0) TaxPer, nvl(TAX.TXN_CESSPER,0) CessPer,"
                    stSql += "   nvl(Scheme.SC_STATUS,'N') as SchemeStatus,PDESC.PDC_REPTYPE REPORTTYPE "
                Else
                    ' Without a scheme, the rate is PDN_RATE and tax and cess come straight from
                    ' it. For example, a rate of 200 at 5 percent gives a taxAmount of 10.
                    stSql += "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme,PDESC.PDN_RATE Rate, "
                    stSql += "    (nvl(PDESC.PDN_RATE,0) * nvl(TXN_SALPER,0)/100) taxAmount,"
                    stSql += "    (nvl(PDESC.PDN_RATE,0) * nvl(TXN_CESSPER,0)/100)  CessAmount,nvl(TAX.TXN_SALPER,0) TaxPer, nvl(TAX.TXN_CESSPER,0) CessPer, "
                    stSql += " 'N' as SchemeStatus,PDESC.PDC_REPTYPE REPORTTYPE "
                End If
                stSql += " ,nvl(PDN_REPEATDURATION,0) Duration ,'N' Template, "
                ' RANK comes from the department setup only in department-wise, non-favourite
                ' mode; otherwise it is the doctor's Dr_RANK. NULL becomes 0, and the value feeds
                ' the final ORDER BY.
                If Not bFavourites And LoadDeptWisePrcd Then
                    stSql += " nvl(deptprocedure.RANK,0) RANK, "
                Else
                    stSql += " nvl(DRPROCEDURE.Dr_RANK,0) RANK, "
                End If
                ' CoCode is empty for procedure rows and carries the template code in the union
                ' rows. UNION ALL pairs columns by position, so any column added here needs one at
                ' the same place in the template SELECT.
                stSql += " '' CoCode "

                ' The codes are joined into a quoted IN list. For example, A01 and " B02 " give
                ' ('A01','B02'). ICDSuggsn is 'Y' when icdproc links the procedure to any listed
                ' code, and those rows sort first.
                If ICDList IsNot Nothing AndAlso ICDList.Count > 0 Then
                    stICDCode = ""
                    For Each strICD As String In ICDList
                        If stICDCode <> "" Then
                            stICDCode += "','"
                        End If
                        stICDCode += strICD.Trim.Replace("'", "''") + ""
                    Next
                    stSql = stSql + " ,(SELECT decode(COUNT(pd_code),0,'N','Y') FROM icdproc WHERE icdproc.pd_code=PDESC.pd_code AND icdproc.ic_code IN ('" & stICDCode & "') ) ICDSuggsn"
                Else
                    stSql += ", 'N' ICDSuggsn "
                End If

                stSql += ", nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat "
                ' testGroup is 'Y' when any TESTGROUP row uses this procedure code.
                stSql += " ,(SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=PDESC.pd_code) testGroup,"
                ' TestDuration reads, for example, "2 Hours" for PDN_DURATION 2 and type H. Any
                ' type other than H, M or D reads as Days, and a zero or NULL duration gives an
                ' empty string.
                stSql += " decode(nvl(PDN_DURATION,0),0,'', nvl(PDN_DURATION,0) || decode(PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
                ' Joins use the comma form with Oracle (+) markers in WHERE. drprocedure, tax and
                ' scheme are outer joined, while billcounter, PROGROUP and PROCATEGORY are inner
                ' joined, so an item missing any of those three is left out.
                stSql += "    FROM VW_PRODESCRIPTION PDESC,PROGROUP PGRP,PROCATEGORY PCAT,drprocedure,billcounter b ,tax   "
                If SchemeCode.Length > 0 Then
                    stSql += "        , schemeop scheme "
                End If
                If Not bFavourites And LoadDeptWisePrcd Then
                    stSql += "        ,  deptprocedure,SPECIALITY,DOCTOR "
                End If
                stSql += "   WHERE     b.ou_code = PDESC.ou_code "
                ' The (+) on the doctor constant keeps that condition inside the outer join. Items
                ' with no row for this doctor still appear, with NULL drprocedure columns, unless
                ' the favourites filter below removes them.
                stSql += "         AND drprocedure.pd_code(+)= PDESC.pd_code "
                stSql += "         AND drprocedure.do_code (+)= '" & DoCode & "' "
                stSql += "         AND PDESC.pg_code = PGRP.pg_Code "
                stSql += "         AND PDESC.PDC_TAXCODE = tax.tx_Code(+) "
                stSql += "         AND PGRP.pc_Code = PCAT.pc_Code "
                stSql += "         AND PDESC.mh_code = '" & HttpContext.Current.Session("HoCode") & "' "
                If SchemeCode.Length > 0 Then
                    ' The scheme code and hospital conditions also sit inside the outer join, so
                    ' an item without a row for this scheme keeps NULL scheme columns and falls
                    ' back to PDN_RATE.
                    stSql += "     AND Pdesc.pd_code=Scheme.pd_code(+) "
                    stSql += "     AND PDESC.mh_code =scheme.SCC_MHCODE(+) "
                    stSql += "      AND Scheme.sc_CODE(+)='" & SchemeCode & "'"
                    stSql += "  AND scheme.SCC_MHCODE(+) = '" & HttpContext.Current.Session("HoCode") & "' "
                    ' This test has no (+), so only items with an active row for the scheme
                    ' survive. The flag also stops the template union from being added.
                    If ListSchemeStateY Then
                        stSql += "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    End If
                End If

                If PDCC <> "ALL" Then
                    stSql += " AND PDESC.CLINICALPROCCODE = '" & PDCC & "' "
                End If

                ' Only active items flagged for the billing screen are listed.
                stSql += "         AND pdc_status = 'Y' "
                stSql += "         AND PDESC.PDC_REQINBILLSCRN = 'Y' "

                ' Keeps only the items the outer join matched, that is, this doctor's favourites
                ' for the consult type.
                If bFavourites Then
                    stSql += "    AND decode(drprocedure.do_code,null,'N','Y')='Y'"
                End If
                ' Keeps only items with a deptprocedure row for ConsultType whose department is
                ' the department of the doctor's speciality. The DOCTOR and SPECIALITY conditions
                ' carry no (+), so they act as inner joins.
                If Not bFavourites And LoadDeptWisePrcd Then
                    stSql += " AND DECODE(deptprocedure.DP_CODE,NULL,'N','Y')='Y'"
                    stSql += " AND DEPTPROCEDURE.DPC_CONSULTTYPE(+)='" & ConsultType & "'"
                    stSql += " AND DEPTPROCEDURE.pd_code(+) = PDESC.pd_code"
                    stSql += " AND DOCTOR.DO_CODE(+)='" & DoCode & "'"
                    stSql += " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
                    stSql += " AND SPECIALITY.DP_CODE=DEPTPROCEDURE.DP_CODE"
                End If

                ' Every word must appear, ignoring case, in the description text plus the CPT code
                ' and alias. The description part follows the same PSC_SHOWCPTDESC choice, but it
                ' uses pdc_cptdesc or PDC_DESC and never the favourite name that is displayed.
                If sFilter.Length > 0 Then
                    stSql += "         AND ( "
                    For i = 0 To sFilters.Count - 1
                        If i > 0 Then
                            stSql += " AND "
                        End If
                        stSql += "    upper(   "
                        stSql += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code='" & DoCode & "'"
                        stSql += "    AND PHC_MHCODE   ='" & HttpContext.Current.Session("HOCODE") & "'),'Y',pdc_cptdesc,PDC_DESC) "
                        stSql += " ||' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" & sFilters(i).Replace("'", "''").ToUpper & "%'  "
                    Next
                    stSql += "         ) "
                End If
                ' The consult type is another outer-join condition on drprocedure, so favourites
                ' are looked up per consult type.
                stSql += " and drprocedure.DPC_CONSULTTYPE(+)='" & ConsultType & "'"
                ' Template rows are appended only when every category is requested and the
                ' active-scheme-only option is off.
                If (PDCC = "ALL" Or PDCC = "") And ListSchemeStateY = False Then
                    stSql += " union all "

                    ' Template rows come from COMMONPROCEDUREMAST with TYPE 7 and Template 'Y'.
                    ' Their prices are sums over the procedures in COMMONPROCEDUREdetl.
                    stSql += " SELECT COMMONPROCEDUREMAST.co_code PDCode,"
                    stSql += " '' ALIAS,"
                    stSql += " '' COUCODE ,"
                    stSql += " 0 ProcRate,"
                    stSql += " '' Outlet,"
                    stSql += " '' OutletCode,"
                    stSql += " COC_DESC Description,"
                    stSql += " 7 TYPE,"
                    stSql += " '' ProcTypeDesc,"
                    stSql += " 'N' DefSelect,"
                    stSql += " '' CPT ,"
                    ' For templates, favourite is 'Y' when the doctor has an active
                    ' PROCDTEMPLATEDOCWISE row for the hospital. In department mode, it is 'Y'
                    ' when the template is linked to the department of the doctor's speciality.
                    If bFavourites Then
                        stSql += " decode((select PROCDTEMPLATEDOCWISE.co_code from PROCDTEMPLATEDOCWISE where "
                        stSql += "    PDC_STATUS='Y' and PROCDTEMPLATEDOCWISE.co_code=COMMONPROCEDUREMAST.co_code and PROCDTEMPLATEDOCWISE.do_code = '" & DoCode & "' and PROCDTEMPLATEDOCWISE.MH_CODE='" & HttpContext.Current.Session("HoCode") & "'), "
                        stSql += " null,'N','Y') favourite, "

                    ElseIf Not bFavourites And LoadDeptWisePrcd Then
                        stSql += " decode((select Commonproceduremast_Dept.co_code from Commonproceduremast_Dept,doctor,speciality where "
                        stSql += "  Commonproceduremast_Dept.co_code=COMMONPROCEDUREMAST.co_code and "
                        stSql += "    COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code"
                        stSql += "   AND doctor.do_code = '" & DoCode & "' and Commonproceduremast_Dept.MH_CODE='" & HttpContext.Current.Session("HoCode") & "' "
                        stSql += "     AND speciality.sp_code(+) = doctor.sp_code),null,'N','Y') favourite, "

                    Else
                        ' Outside the two modes above, the favourite flag is worked out the same
                        ' way as in favourites mode.
                        stSql += " decode((select PROCDTEMPLATEDOCWISE.co_code from PROCDTEMPLATEDOCWISE where "
                        stSql += "    PDC_STATUS='Y' and PROCDTEMPLATEDOCWISE.co_code=COMMONPROCEDUREMAST.co_code and  PROCDTEMPLATEDOCWISE.do_code = '" & DoCode & "' and PROCDTEMPLATEDOCWISE.MH_CODE='" & HttpContext.Current.Session("HoCode") & "'), "
                        stSql += " null,'N','Y') favourite, "


                    End If
                    stSql += " '' SchemeCode,"
                    stSql += " 'N' ApprovalRequired,"
                    stSql += " 'N' Scheme,"

                    ' Each detail procedure contributes its scheme rate less the discount, or
                    ' PDN_RATE when it has no scheme row, and the results are summed. SC_STATUS is
                    ' not checked here. For example, 300 less 10 percent plus an unschemed 100
                    ' gives 370, and tax is each line's rate times its TXN_SALPER over 100,
                    ' summed.
                    If SchemeCode.Length > 0 Then
                        stSql += "   (select sum(decode(Scheme.sc_CODE,null, PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100))) Rate"
                        stSql += "  from vw_prodescription prodescription,COMMONPROCEDUREdetl  ,  schemeop scheme where "
                        stSql += "    COMMONPROCEDUREdetl.pd_code = prodescription.pd_code"
                        stSql += "   AND COMMONPROCEDUREdetl.pd_code            =Scheme.pd_code(+)"
                        stSql += "  AND Scheme.sc_CODE(+)                       ='" & SchemeCode & "' "
                        stSql += "  AND scheme.SCC_MHCODE(+)                    = '" & HttpContext.Current.Session("HoCode") & "' "
                        stSql += "    AND prodescription.MH_CODE          = '" & HttpContext.Current.Session("HoCode") & "'"
                        stSql += "  and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code) Rate,"
                        stSql += "  nvl((SELECT SUM((DECODE(Scheme.sc_CODE,NULL, PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*NVL(Scheme.SCN_OPRATE,0))/100))* nvl(TXN_SALPER,0))/100) Rate"
                        stSql += "   FROM VW_prodescription prodescription,"
                        stSql += "     COMMONPROCEDUREdetl ,"
                        stSql += "     schemeop scheme,tax"
                        stSql += "                         WHERE(COMMONPROCEDUREdetl.pd_code = prodescription.pd_code)"
                        stSql += "   AND COMMONPROCEDUREdetl.pd_code   =Scheme.pd_code(+)"
                        stSql += "   AND prodescription.PDC_TAXCODE   =tax.tx_code(+)"
                        stSql += "   AND Scheme.sc_CODE(+)             ='" & SchemeCode & "'"
                        stSql += "   AND scheme.SCC_MHCODE(+)          = '" & HttpContext.Current.Session("HoCode") & "'"
                        stSql += "    AND prodescription.MH_CODE          = '" & HttpContext.Current.Session("HoCode") & "'"
                        stSql += "   AND COMMONPROCEDUREdetl.co_code   =COMMONPROCEDUREMAST.co_code"
                        stSql += "   ),0) taxAmount,"
                        stSql += "  nvl((SELECT SUM((DECODE(Scheme.sc_CODE,NULL, PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*NVL(Scheme.SCN_OPRATE,0))/100))* nvl(TXN_CESSPER,0))/100) Rate"
                        stSql += "   FROM VW_prodescription prodescription,"
                        stSql += "     COMMONPROCEDUREdetl ,"
                        stSql += "     schemeop scheme,tax"
                        stSql += "                         WHERE(COMMONPROCEDUREdetl.pd_code = prodescription.pd_code)"
                        stSql += "   AND COMMONPROCEDUREdetl.pd_code   =Scheme.pd_code(+)"
                        stSql += "   AND prodescription.PDC_TAXCODE   =tax.tx_code(+)"
                        stSql += "   AND Scheme.sc_CODE(+)             ='" & SchemeCode & "'"
                        stSql += "   AND scheme.SCC_MHCODE(+)          = '" & HttpContext.Current.Session("HoCode") & "'"
                        stSql += "    AND prodescription.MH_CODE          = '" & HttpContext.Current.Session("HoCode") & "'"
                        stSql += "   AND COMMONPROCEDUREdetl.co_code   =COMMONPROCEDUREMAST.co_code"
                        stSql += "   ),0) CessAmount,"
                    Else
                        ' Without a scheme, Rate is the sum of the detail rates and is NULL for a
                        ' template with no detail rows. The tax and cess sums are wrapped in nvl,
                        ' so they give 0 in that case.
                        stSql += " (select sum(pdn_rate) from VW_prodescription prodescription,COMMONPROCEDUREdetl,tax where COMMONPROCEDUREdetl.pd_code=prodescription.pd_code "
                        stSql += "  AND prodescription.PDC_TAXCODE   =tax.tx_code(+) and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code AND prodescription.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "' ) Rate,"
                        stSql += "nvl( (select sum((nvl(pdn_rate,0) * nvl(TXN_SALPER,0))/100) from VW_prodescription prodescription,COMMONPROCEDUREdetl,tax where COMMONPROCEDUREdetl.pd_code=prodescription.pd_code "
                        stSql += "  AND prodescription.PDC_TAXCODE   =tax.tx_code(+) and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code AND prodescription.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "'),0) taxAmount,"
                        stSql += " nvl((select sum((nvl(pdn_rate,0) * nvl(TXN_CESSPER,0))/100) from VW_prodescription prodescription,COMMONPROCEDUREdetl,tax where COMMONPROCEDUREdetl.pd_code=prodescription.pd_code "
                        stSql += "  AND prodescription.PDC_TAXCODE   =tax.tx_code(+) and COMMONPROCEDUREdetl.co_code=COMMONPROCEDUREMAST.co_code AND prodescription.MH_CODE = '" & HttpContext.Current.Session("HoCode") & "'),0) CessAmount,"
                    End If
                    ' Template rows report 0 percentages, so their tax is carried only in the
                    ' summed amounts.
                    stSql += " 0 TaxPer, 0 CessPer,"
                    stSql += " 'N' SchemeStatus,"
                    stSql += " '' REPORTTYPE ,"
                    ' The ORDER BY appended after the union sorts both halves together:
                    ' ICD-suggested rows first, then RANK, then Description. Templates have rank 0
                    ' and ICDSuggsn 'N'.
                    stSql += "  0 Duration,'Y' Template, 0 RANK,COMMONPROCEDUREMAST.co_code CoCode, 'N' ICDSuggsn "
                    stSql += ", 'N' pgc_OrderChecklist,'N' pgc_checklistmandat,'N' testGroup,'' TestDuration "
                    ' In favourites mode, only the doctor's active templates for the hospital are
                    ' listed. In department mode, templates linked to the department of the
                    ' doctor's speciality are listed, and private templates appear only for their
                    ' own doctor. Otherwise every active template is listed.
                    If bFavourites Then
                        stSql += " FROM COMMONPROCEDUREMAST,PROCDTEMPLATEDOCWISE "
                        stSql += " WHERE COC_STATUS='Y' and PROCDTEMPLATEDOCWISE.PDC_STATUS='Y'"
                        stSql += " AND PROCDTEMPLATEDOCWISE.do_code = '" & DoCode & "'"
                        stSql += " AND COMMONPROCEDUREMAST.co_code = PROCDTEMPLATEDOCWISE.co_code "
                        stSql += " AND PROCDTEMPLATEDOCWISE.MH_CODE='" & HttpContext.Current.Session("HoCode") & "'"
                    ElseIf Not bFavourites And LoadDeptWisePrcd Then
                        stSql += " FROM COMMONPROCEDUREMAST,Commonproceduremast_Dept, "
                        stSql += "  doctor,"
                        stSql += "  speciality"
                        stSql += "    WHERE COC_STATUS='Y' and  speciality.dp_code = Commonproceduremast_Dept.dp_code(+)"
                        stSql += "   AND doctor.do_code = '" & DoCode & "'"
                        stSql += "     AND speciality.sp_code(+) = doctor.sp_code"
                        stSql += "  AND COMMONPROCEDUREMAST.co_code = Commonproceduremast_Dept.co_code "
                        stSql += " AND Commonproceduremast_Dept.MH_CODE='" & HttpContext.Current.Session("HoCode") & "' and (COMMONPROCEDUREMAST.COC_PRIVATEDOCODE is null or COMMONPROCEDUREMAST.COC_PRIVATEDOCODE='" & DoCode & "')"
                    Else
                        stSql += " FROM COMMONPROCEDUREMAST WHERE COC_STATUS='Y'"
                    End If
                    ' Template rows are matched on COC_DESC alone, with every word required.
                    If sFilter.Length > 0 Then
                        stSql += "         AND ( "
                        For j = 0 To sFilters.Count - 1
                            If j > 0 Then
                                stSql += " AND "
                            End If
                            stSql += "    upper(COC_DESC) LIKE '%" & sFilters(j).Replace("'", "''").ToUpper & "%'  "
                        Next
                        stSql += "   ) "
                    End If
                End If
                '' End of common procedures

                stSql += " ORDER BY ICDSuggsn desc,RANK, Description "

            Else
                ' The generic list has no favourites, ranks, templates or ICD flags. Its
                ' description is always PDC_DESC, and its columns come in a different order from
                ' the doctor branch.
                stSql = " SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode,  "
                stSql += "     PDC_DESC Description,"
                stSql += "         DECODE (PDESC.CLINICALPROCCODE, "
                stSql += "                 'LAB', 1, "
                stSql += "                 'RADIOLOGY', 2, "
                stSql += "                 'TREATMENT', 4, "
                stSql += "                 'PROCEDURE', 3) "
                stSql += "            TYPE, "
                stSql += "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                stSql += "         'N' DefSelect,PDESC.CPT_CODE CPT,'N' favourite,   "
                If SchemeCode.Length > 0 Then
                    stSql += "      Scheme.sc_CODE SchemeCode, "
                    stSql += "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired,"
                    stSql += "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme, "
                    ' Here the discount is applied whenever a scheme row matched, whatever
                    ' SC_STATUS is. taxAmount and CessAmount are fixed at 0, while the percentages
                    ' are still returned.
                    stSql += "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate,nvl(Scheme.SC_STATUS,'N') as SchemeStatus ,"
                    stSql += "  0 taxAmount,0 CessAmount, "
                    stSql += " nvl(TAX.TXN_SALPER,0) TaxPer, nvl(TAX.TXN_CESSPER,0) CessPer "
                Else
                    stSql += "      '' SchemeCode, "
                    stSql += "      'N' ApprovalRequired, "
                    stSql += "      'N' Scheme,       "
                    stSql += "      PDESC.PDN_RATE Rate,'N' as SchemeStatus, "
                    stSql += "  0 taxAmount,0 CessAmount, "
                    stSql += " nvl(TAX.TXN_SALPER,0) TaxPer, nvl(TAX.TXN_CESSPER,0) CessPer "
                End If
                stSql += " ,PDESC.PDC_REPTYPE REPORTTYPE ,nvl(PDN_REPEATDURATION,0) Duration "
                stSql += ", nvl(PGRP.pgc_OrderChecklist,'N') pgc_OrderChecklist,nvl(PGRP.pgc_checklistmandat,'N') pgc_checklistmandat "
                stSql += " ,(SELECT decode(COUNT(pd_code),0,'N','Y') FROM TESTGROUP WHERE TESTGROUP.pd_code=PDESC.pd_code) testGroup,"
                stSql += " decode(nvl(PDN_DURATION,0),0,'', nvl(PDN_DURATION,0) || decode(PDN_DURTYPE,'H',' Hours','M',' Minutes','D',' Days',' Days')) TestDuration "
                stSql += "    FROM VW_PRODESCRIPTION PDESC,   PROGROUP PGRP,  "
                stSql += "         PROCATEGORY PCAT,  billcounter b,TAX"
                If SchemeCode.Length > 0 Then
                    stSql += "   , schemeop scheme  "
                End If
                stSql += "   WHERE     b.ou_code = PDESC.ou_code           "
                stSql += "         AND PDESC.pg_code = PGRP.pg_Code  "
                stSql += "         AND PGRP.pc_Code = PCAT.pc_Code  "
                stSql += "         AND PDESC.mh_code = '" & HttpContext.Current.Session("HoCode") & "' "
                stSql += "         AND PDESC.PDC_TAXCODE = TAX.TX_CODE(+)  "
                If SchemeCode.Length > 0 Then
                    stSql += "     AND Pdesc.pd_code=Scheme.pd_code(+)  "
                    stSql += "     AND PDESC.mh_code =scheme.SCC_MHCODE(+) "
                    stSql += "     AND Scheme.sc_CODE(+)='" & SchemeCode & "' "
                    stSql += "  AND scheme.SCC_MHCODE(+) = '" & HttpContext.Current.Session("HoCode") & "' "
                    If ListSchemeStateY Then
                        stSql += "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    End If
                End If
                If PDCC <> "ALL" Then
                    stSql += "         AND PDESC.CLINICALPROCCODE = '" & PDCC & "'  "
                End If
                stSql += "         AND pdc_status = 'Y'  "
                stSql += "         AND PDESC.PDC_REQINBILLSCRN = 'Y'  "

                If sFilter.Length > 0 Then
                    stSql += "         AND ( "
                    For x = 0 To sFilters.Count - 1
                        If x > 0 Then
                            stSql += " AND "
                        End If
                        ' Every word must appear, ignoring case, in PDC_DESC, the CPT code or the
                        ' alias.
                        stSql += "         upper(PDC_DESC || ' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" & sFilters(x).Replace("'", "''").ToUpper & "%'  "
                    Next
                    stSql += "         ) "
                End If
                stSql += "ORDER BY pdc_desc "

            End If

            ' No parameters are bound, since every value is already in the SQL text, which is why
            ' the quote doubling above matters.
            oOleDbCommand.CommandText = stSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader()
                oDataTable.Load(oReader)
            End Using
            oOleDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            ' Logging reads HttpContext.Current.Request, as the query reads Session, so the method
            ' needs a live web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' The connection and command are not in Using blocks, so Finally disposes them on both
            ' the success path and the failure path.
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
End Class
