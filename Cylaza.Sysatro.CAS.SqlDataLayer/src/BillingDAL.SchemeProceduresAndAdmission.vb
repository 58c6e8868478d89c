' Data-access methods for a billing screen look up chargeable procedures and procedure categories,
' a patient's admission and same-day visit state, an admission's bed and current room, a user's
' discount limits per clinic, and hospital-wide billing settings. Every method opens its own OleDb
' connection from the AppSettings connection string, builds Oracle SQL with positional ? markers,
' and disposes the command and connection in Finally, so no connection or state is shared and the
' methods can be called in any order. The DataTable methods log failures through SaveTextToFile
' and return Nothing, while the two status checks log and then throw a wrapped exception.
Imports System.Data.OleDb
Imports System
Imports System.Web

Partial Public Class BillingDAL
    ''' <summary>
    ''' Returns up to 50 active procedures shown on the bill screen for a clinic, each flagged as
    ''' insured when the scheme view has a row for it under the given scheme. Three BILLCOUNTER
    ''' flags, read first for the outlet and clinic, decide the label format and whether rows are
    ''' restricted to the outlet. Returns Nothing on any error, after logging it.
    ''' </summary>
    Public Function Billing_GetProcedureBySchemeForAlias( _
                ByVal mhcode As String, ByVal oucode As String, _
                ByVal schemecode As String, _
                ByVal ipop As String, _
                ByVal schemeonly As String, _
                ByVal aliasbased As String, _
                Optional ByVal searchval As String = "" _
            ) As DataTable
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        Dim myAppSettings As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            dbConn.ConnectionString = myAppSettings.GetConnectionString
            dbConn.Open()
            cmd.Connection = dbConn

            Dim outletwise As Char
            ' NVL supplies 'N' when the column is null; assigning the scalar to a Char keeps its
            ' first character, so a "Y" here turns on the outlet filter added after the visit-type
            ' branch.
            sSQL = " Select NVL(OUTLETWISE_ITEMS,'N') FROM BILLCOUNTER "
            sSQL += "where   OU_CODE= ? and MH_CODE = ? "
            cmd.CommandText = sSQL
            ' The command is reused for each flag query, so parameters are cleared each time;
            ' every query binds the same two values in the order OU_CODE, MH_CODE, matching its
            ' markers.
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            outletwise = cmd.ExecuteScalar

            Dim bcn_Item_Catg_Selection As Char
            sSQL = " Select NVL(bcn_item_catg_selection,'N') bcn_item_catg_selection FROM BILLCOUNTER "
            sSQL += "where   OU_CODE= ? and MH_CODE = ? "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            bcn_Item_Catg_Selection = cmd.ExecuteScalar

            Dim aliasentryinbilling As Char
            ' This flag selects the label format: "A" appends alias and CPT code to the
            ' description, and on the outpatient path "C" puts the CPT code ahead of the alias in
            ' PDC_ALIAS.
            sSQL = " Select NVL(bcc_aliasentryinbilling,'N') FROM BILLCOUNTER "
            sSQL += "where   OU_CODE= ? and MH_CODE = ? "
            cmd.CommandText = sSQL
            cmd.Parameters.Clear()
            cmd.Parameters.AddWithValue("?", If(oucode, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            aliasentryinbilling = cmd.ExecuteScalar

            ' From here each AddWithValue sits right after the SQL text that holds its marker,
            ' because OleDb binds ? markers by position, not name; moving a fragment without its
            ' parameter shifts every later value.
            cmd.Parameters.Clear()
            ' The outer select fixes the names and order of the returned columns; each inner query
            ' built below must supply all of these names.
            sSQL = "Select Slno,Pdc_Ratedit,Pdc_Dedcons,Pd_Code,Pdc_Desc,Pdc_Alias,"
            sSQL &= "Pdn_Rate, Pc_Code, Insured, Sc_Approvalreq, Pcc_Desc, Sc_Code,"
            sSQL &= "Cpt_Code, Sc_Status, Pcc_Type, Taxcode,Initcap(Txc_Desc) Txc_Desc, Txn_Salper, Pdn_Taxsplitper,Allowzerorate, "
            sSQL &= "Minrate,Maxrate,Txn_Cessper "
            sSQL &= " From ("
            ' ipop "O" uses the outpatient scheme view vw_SCHEMEOP; any other value, including
            ' Nothing, takes the inpatient branch with vw_SCHEMEIP.
            If ipop = "O" Then


                sSQL &= "SELECT  ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pd_code ASC)  AS Slno ,"
                sSQL &= "nvl(VW_PRODESCRIPTION.PDC_RATEDIT,'N')PDC_RATEDIT,nvl(VW_PRODESCRIPTION.PDC_DEDCONS,'N')PDC_DEDCONS,"
                sSQL &= " VW_PRODESCRIPTION.PD_CODE, "
                ' With alias XR1 and CPT 7101 the description becomes "Desc (XR1) (7101)"; NVL to
                ' '0' makes a null CPT code, or a literal '0', drop the CPT part and give "Desc
                ' (XR1)".
                If aliasentryinbilling = "A" Then
                    sSQL &= "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                Else
                    sSQL &= "VW_PRODESCRIPTION.PDC_DESC, "
                End If
                ' For alias XR1 and CPT 7101, "C" yields "7101(XR1)" and any other value yields
                ' "(7101)XR1"; with no CPT code the alias alone is used. The inpatient branch
                ' always uses the second form.
                If aliasentryinbilling = "C" Then
                    sSQL &= "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                    sSQL &= "else (   VW_PRODESCRIPTION.CPT_CODE || '(' || VW_PRODESCRIPTION.PDC_ALIAS || ')')end  PDC_ALIAS, "
                Else
                    sSQL &= "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                    sSQL &= "else ('('  || VW_PRODESCRIPTION.CPT_CODE || ')' ||VW_PRODESCRIPTION.PDC_ALIAS )end  PDC_ALIAS, "
                End If
                sSQL &= " VW_PRODESCRIPTION.PDN_RATE, "
                ' insured is 'Y' when the outer-joined scheme view found a row for the product and
                ' 'N' when the join left its PD_CODE null.
                sSQL &= "procategory.pc_code,decode(nvl(vw_SCHEMEOP.PD_CODE,'N'),'N','N','Y')insured,NVL(procategory.PCC_TYPE,'')PCC_TYPE,  "
                sSQL &= "nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ,procategory.PCC_DESC,procategory.PCC_ALIAS,vw_SCHEMEOP.SC_CODE,nvl(VW_PRODESCRIPTION.CPT_CODE,' ') CPT_CODE, "
                sSQL &= "Nvl(vw_SCHEMEOP.Sc_Status,'N') Sc_Status,nvl(VW_PRODESCRIPTION.PDC_TAXCODE,'') TAXCODE,TAX.TXC_DESC,"

                sSQL &= "NVL (TAX.TXN_SALPER, 0) TXN_SALPER,NVL(PDN_TAXSPLITPER,0) PDN_TAXSPLITPER, NVL(VW_PRODESCRIPTION.PDC_ALLOWZERORATE,'N') ALLOWZERORATE, "
                sSQL &= "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Txn_Cessper,0) Txn_Cessper "
                ' Comma joins with (+) marking the optional side: products without a scheme
                ' detail, scheme view or tax row still appear, with nulls in those columns.
                sSQL &= "FROM VW_PRODESCRIPTION ,procategory,progroup,SCHEMEDETL,vw_SCHEMEOP,TAX   "
                sSQL &= "WHERE  "
                sSQL &= "procategory.pc_code =progroup.pc_code  "
                sSQL &= "and progroup.pg_code =VW_PRODESCRIPTION.pg_code   "
                sSQL &= "and VW_PRODESCRIPTION.PDC_STATUS = 'Y'  "
                sSQL &= "and VW_PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y'  "
                sSQL &= "and  SCHEMEDETl.PD_CODE(+)= VW_PRODESCRIPTION.PD_CODE   "
                sSQL &= "and SCHEMEDETl.SC_CODE(+) = ? "
                ' Binds the scheme code to the SCHEMEDETL marker just appended.
                cmd.Parameters.AddWithValue("?", If(schemecode, ""))
                sSQL &= "and vw_SCHEMEOP.PD_CODE(+)=VW_PRODESCRIPTION.PD_CODE  "
                sSQL &= "AND TAX.TX_CODE(+) = VW_PRODESCRIPTION.PDC_TAXCODE "
                ' With a scheme code and schemeonly "Y", dropping (+) turns the scheme-view match
                ' into an inner condition, so only products covered by that scheme remain;
                ' otherwise all products are listed and insured shows which are covered.
                If schemecode <> "" And schemeonly = "Y" Then
                    sSQL &= "and vw_SCHEMEOP.SC_CODE =  ?   "
                Else
                    sSQL &= "and vw_SCHEMEOP.SC_CODE(+) =  ?   "
                End If
                cmd.Parameters.AddWithValue("?", If(schemecode, ""))
                ' Both clinic conditions bind mhcode, each right after its marker, completing the
                ' outpatient branch's four parameters.
                sSQL &= "and VW_PRODESCRIPTION.MH_CODE(+) = ?  "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sSQL &= "AND vw_SCHEMEOP.SCC_MHCODE(+) = ?   "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            Else

                ' Mirrors the outpatient query against vw_SCHEMEIP, except that ALLOWZERORATE is
                ' always 'N' and PDC_ALIAS has the single "(CPT)alias" form.
                sSQL &= "SELECT  ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pd_code ASC)  AS Slno ,"
                sSQL &= "nvl(VW_PRODESCRIPTION.PDC_RATEDIT,'N')PDC_RATEDIT,nvl(VW_PRODESCRIPTION.PDC_DEDCONS,'N')PDC_DEDCONS,"
                sSQL &= " VW_PRODESCRIPTION.PD_CODE, "
                If aliasentryinbilling = "A" Then
                    sSQL &= "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                Else
                    sSQL &= "VW_PRODESCRIPTION.PDC_DESC, "
                End If
                sSQL &= "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                sSQL &= "else ('('  || VW_PRODESCRIPTION.CPT_CODE || ')' ||VW_PRODESCRIPTION.PDC_ALIAS )end  PDC_ALIAS, "
                sSQL &= "VW_PRODESCRIPTION.PDN_RATE, "
                sSQL &= "procategory.pc_code,decode(nvl(vw_SCHEMEIP.PD_CODE,'N'),'N','N','Y')insured,NVL(procategory.PCC_TYPE,'')PCC_TYPE, "
                sSQL &= "nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ,procategory.PCC_DESC,procategory.PCC_ALIAS,vw_SCHEMEIP.SC_CODE,nvl(VW_PRODESCRIPTION.CPT_CODE,' ') CPT_CODE, "
                sSQL &= "Nvl(vw_SCHEMEIP.Sc_Status,'N') Sc_Status,nvl(VW_PRODESCRIPTION.PDC_TAXCODE,'') TAXCODE,TAX.TXC_DESC,"

                sSQL &= "NVL (TAX.TXN_SALPER, 0) TXN_SALPER,NVL(PDN_TAXSPLITPER,0) PDN_TAXSPLITPER, 'N' ALLOWZERORATE, "
                sSQL &= "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Txn_Cessper,0) Txn_Cessper "
                sSQL &= "FROM VW_PRODESCRIPTION ,procategory,progroup,SCHEMEDETL,vw_SCHEMEIP,TAX   "
                sSQL &= "WHERE  "
                sSQL &= "procategory.pc_code =progroup.pc_code  "
                sSQL &= "and progroup.pg_code =VW_PRODESCRIPTION.pg_code   "
                sSQL &= "and VW_PRODESCRIPTION.PDC_STATUS = 'Y'  "
                sSQL &= "and VW_PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y'  "
                sSQL &= "and  SCHEMEDETl.PD_CODE(+)= VW_PRODESCRIPTION.PD_CODE   "
                sSQL &= "and SCHEMEDETl.SC_CODE(+) = ? "
                cmd.Parameters.AddWithValue("?", If(schemecode, ""))
                ' This branch binds five parameters before the outlet filter: the scheme code
                ' three times, then mhcode twice. The outpatient branch binds four.
                If schemecode <> "" And schemeonly = "Y" Then
                    sSQL &= "and vw_SCHEMEIP.SC_CODE = ? "
                Else
                    sSQL &= "and vw_SCHEMEIP.SC_CODE(+) =  ?   "
                End If
                cmd.Parameters.AddWithValue("?", If(schemecode, ""))
                sSQL &= "and vw_SCHEMEIP.PD_CODE(+)=VW_PRODESCRIPTION.PD_CODE  "
                sSQL &= "AND TAX.TX_CODE(+) = VW_PRODESCRIPTION.PDC_TAXCODE "
                sSQL &= "and vw_SCHEMEIP.SC_CODE(+) =  ?   "
                cmd.Parameters.AddWithValue("?", If(schemecode, ""))
                sSQL &= "and VW_PRODESCRIPTION.MH_CODE(+) = ?  "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
                sSQL &= "AND vw_SCHEMEIP.SCC_MHCODE(+) = ?   "
                cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            End If

            ' Appended after either branch, so the outlet parameter follows all of that branch's
            ' parameters, which is also its place in the SQL text.
            If outletwise = "Y" Then
                sSQL &= "  AND (VW_PRODESCRIPTION.OU_CODE = ?) "
                cmd.Parameters.AddWithValue("?", If(oucode, ""))
            End If

            ' Closes the derived table; the search and row limit act on its output, where
            ' Pdc_Alias already holds the combined CPT and alias text, so a search can also match
            ' part of a CPT code.
            sSQL &= " ) "
            ' The search text is wrapped in % on both sides and uppercased before binding; a blank
            ' value skips the filter. Passing Nothing makes Trim throw, which ends in the catch
            ' and returns Nothing.
            If searchval.Trim().Length > 0 Then
                sSQL &= " Where (Pdc_Alias Like '%' || ? || '%') And "
                cmd.Parameters.AddWithValue("?", searchval.ToUpper())
            Else
                sSQL &= " Where "
            End If
            ' Oracle assigns ROWNUM before ORDER BY at the same query level, so up to 50 rows are
            ' taken first and only those are sorted by description.
            sSQL &= "Rownum <= 50 "
            sSQL &= "Order By Pdc_Desc Asc "

            cmd.CommandText = sSQL
            Using objDr As OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(objDr)
            End Using
            dbConn.Close()
            Return dtTemp
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on success and on failure, so the connection is released even when Open or a
            ' query fails.
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns up to 50 procedure categories in rows shaped like the procedure search: procedure
    ''' columns hold a blank, rate '0' and insured 'N', while category description, alias, code and
    ''' type come from procategory.
    ''' </summary>
    Public Function Billing_GetProcedureBySchemeForCategory( _
               ByVal mhcode As String, ByVal oucode As String, _
               ByVal schemecode As String, _
               ByVal ipop As String, _
               ByVal schemeonly As String, _
               ByVal aliasbased As String, _
               Optional ByVal searchval As String = "" _
               ) As DataTable
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        Dim myAppSettings As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            dbConn.ConnectionString = myAppSettings.GetConnectionString
            dbConn.Open()
            cmd.Connection = dbConn

            sSQL = ""
            sSQL = "SELECT  ROW_NUMBER() OVER (ORDER BY procategory.pc_code ASC)  AS Slno ,' ' PDC_DESC,' ' PDC_ALIAS,' ' pd_code, "
            sSQL &= " PCC_DESC ,   "
            sSQL &= " PCC_ALIAS ,'0' PDN_RATE  , "
            sSQL &= "procategory.pc_code ,'N' insured,' ' cpt_code,NVL(PCC_TYPE,'')PCC_TYPE, "
            sSQL &= " 'N'SC_APPROVALREQ,procategory.PCC_DESC,procategory.PCC_ALIAS ,' ' SC_CODE  "
            sSQL &= "FROM procategory   "
            sSQL &= "WHERE  "


            ' Commas become spaces and the text is uppercased, e.g. "lab,test" is searched as "LAB
            ' TEST"; it is bound twice, once for the description and once for the code marker, in
            ' text order. Without a search, WHERE is followed directly by the row limit.
            If searchval.Trim().Length > 0 Then
                sSQL &= " (procategory.PCC_DESC LIKE '%' || ? || '%' "
                cmd.Parameters.AddWithValue("?", searchval.ToUpper().Replace(",", " "))
                sSQL &= " OR procategory.pC_code LIKE '%' || ? || '%') AND "
                cmd.Parameters.AddWithValue("?", searchval.ToUpper().Replace(",", " "))
            End If
            ' As in the procedure search, ROWNUM picks up to 50 rows before ORDER BY sorts them by
            ' description.
            sSQL &= " ROWNUM <= 50"
            sSQL &= "ORDER BY procategory.PCC_DESC ASC "

            cmd.CommandText = sSQL
            Using objDr As OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(objDr)
            End Using
            dbConn.Close()
            Return dtTemp
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the database function FIND_ADMIT_IPNO for the patient and the
    ''' session's HoCode, or 'N' when it returns null; unlike the DataTable lookups, failures are
    ''' logged and rethrown.
    ''' </summary>
    Public Function CheckPatientAdmittedStatus(ByVal Pt_No As String) As String
        Dim objAppSettings As New AppSettings
        Dim dbconn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand

        Dim status As String
        Dim sSql1 As String = ""

        Dim retval As String = "0"

        Try
            dbconn.ConnectionString = objAppSettings.GetConnectionString
            dbconn.Open()
            cmd.Connection = dbconn
            sSql1 = "Select nvl(FIND_ADMIT_IPNO (?,?),'N') status from dual "
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))
            ' HoCode is read from the ASP.NET session, so a current request with session state is
            ' required; a missing value is bound as an empty string.
            cmd.Parameters.AddWithValue("?", If(System.Web.HttpContext.Current.Session("HoCode"), ""))

            cmd.CommandText = sSql1
            retval = cmd.ExecuteScalar
            status = retval
            Return status
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                          " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException, so callers still see the database
            ' error.
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counts the patient's visits at the given clinic on the bill date and returns the count as a
    ''' string, e.g. "0" when there were none.
    ''' </summary>
    Public Function CheckPatientOpVisitStatus(ByVal billdate As Date, ByVal Pt_No As String, ByVal mhcode As String) As String
        Dim objAppSettings As New AppSettings
        Dim dbconn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand

        Dim status As String
        Dim sSql1 As String = ""

        Dim retval As String = "0"

        Try
            dbconn.ConnectionString = objAppSettings.GetConnectionString
            dbconn.Open()
            cmd.Connection = dbconn
            ' Two columns are selected, but ExecuteScalar returns only the first column of the
            ' first row, so the returned value is the visit count.
            sSql1 = " select nvl ( count ( VISITKEY.VSC_SLNO ) , '0' ) , "
            sSql1 += " max ( nvl ( VSD_BILLGENERATED , 'N' ) ) from VISITKEY  "
            ' InvariantCulture keeps "/" as the separator to match the dd/MM/yyyy mask on any
            ' server culture; the range spans 00:00:00 to 23:59:59 of that day, so any time part
            ' of billdate is ignored.
            sSql1 += "where VISITKEY.VSD_DATE between TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
            sSql1 += " and TO_DATE('" & billdate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
            ' The date range is written into the text, so Pt_No and mhcode are the only two bound
            ' values, in marker order.
            sSql1 += " and VISITKEY.pt_no = ? and VSC_MHCODE = ?   "
            cmd.Parameters.AddWithValue("?", If(Pt_No, ""))
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            cmd.CommandText = sSql1
            retval = cmd.ExecuteScalar
            status = retval
            Return status
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                          System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                          " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmd.Dispose()
            dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the admission's rc_Code, do_code and bd_code with the bed's bdc_no for one IP
    ''' number, plus two values from its current room allocation. The inner join to bed means an
    ''' admission without a matching bed row gives an empty table.
    ''' </summary>
    Public Function GetAdmittedPatientBedNo( _
              ByVal ipno As String _
    ) As DataTable
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        Dim myAppSettings As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            dbConn.ConnectionString = myAppSettings.GetConnectionString
            dbConn.Open()
            cmd.Connection = dbConn

            sSQL = " select ipadmiss.rc_Code rc_Code , ipadmiss.do_code , ipadmiss.bd_code, bed.bdc_no,  "
            ' A current allocation is an rmall row for this IP number with no release date and
            ' RMC_OCCUPBY 'P'. Each scalar subquery must find at most one row: none leaves the
            ' column null, while more than one makes Oracle raise an error, so the catch returns
            ' Nothing.
            sSQL &= " (select rc_code from roomtype where rt_code in ( select rt_code from bed where bd_code in ( select bd_code from rmall where ip_no = ? and RMD_RELESEDATE is null and RMC_OCCUPBY ='P' ))) RoomCategoryCode,  "
            ' The same ipno is bound three times because each subquery and the outer WHERE has its
            ' own positional marker, added in text order.
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            sSQL &= " (SELECT rtc_desc  FROM roomtype  WHERE rt_code IN (SELECT rmc_rtcode      FROM rmall      WHERE ip_no  = ? "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))
            sSQL &= " AND RMD_RELESEDATE IS NULL  "
            sSQL &= " AND RMC_OCCUPBY     ='P' )  "
            sSQL &= " )  RMC_DESC "
            sSQL &= " from ipadmiss,bed "
            sSQL &= " where ipadmiss.bd_code=bed.bd_code and ip_no = ?  "
            cmd.Parameters.AddWithValue("?", If(ipno, ""))

            cmd.CommandText = sSQL
            Using objDr As OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(objDr)
            End Using
            dbConn.Close()
            Return dtTemp
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the user's maximum general and insured discount percentages for one clinic, each 0
    ''' when null, with the user name; a user with no USERCLINICS row for that clinic gives an empty
    ''' table.
    ''' </summary>
    Public Function GetAllowedDiscountPercentage( _
ByVal uscode As String, _
ByVal mhcode As String _
) As DataTable
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        Dim myAppSettings As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            dbConn.ConnectionString = myAppSettings.GetConnectionString
            dbConn.Open()
            cmd.Connection = dbConn

            sSQL = ""
            sSQL = " select nvl ( GRN_MAXDISCOUTPER , 0 ) GRN_MAXDISCOUTPER, nvl ( Insured_MAXDISCOUTPER , 0 ) Insured_MAXDISCOUTPER,users.usc_name from USERCLINICS , "
            sSQL &= " users where users.US_CODE =USERCLINICS.us_code and USERCLINICS.us_code = ? "
            cmd.Parameters.AddWithValue("?", If(uscode, ""))
            sSQL &= " and USERCLINICS.mh_code = ?  "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))

            cmd.CommandText = sSQL
            Using objDr As OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(objDr)
            End Using
            dbConn.Close()
            Return dtTemp
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads hospital-wide billing settings, with the auto package approval flag and
    ''' hoc_nonptdefault_ptcode defaulting to 'N' when null; no filter is applied, so every hospital
    ''' row is returned.
    ''' </summary>
    Public Function GetPackageApprovalStatus() _
As DataTable
        Dim sSQL As String = ""
        Dim dtTemp As New DataTable
        Dim myAppSettings As New AppSettings
        Dim dbConn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim clsDbFunctions As New ClassDbFunctions

        Try
            dbConn.ConnectionString = myAppSettings.GetConnectionString
            dbConn.Open()
            cmd.Connection = dbConn

            sSQL = " select HOC_PATTYPE_WISE_BILL , hoc_name ,NVL(hoc_autopackagebillapproval,'N')hoc_autopackagebillapproval , "
            sSQL &= "NVL(hoc_nonptdefault_ptcode,'N') hoc_nonptdefault_ptcode,NVL(pattype.PTC_DESC,'')PTC_DESC "
            ' The (+) outer join keeps a hospital row even when its hoc_nonptdefault_ptcode has no
            ' pattype entry; PTC_DESC is then null.
            sSQL &= "from hospital,pattype WHERE HOSPITAL.hoc_nonptdefault_ptcode=pattype.PT_CODE(+)  "

            cmd.CommandText = sSQL
            Using objDr As OleDbDataReader = cmd.ExecuteReader
                dtTemp.Load(objDr)
            End Using
            dbConn.Close()
            Return dtTemp
        Catch ex As Exception
            myAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                         System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                         " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            dbConn.Dispose()
        End Try
    End Function
End Class
