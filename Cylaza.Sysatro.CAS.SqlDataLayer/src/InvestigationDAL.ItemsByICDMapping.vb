' Reads billable investigation items from an Oracle database over OleDb and looks up a patient's
' past orders of one item. GetItemsByICDMapping builds a single SQL string from its arguments, the
' session's hospital code and a clinical schema prefix, then loads the rows into a DataTable. The
' query keeps only items mapped to the given ICD codes. GetProcedureDate follows the same steps:
' open a connection from AppSettings, set the shared sClinicalUser field before building SQL, read
' the rows into a table and close. Both methods log any exception and return Nothing, and both
' dispose the command and connection in Finally.
Imports System.Data.OleDb
Imports System.Reflection
Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.InvestigationDto
Imports System.Web

Partial Public Class InvestigationDAL

    ''' <summary>
    ''' The function has no As clause, so it returns Object. Callers get a DataTable on success and
    ''' Nothing after any exception. A non-empty DoCode selects the doctor-aware query, which
    ''' outer-joins drprocedure for favourites and defaults. Otherwise a plainer query marks every
    ''' item as not default and not favourite.
    ''' </summary>
    Function GetItemsByICDMapping(ByVal ICDList As List(Of String), ByVal InvType As InvestigationType, Optional ByVal DoCode As String = "", Optional ByVal bFavourites As Boolean = True, Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal ListSchemeStateY As Boolean = False, Optional ByVal ConsultType As String = "O")
        Dim AppSet As New AppSettings

        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand

        Dim dtProcedure As New DataTable

        Dim sSQL As String = ""
        Dim sInv As String = ""

        Dim sProcCode As String

        Try


            oConnection.ConnectionString = AppSet.GetConnectionString
            oConnection.Open()
            ' sClinicalUser is class-level state used as a schema prefix in the SQL below, so it
            ' must be set before any string is built.
            sClinicalUser = AppSet.GetClinicalUser

            oCommand.Connection = oConnection

            ' sInv is the type name compared against CLINICALPROCCODE. The value "ALL" skips that
            ' filter.
            sInv = GetInvestTypeString(InvType)

            If DoCode.Length > 0 Then



                sSQL = "select * from ( SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode, "
                If DoCode <> (Nothing) Then
                    ' The scalar subquery reads this doctor's display setting at the session
                    ' hospital. 'Y' shows pdc_cptdesc. Any other value, or no settings row (a null
                    ' result), falls back to PDC_DESC.
                    sSQL += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') " +
                                   "FROM " + sClinicalUser + "pharmacysettings " +
                                   "WHERE do_code='" + Replace(DoCode, "'", "''") + "'" +
                                   "    AND PHC_MHCODE   ='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "'" +
                                   "),'Y',pdc_cptdesc,PDC_DESC) Description,"
                Else
                    sSQL += "     PDC_DESC Description,"
                End If

                ' Maps the procedure category to a numeric TYPE: LAB 1, RADIOLOGY 2, PROCEDURE 3,
                ' TREATMENT 4. Any other category gets null.
                sSQL += "         DECODE (PDESC.CLINICALPROCCODE, "
                sSQL += "                 'LAB', 1, "
                sSQL += "                 'RADIOLOGY', 2, "
                sSQL += "                 'TREATMENT', 4, "
                sSQL += "                 'PROCEDURE', 3) "
                sSQL += "            TYPE, "
                sSQL += "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                ' favourite is 'Y' only when the outer join found a drprocedure row for this
                ' doctor. DefSelect is 'N' when no such row exists.
                sSQL += "         nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT , decode(drprocedure.do_code,null,'N','Y') favourite,"

                If SchemeCode.Length > 0 Then
                    sSQL += "      Scheme.sc_CODE SchemeCode,"
                    sSQL += "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired,"
                    ' When a scheme row matched, Scheme is 'I' for insured callers and 'Y'
                    ' otherwise. When none matched, Scheme is 'N'.
                    sSQL += "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                    ' The scheme rate is the OP rate less its discount percentage. For example,
                    ' OPRATE 200 with DISCOUNTPER 10 gives 200 - (10*200)/100 = 180. With no
                    ' scheme row, the item's own PDN_RATE is used.
                    sSQL += "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate,nvl(Scheme.SC_STATUS,'N') as SchemeStatus "
                Else
                    ' Without a scheme, constant columns keep the same column set as the scheme
                    ' branch, so callers can read either result the same way.
                    sSQL += "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme,PDESC.PDN_RATE Rate,'N' as SchemeStatus "
                End If
                sSQL += "   ,nvl(PDN_REPEATDURATION,0) Duration "
                sSQL += "    FROM VW_PRODESCRIPTION PDESC,PROGROUP PGRP,PROCATEGORY PCAT,drprocedure,billcounter b    "
                If SchemeCode.Length > 0 Then
                    sSQL += "        , schemeop scheme "
                End If
                sSQL += "   WHERE     b.ou_code = PDESC.ou_code "
                sSQL += "         AND drprocedure.pd_code(+)= PDESC.pd_code "
                ' The (+) marks keep every item even when this doctor has no drprocedure row.
                ' Single quotes in the code are doubled so the value stays inside the literal.
                sSQL += "         AND drprocedure.do_code (+)= '" + Replace(DoCode, "'", "''") + "' "
                sSQL += "         AND PDESC.pg_code = PGRP.pg_Code "
                sSQL += "         AND PGRP.pc_Code = PCAT.pc_Code "
                ' The hospital code comes from the current HTTP session. An HttpContext must
                ' therefore exist when this runs.
                sSQL += "         AND PDESC.mh_code = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "

                If SchemeCode.Length > 0 Then
                    sSQL += "     AND Pdesc.pd_code=Scheme.pd_code(+) "
                    sSQL += "     AND Pdesc.mh_code=Scheme.scc_mhcode(+) "
                    sSQL += "      AND Scheme.sc_CODE(+)='" + Replace(SchemeCode, "'", "''") + "'"
                    ' Without (+), the nvl test drops items that lack an active scheme row. The
                    ' outer-join form keeps all items and attaches only active scheme rows.
                    If ListSchemeStateY Then
                        sSQL += "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    Else
                        sSQL += "      AND Scheme.SC_STATUS(+)='Y'"
                    End If

                End If


                If sInv <> "ALL" Then
                    sSQL += " AND PDESC.CLINICALPROCCODE = '" + sInv + "' "
                End If
                sSQL += "         AND pdc_status = 'Y' "
                sSQL += "         AND PDESC.PDC_REQINBILLSCRN = 'Y' "
                ' Keeping only rows where the doctor join matched limits the list to this doctor's
                ' favourites.
                If bFavourites Then
                    sSQL += "    AND decode(drprocedure.do_code,null,'N','Y')='Y'"
                End If


                ' The filter is matched case-insensitively against description, CPT code and alias
                ' joined by spaces. It uses the same description expression the doctor branch
                ' displays.
                If sFilter.Length > 0 Then
                    sSQL += " AND upper("
                    If DoCode.Length > 0 Then
                        sSQL += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " + sClinicalUser + "pharmacysettings WHERE do_code='" + Replace(DoCode, "'", "''") + "'" +
                                    "    AND PHC_MHCODE   ='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "'),'Y',pdc_cptdesc,PDC_DESC) "
                    Else
                        sSQL += "  PDC_DESC"
                    End If

                    sSQL += " || ' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" + sFilter.Replace("'", "''").ToUpper() + "%' "
                End If
                ' Restricting the outer-joined drprocedure rows to one consult type means entries
                ' for other consult types neither mark favourites nor set defaults. The type
                ' defaults to "O".
                sSQL += " and drprocedure.DPC_CONSULTTYPE(+)='" + Replace(ConsultType, "'", "''") + "'"
                ' Ordering is by the doctor's rank, with unranked items taken as 0, and then by
                ' displayed description. The trailing parenthesis closes the inner select.
                sSQL += " ORDER BY nvl(DRPROCEDURE.Dr_RANK,0),  "


                If DoCode.Length > 0 Then
                    sSQL += "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " + sClinicalUser + "pharmacysettings WHERE do_code='" + Replace(DoCode, "'", "''") + "'" +
                                   "    AND PHC_MHCODE   ='" & Replace(CStr(HttpContext.Current.Session("HOCODE")), "'", "''") & "'),'Y',pdc_cptdesc,PDC_DESC)), "
                Else

                    sSQL += "  PDC_DESC),"

                End If
                ' The outer query joins the inner rows to icdproc on the PDCode alias. An item
                ' mapped to several of the listed ICD codes appears once per matching mapping row.
                sSQL += " icdproc where icdproc.pd_code=PDCode" +
                        " and icdproc.ic_code  in ("

                Dim iCtr As Integer = 0
                ' The first code is written without a comma and later ones with a leading comma.
                ' Each code is trimmed and quote-doubled, so {" A10 ","B2"} becomes 'A10','B2'.
                For Each sProcCode In ICDList
                    If iCtr = 0 Then
                        sSQL += "'" + Replace(sProcCode.Trim, "'", "''") + "'"
                        iCtr = 1
                    Else
                        sSQL += ",'" + Replace(sProcCode.Trim, "'", "''") + "'"
                    End If
                Next
                sSQL += " )"
            Else

                ' The branch with no doctor joins no drprocedure. It returns fixed 'N' for
                ' DefSelect and favourite so that the columns match the doctor branch.
                sSQL = "select * from ( SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode,  "
                sSQL += " PDC_DESC Description, "
                sSQL += "         DECODE (PDESC.CLINICALPROCCODE, "
                sSQL += "                 'LAB', 1, "
                sSQL += "                 'RADIOLOGY', 2, "
                sSQL += "                 'TREATMENT', 4, "
                sSQL += "                 'PROCEDURE', 3) "
                sSQL += "            TYPE, "
                sSQL += "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                sSQL += "         'N' DefSelect,PDESC.CPT_CODE CPT,'N' favourite,   "

                If SchemeCode.Length > 0 Then
                    sSQL += "      Scheme.sc_CODE SchemeCode, "
                    sSQL += "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired, "
                    sSQL += "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme, "
                    sSQL += "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate,nvl(Scheme.SC_STATUS,'N') as SchemeStatus "
                Else
                    sSQL += "      '' SchemeCode, "
                    sSQL += "      'N' ApprovalRequired, "
                    sSQL += "      'N' Scheme,       "
                    sSQL += "      PDESC.PDN_RATE Rate,'N' as SchemeStatus "
                End If
                sSQL += "   ,nvl(PDN_REPEATDURATION,0) Duration "
                sSQL += "    FROM VW_PRODESCRIPTION PDESC,   PROGROUP PGRP,  "
                sSQL += "         PROCATEGORY PCAT,  billcounter b"

                If SchemeCode.Length > 0 Then
                    sSQL += "   , schemeop scheme  "
                End If


                sSQL += "   WHERE     b.ou_code = PDESC.ou_code           "
                sSQL += "         AND PDESC.pg_code = PGRP.pg_Code  "
                sSQL += "         AND PGRP.pc_Code = PCAT.pc_Code  "
                sSQL += "         AND PDESC.mh_code = '" & Replace(CStr(HttpContext.Current.Session("HoCode")), "'", "''") & "' "

                If SchemeCode.Length > 0 Then
                    sSQL += "     AND Pdesc.pd_code=Scheme.pd_code(+)  "
                    sSQL += "     AND Pdesc.mh_code=Scheme.scc_mhcode(+) "
                    sSQL += "      AND Scheme.sc_CODE(+)='" + Replace(SchemeCode, "'", "''") + "' "

                    If ListSchemeStateY Then
                        sSQL += "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    Else
                        sSQL += "      AND Scheme.SC_STATUS(+)='Y'"
                    End If

                End If

                If sInv <> "ALL" Then
                    sSQL += "         AND PDESC.CLINICALPROCCODE = '" + sInv + "'  "
                End If
                sSQL += "         AND pdc_status = 'Y'  "
                sSQL += "         AND PDESC.PDC_REQINBILLSCRN = 'Y'  "
                ' Here the filter is always applied. An empty sFilter yields LIKE '%%', which
                ' matches every row because the concatenation with spaces is never null.
                sSQL += "         AND upper(PDC_DESC || ' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" + sFilter.Replace("'", "''").ToUpper() + "%'  "

                ' This branch orders the inner rows by pdc_cptdesc, not by rank.
                sSQL += " ORDER BY pdc_cptdesc ),icdproc where icdproc.pd_code=PDCode " +
                " and icdproc.ic_code  in ("

                Dim iCtr As Integer = 0
                For Each sProcCode In ICDList
                    If iCtr = 0 Then
                        sSQL += "'" + Replace(sProcCode.Trim, "'", "''") + "'"
                        iCtr = 1
                    Else
                        sSQL += ",'" + Replace(sProcCode.Trim, "'", "''") + "'"
                    End If
                Next
                sSQL += " )"

            End If


            oCommand.CommandText = sSQL
            ' The Using block closes the reader once Load has copied the rows. The connection is
            ' then closed before the table is returned.
            Using drProcedure As OleDbDataReader = oCommand.ExecuteReader
                dtProcedure.Load(drProcedure)
            End Using
            oConnection.Close()

            Return dtProcedure

        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the
            ' current request URL. The Nothing return is the only failure signal callers receive.
            AppSet.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Disposal runs on both the success and the failure path, including after the explicit
            ' Close.
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists every recorded order of one procedure for one patient, newest first. Each row gives
    ''' the visit date formatted as dd/mm/yyyy, the doctor's name, the procedure name and the
    ''' hospital description.
    ''' </summary>
    Function GetProcedureDate(ByVal PT_NO As String, ByVal PD_CODE As String) As DataTable
        Dim AppSet As New AppSettings

        Dim oConnection As New OleDbConnection
        Dim oCommand As New OleDbCommand

        Dim sSQL As String = ""
        Dim sRes As String = ""
        Dim dtResults As New DataTable

        Try

            oConnection.ConnectionString = AppSet.GetConnectionString
            oConnection.Open()
            sClinicalUser = AppSet.GetClinicalUser

            oCommand.Connection = oConnection

            sSQL = " SELECT to_char(A.VSD_DATE,'dd/mm/yyyy') Pddate, doctor.DOC_NAME Doctor,  prodescription.PDC_DESC PdName,MH.MHC_DESC "
            ' The consult and investigation tables carry the clinical schema prefix, while
            ' prodescription, doctor and MultiHospital are used unprefixed. All joins are inner,
            ' so an order whose doctor or hospital row is missing is left out.
            sSQL += "    FROM " + sClinicalUser + "OPPATIENTCONSULT A, " + sClinicalUser + "OPPATIENTINVGST B,   prodescription, doctor,MultiHospital MH "
            sSQL += "      WHERE    A.OPN_KEY = B.OPN_KEY  AND A.OPC_MHCODE =MH.MH_CODE"
            ' Patient number and procedure code are quote-doubled before being placed into the
            ' literal.
            sSQL += " AND B.PT_NO = '" + Replace(PT_NO, "'", "''") + "' "

            sSQL += " AND  B.PD_CODE = '" + Replace(PD_CODE, "'", "''") + "' "
            sSQL += " AND  B.PD_CODE = prodescription.PD_CODE "
            sSQL += " AND  B.DO_CODE = doctor.DO_CODE "
            ' The sort uses the raw VSD_DATE value, not the formatted text, so the order is
            ' chronological rather than by day-first string.
            sSQL += " order by A.VSD_DATE desc "

            oCommand.CommandText = sSQL
            Using drResults As OleDbDataReader = oCommand.ExecuteReader
                dtResults.Load(drResults)
            End Using
            oConnection.Close()

            Return dtResults

        Catch ex As Exception
            ' As in the first method, failures are logged with the request URL and surface to
            ' callers only as Nothing.
            AppSet.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand.Dispose()
            oConnection.Dispose()
        End Try

    End Function


End Class
