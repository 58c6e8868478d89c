' Builds and runs one Oracle-dialect query through OleDb that returns at most 50 active,
' bill-screen procedures for a given code, optionally joined to a scheme's coverage, and loads
' them into a DataTable. The SQL text is built step by step in cncode, and each positional "?"
' parameter is added to the command right after its placeholder is appended, because OleDb binds
' parameters by position, not by name. An ipop of "O" reads coverage from vw_SCHEMEOP and any
' other value reads it from vw_SCHEMEIP. Any exception is logged and the function returns Nothing.
Imports Cylaza.Sysatro.CAS.CoreComponents
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.PopulateCombos
Imports System.Web
Partial Public Class BillingDAL

#Region "Execute Unit"
    ''' <summary>
    ''' Flag arguments are compared with literal strings such as "Y", "A", "C" and "O", and an empty
    ''' string skips the matching filter or join. Callers must handle a Nothing result, which is
    ''' returned on any failure.
    ''' </summary>
    Public Function Billing_GetProcedureByScheme(ByVal mhcode As String, ByVal oucode As String, ByVal schemecode As String, ByVal ipop As String, ByVal schemeonly As String, outletwiseitem As String, Optional ByVal rccode As String = "", Optional ByVal pccode As String = "", Optional ByVal searchval As String = "", Optional ByVal aliasbased As String = "", Optional ByVal categryselection As String = "", Optional ByVal cItemStatus As String = "", Optional ByVal schemeName As String = "") As DataTable
        Dim ocnObject As New AppSettings
        Dim ls_command As New OleDbCommand
        Dim ocnConnection As New OleDbConnection
        Dim ocnFunctions As New ClassDbFunctions
        Try
            ' cncode holds the SQL text as it is built, and its nesting has three levels: an inner
            ' select, a middle search filter and sort, and an outer row limit.
            Dim oDTTable As DataTable, oDTPTTable As New DataTable, cncode As String = ""
            oDTTable = New DataTable
            ocnConnection.ConnectionString = ocnObject.GetConnectionString()
            ocnConnection.Open()
            ls_command.Connection = ocnConnection
            ' Outer column names match the inner aliases without regard to case, since unquoted
            ' Oracle identifiers are case-insensitive. Both branches must therefore produce every
            ' column listed here.
            cncode = "select * from (Select Slno,Pdc_Ratedit,Pdc_Dedcons,Pd_Code,Pdc_Desc,Pdc_Alias,"
            cncode += " Pdn_Rate, Pc_Code, Insured, Sc_Approvalreq, Pcc_Desc, Sc_Code,"
            cncode += " Cpt_Code, Sc_Status, Pcc_Type, Taxcode,Initcap(Txc_Desc) Txc_Desc, Txn_Salper, Pdn_Taxsplitper,Allowzerorate, "
            cncode += "Minrate,Maxrate,Txn_Cessper "
            cncode += " From ("
            If ipop = "O" Then
                ' Slno is numbered in the innermost query, before the search filter runs. After a
                ' search, the numbers keep their place in the full list and can have gaps.
                cncode += "SELECT ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pdc_desc ASC)  AS Slno ,nvl(VW_PRODESCRIPTION.PDC_RATEDIT,'N')PDC_RATEDIT,nvl(VW_PRODESCRIPTION.PDC_DEDCONS,'N')PDC_DEDCONS,  "
                cncode += " VW_PRODESCRIPTION.PD_CODE, "
                ' With "A", the alias is added to the description, plus the CPT code when one
                ' exists. For example, description X with alias Y gives "X (Y)", and with CPT 99
                ' it gives "X (Y) (99)". A CPT code of '0' is treated the same as a null one.
                If aliasbased = "A" Then
                    ' SCHEMEDETL is in the FROM list only when schemecode is non-empty, so that
                    ' condition has to be checked before SCHEMEDETL.SCHEME_DESC is used. When the
                    ' scheme has no description, decode falls back to PDC_DESC.
                    If schemeName = "Y" And schemecode <> "" Then
                        cncode += "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC)  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC)  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                    Else
                        cncode += "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                    End If
                Else
                    If schemeName = "Y" And schemecode <> "" Then
                        cncode += "decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC) PDC_DESC, "
                    Else
                        cncode += "VW_PRODESCRIPTION.PDC_DESC, "
                    End If
                End If
                ' With "C", the CPT code comes first, so CPT 99 with alias Y gives "99(Y)". With
                ' any other value the result is "(99)Y", and an alias without a CPT code is
                ' returned as it is.
                If aliasbased = "C" Then
                    cncode += "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                    cncode += "else (VW_PRODESCRIPTION.CPT_CODE || '(' || VW_PRODESCRIPTION.PDC_ALIAS || ')' )end  PDC_ALIAS,"
                Else
                    cncode += "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                    cncode += "else ('('  || VW_PRODESCRIPTION.CPT_CODE || ')' ||VW_PRODESCRIPTION.PDC_ALIAS )end  PDC_ALIAS,"
                End If
                cncode += "VW_PRODESCRIPTION.PDN_RATE,"
                cncode += "procategory.pc_code, "
                ' insured is 'Y' when the outer join finds a coverage row for the procedure.
                ' Without a scheme, constant columns keep the column set the same for the outer
                ' select.
                If schemecode <> "" Then
                    cncode += "decode(nvl(vw_SCHEMEOP.PD_CODE,'N'),'N','N','Y')insured,nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ,"
                    cncode += "vw_SCHEMEOP.SC_CODE,Nvl(vw_SCHEMEOP.Sc_Status,'N') Sc_Status,"
                Else
                    cncode += "'N' insured,'N' SC_APPROVALREQ,'' SC_CODE,'N' Sc_Status,"
                End If
                cncode += "procategory.PCC_DESC,"
                cncode += "nvl(VW_PRODESCRIPTION.CPT_CODE,' ') CPT_CODE,NVL(procategory.PCC_TYPE,'')PCC_TYPE,   "
                cncode += "nvl(VW_PRODESCRIPTION.PDC_TAXCODE,'') TAXCODE,TAX.TXC_DESC,NVL (TAX.TXN_SALPER, 0) TXN_SALPER,"
                cncode += "NVL(PDN_TAXSPLITPER,0) PDN_TAXSPLITPER, NVL(VW_PRODESCRIPTION.PDC_ALLOWZERORATE,'N') ALLOWZERORATE, "
                cncode += "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Txn_Cessper,0) Txn_Cessper "
                cncode += "FROM VW_PRODESCRIPTION ,procategory,progroup,TAX   "
                ' Tables are joined with commas, so every join condition has to appear in the
                ' WHERE clause below.
                If schemecode <> "" Then
                    cncode += ",SCHEMEDETL,vw_SCHEMEOP "
                End If
                cncode += " WHERE  "
                cncode += "procategory.pc_code =progroup.pc_code  "
                cncode += "and progroup.pg_code =VW_PRODESCRIPTION.pg_code   "
                cncode += "and VW_PRODESCRIPTION.PDC_STATUS = 'Y'  "
                cncode += "and VW_PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y'  "
                If schemecode <> "" Then
                    ' The (+) marker is Oracle's outer-join syntax, and it keeps procedures that
                    ' have no scheme row, with their scheme columns left null.
                    cncode += "and  SCHEMEDETl.PD_CODE(+)= VW_PRODESCRIPTION.PD_CODE   "
                    cncode += "and SCHEMEDETl.SC_CODE(+) = ? "
                    ls_command.Parameters.AddWithValue("?", schemecode)
                    cncode += "and vw_SCHEMEOP.PD_CODE(+)=VW_PRODESCRIPTION.PD_CODE  "
                    ' With schemeonly "Y", the (+) is dropped from SC_CODE, so the condition
                    ' becomes a plain filter and only procedures covered by the scheme remain.
                    If schemecode <> "" And schemeonly = "Y" Then
                        cncode += "and vw_SCHEMEOP.SC_CODE =  ?   "
                        ls_command.Parameters.AddWithValue("?", schemecode)
                        cncode += "AND DECODE(NVL(vw_SCHEMEOP.PD_CODE,'N'),'N','N','Y')='Y'"
                    Else
                        cncode += "and vw_SCHEMEOP.SC_CODE(+) =  ?   "
                        ls_command.Parameters.AddWithValue("?", schemecode)
                    End If
                    ' A Nothing mhcode is bound as an empty string rather than as a missing
                    ' parameter, which keeps the parameter count matched to the placeholders.
                    cncode += "AND vw_SCHEMEOP.SCC_MHCODE(+) =?   "
                    ls_command.Parameters.AddWithValue("?", If(mhcode, ""))
                End If
                cncode += "AND TAX.TX_CODE(+) = VW_PRODESCRIPTION.PDC_TAXCODE "
                ' pccode limits results to one category and adds its parameter only when the
                ' placeholder is appended.
                If pccode <> "" Then
                    cncode += " and procategory.pc_code =? "
                    ls_command.Parameters.AddWithValue("?", pccode)
                End If
                ' The MH_CODE filter applies whether or not a scheme was given, so its parameter
                ' comes after all the scheme parameters.
                cncode += "and VW_PRODESCRIPTION.MH_CODE=?  "
                ls_command.Parameters.AddWithValue("?", If(mhcode, ""))
            Else
                ' This branch mirrors the "O" branch, with four differences: there is no "C" alias
                ' form, ALLOWZERORATE is fixed, the RC_CODE filter is optional, and Sc_Status and
                ' SC_CODE come in a different order. That order does not matter because the outer
                ' select picks columns by name.
                cncode += "SELECT ROW_NUMBER() OVER (ORDER BY VW_PRODESCRIPTION.pdc_desc ASC)  AS Slno ,nvl(VW_PRODESCRIPTION.PDC_RATEDIT,'N')PDC_RATEDIT,nvl(VW_PRODESCRIPTION.PDC_DEDCONS,'N')PDC_DEDCONS,  "
                cncode += " VW_PRODESCRIPTION.PD_CODE, "
                If aliasbased = "A" Then
                    If schemeName = "Y" And schemecode <> "" Then
                        cncode += "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC)  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC)  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                    Else
                        cncode += "CASE WHEN NVL(VW_PRODESCRIPTION.CPT_CODE,'0')='0' THEN  (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||')') ELSE (VW_PRODESCRIPTION.PDC_DESC  || ' ('  || VW_PRODESCRIPTION.PDC_ALIAS ||') ('||VW_PRODESCRIPTION.CPT_CODE ||')') END AS PDC_DESC, "
                    End If
                Else
                    If schemeName = "Y" And schemecode <> "" Then
                        cncode += "decode(nvl(SCHEMEDETl.SCHEME_DESC,'0'),'0',VW_PRODESCRIPTION.PDC_DESC,SCHEMEDETl.SCHEME_DESC) PDC_DESC, "
                    Else
                        cncode += "VW_PRODESCRIPTION.PDC_DESC, "
                    End If
                End If
                cncode += "case when VW_PRODESCRIPTION.CPT_CODE is null then VW_PRODESCRIPTION.PDC_ALIAS  "
                cncode += "else ('('  || VW_PRODESCRIPTION.CPT_CODE || ')' ||VW_PRODESCRIPTION.PDC_ALIAS )end  PDC_ALIAS,VW_PRODESCRIPTION.PDN_RATE  , "
                cncode += "procategory.pc_code, "
                If schemecode <> "" Then
                    cncode += "decode(nvl(vw_SCHEMEIP.PD_CODE,'N'),'N','N','Y')insured,nvl(SC_APPROVALREQ,'N')SC_APPROVALREQ, "
                    cncode += "Nvl(vw_SCHEMEIP.Sc_Status,'N') Sc_Status,vw_SCHEMEIP.SC_CODE,"
                Else
                    cncode += "'N' insured,'N' SC_APPROVALREQ, "
                    cncode += "'N' Sc_Status,'' SC_CODE,"
                End If
                cncode += "procategory.PCC_DESC,"
                cncode += "nvl(VW_PRODESCRIPTION.CPT_CODE,' ') CPT_CODE,NVL(procategory.PCC_TYPE,'')PCC_TYPE,   "
                cncode += "nvl(VW_PRODESCRIPTION.PDC_TAXCODE,'') TAXCODE,TAX.TXC_DESC,NVL (TAX.TXN_SALPER, 0) TXN_SALPER,"
                ' Every procedure outside the "O" branch reports 'N' here, whatever its stored
                ' setting.
                cncode += "NVL(PDN_TAXSPLITPER,0) PDN_TAXSPLITPER, 'N' ALLOWZERORATE, "
                cncode += "Nvl(Pdn_Minimumrate,0) Minrate,Nvl(Pdn_Maximumrate,0) Maxrate,Nvl(Txn_Cessper,0) Txn_Cessper "
                cncode += "FROM VW_PRODESCRIPTION ,procategory,progroup,TAX   "
                If schemecode <> "" Then
                    cncode += ",SCHEMEDETL,vw_SCHEMEIP "
                End If
                cncode += " WHERE  "
                cncode += "procategory.pc_code =progroup.pc_code  "
                cncode += "and progroup.pg_code =VW_PRODESCRIPTION.pg_code   "
                cncode += "and VW_PRODESCRIPTION.PDC_STATUS = 'Y'  "
                cncode += "and VW_PRODESCRIPTION.PDC_REQINBILLSCRN = 'Y'  "
                If schemecode <> "" Then
                    cncode += "and  SCHEMEDETl.PD_CODE(+)= VW_PRODESCRIPTION.PD_CODE   "
                    cncode += "and SCHEMEDETl.SC_CODE(+) = ? "
                    ls_command.Parameters.AddWithValue("?", schemecode)
                    cncode += "and vw_SCHEMEIP.PD_CODE(+)=VW_PRODESCRIPTION.PD_CODE  "
                    If schemecode <> "" And schemeonly = "Y" Then
                        cncode += "and vw_SCHEMEIP.SC_CODE =  ?   "
                        ls_command.Parameters.AddWithValue("?", schemecode)
                        cncode += "AND DECODE(NVL(vw_SCHEMEIP.PD_CODE,'N'),'N','N','Y')='Y'"
                    Else
                        cncode += "and vw_SCHEMEIP.SC_CODE(+) =  ?   "
                        ls_command.Parameters.AddWithValue("?", schemecode)

                    End If
                    ' The rccode filter is only applied in this branch and only together with a
                    ' scheme. Its outer-join form keeps uncovered procedures unless schemeonly is
                    ' "Y".
                    If rccode <> "" Then
                        cncode += "AND vw_SCHEMEIP.RC_CODE(+) =?   "
                        ls_command.Parameters.AddWithValue("?", rccode)
                    End If
                    cncode += "AND vw_SCHEMEIP.SCC_MHCODE(+) =?   "
                    ls_command.Parameters.AddWithValue("?", If(mhcode, ""))
                End If
                cncode += "AND TAX.TX_CODE(+) = VW_PRODESCRIPTION.PDC_TAXCODE "
                If pccode <> "" Then
                    cncode += " and procategory.pc_code =? "
                    ls_command.Parameters.AddWithValue("?", pccode)
                End If
                cncode += "and VW_PRODESCRIPTION.MH_CODE =?  "
                ls_command.Parameters.AddWithValue("?", If(mhcode, ""))
            End If

            ' The outlet filter is added after either branch's conditions, still inside the
            ' innermost select, so its parameter follows the MH_CODE parameter.
            If cItemStatus = "Y" Then
                cncode += "  AND (VW_PRODESCRIPTION.OU_CODE = ?) "
                ls_command.Parameters.AddWithValue("?", If(oucode, ""))
            End If

            ' This closes the innermost subquery, and the conditions after it work on the aliased
            ' column names.
            cncode += " ) "

            ' The search value is upper-cased but the columns are not, so a row matches only when
            ' its stored description or code contains the upper-case text. A Nothing searchval
            ' would throw here and lead to a Nothing result.
            If searchval.Trim.Length > 0 Then
                cncode += " Where (Pdc_Desc Like '%' || ? || '%'"
                ls_command.Parameters.AddWithValue("?", searchval.ToUpper)
                cncode += " OR Pd_Code Like '%' || ? || '%')  "
                ls_command.Parameters.AddWithValue("?", searchval.ToUpper)

                ' instr puts rows that contain the term earlier in the description first. For
                ' search "CT", "CT SCAN" (position 1) sorts before "HEAD CT" (position 6). Rows
                ' that matched only on Pd_Code get position 0 and sort ahead of both.
                cncode += "Order By instr(Pdc_Desc,?),Pdc_Desc Asc "
                ls_command.Parameters.AddWithValue("?", searchval.ToUpper)
            Else
                cncode += "Order By Pdc_Desc Asc "
            End If
            ' Rownum is applied in the outer query after the sort below it, so the 50 rows
            ' returned are the first 50 in sorted order.
            cncode += ") where Rownum <= 50  "
            ls_command.CommandText = cncode
            ' Load reads every row before the Using block disposes the reader.
            Using rdDReader As OleDbDataReader = ls_command.ExecuteReader
                oDTTable.Load(rdDReader)
            End Using
            ocnConnection.Close()
            Return oDTTable
        Catch Ex As Exception
            ' The method and type names and the request URL are logged together with the
            ' exception. Returning Nothing instead of rethrowing means callers cannot see the
            ' cause.
            ocnObject.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' The Finally block disposes the command and the connection on both the success path
            ' and the failure path.
            ls_command.Dispose()
            ocnConnection.Dispose()
        End Try
    End Function
#End Region


#Region "Commandline"

#End Region

End Class
