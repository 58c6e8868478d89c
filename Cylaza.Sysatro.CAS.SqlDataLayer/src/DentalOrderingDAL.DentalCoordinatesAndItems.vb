' Reads dental chart coordinates, tooth master and detail rows, dental categories and orderable
' dental procedures from the database. Every method opens its own connection from AppSettings,
' builds its SQL text, binds the values and loads the reader into a DataTable. The image-map
' variant instead turns the rows into one markup string. Connection and command are disposed in
' Finally, and any exception is logged through AppSettings.SaveTextToFile and returned as Nothing,
' so callers must test for Nothing. Hospital filtering reads HoCode from the ASP.NET session, so
' these methods expect an active HttpContext.
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web
Imports System.Data.OracleClient
Imports System.Linq

Partial Public Class DentalOrderingDAL

    ''' <summary>
    ''' Returns the active PRODENTALCOORDS rows; an empty Type returns every active row, otherwise
    ''' only rows whose PCC_TYPE equals Type.
    ''' </summary>
    Public Function GetExmTrtDentalCoordsMst(Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection

        cmd = New OleDbCommand
        Dim objDataTable As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            sqlstring = " SELECT PC_SLNO,PCC_CODE,PCC_DESC,PCC_COORDINATE,PCC_TYPE "
            sqlstring = sqlstring & " FROM  PRODENTALCOORDS "
            sqlstring = sqlstring & " WHERE  PCC_STATUS='Y'"
            ' The condition and its positional value are added together, so the single "?" in the
            ' text and the parameter count always match.
            If Type <> "" Then
                sqlstring = sqlstring & "AND PCC_TYPE=?"
                cmd.Parameters.AddWithValue("?", Type)
            End If

            cmd.CommandText = sqlstring

            ' DataTable.Load reads the whole result, and the Using block closes the reader before
            ' the connection is closed.
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using

            conn.Close()
            Return objDataTable
        Catch ex As Exception
            ' Building this message reads HttpContext.Current.Request, so outside a web request
            ' the catch block itself would throw instead of returning Nothing.
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, so the command and connection are
            ' released even when Close was never reached.
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Produces one string of HTML area tags for an image map, one tag per active coordinate row,
    ''' using the Oracle provider instead of OleDb; on error it returns Nothing.
    ''' </summary>
    Public Function GetExmTrtDentalCoordsMstHtml(Optional ByVal Type As String = "") As String
        Dim objAppSettings As New AppSettings
        Dim cmd As OracleCommand
        Dim conn As New OracleConnection

        cmd = New OracleCommand
        Dim objDataTable As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""
        Dim sReturn As String
        Dim sCoordinates As String

        sCoordinates = ""
        Try
            ' This connection string comes from GetConnectionStringForFunc and is used with
            ' OracleConnection, not the OleDb string the other methods use.
            conn.ConnectionString = objAppSettings.GetConnectionStringForFunc
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            ' xmlagg concatenates one text node per matching row, ordered by PCC_CODE, and each
            ' node ends with a space. rtrim then strips any trailing commas and spaces from the
            ' joined CLOB.
            sqlstring = " select rtrim (xmlagg (xmlelement (e, "
            ' Key is the description with spaces removed, so "Upper Left" gives Key="UpperLeft".
            ' The id and data-pdCode attributes both carry PCC_CODE, and AreaName keeps the
            ' description unchanged.
            sqlstring = sqlstring & "'<area Key=""'|| REPLACE(PCC_DESC, ' ', '') || '"" id=""' || PCC_CODE || '"" AreaName=""' || PCC_DESC || '"" data-pdCode=""' || PCC_CODE || '"" shape=""poly"" value=""1"" ' "
            ' NVL turns a null coordinate into an empty value, and REPLACE removes every "x,x"
            ' substring from the coords text before it is placed in the tag.
            sqlstring = sqlstring & "|| 'slno=""' || PC_SLNO || '"" coords=""' || REPLACE(NVL(PCC_COORDINATE,''),'x,x', '') || "
            sqlstring = sqlstring & "'"" ondrop=""dropTeeth(event)"" ondragover=""allowDropTeeth(event)"" href=""#"" />' || ' ').extract ('//text()') ORDER BY PCC_CODE).getclobval(), ', ') AREAMAP"
            sqlstring = sqlstring & " FROM  PRODENTALCOORDS "
            sqlstring = sqlstring & " WHERE  PCC_STATUS='Y'"
            If Type <> "" Then
                ' The Oracle provider binds by name, so the :PCC_TYPE placeholder pairs with the
                ' parameter named PCC_TYPE rather than by position.
                sqlstring = sqlstring & "AND PCC_TYPE=:PCC_TYPE"
                cmd.Parameters.AddWithValue("PCC_TYPE", Type)
            End If
            cmd.CommandText = sqlstring

            Using dr As OracleDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using
            ' An aggregate with no GROUP BY yields one row, so Rows(0) holds the whole map; a
            ' space is appended after it.
            sCoordinates = objDataTable.Rows(0)("AREAMAP").ToString & " "
            ' xmlelement escapes the markup built in the query as text, so these entities are
            ' turned back into tags here. Only &lt;, &gt; and &quot; are restored.
            sCoordinates = sCoordinates.Replace("&lt;", "<")
            sCoordinates = sCoordinates.Replace("&gt;", ">")
            sCoordinates = sCoordinates.Replace("&quot;", """")

            conn.Close()
            ' The returned text is the unescaped markup, for example "<area Key=... coords=...
            ' href="#" /> ".
            sReturn = sCoordinates

            Return sReturn
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Despite the parameter name, Type is compared with PDC_CODE in PRODENTALMAST, and only active
    ''' rows are returned.
    ''' </summary>
    Public Function GetDentalCoordsMst(Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection

        cmd = New OleDbCommand
        Dim objDataTable As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            sqlstring = " select pd_code,pdc_desc,pdc_alias,pdc_coordinate  "
            sqlstring = sqlstring & " from  PRODENTALMAST "
            sqlstring = sqlstring & " WHERE  PDC_STATUS='Y' AND PDC_CODE=?"
            ' If(Type, "") replaces Nothing with an empty string, so the bound value is never a
            ' null reference.
            cmd.Parameters.AddWithValue("?", If(Type, ""))

            cmd.CommandText = sqlstring

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using

            conn.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the active detail rows in PRODENTALDETL whose master row in PRODENTALMAST has
    ''' PDC_CODE equal to Type.
    ''' </summary>
    Public Function GetDentalCoordsDet(Optional ByVal Type As String = "") As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection

        cmd = New OleDbCommand
        Dim objDataTable As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            ' Tooth and TOOTHNO come from the master row, so every detail row carries the
            ' description and alias of its parent tooth.
            sqlstring = " select DET.pd_slno,DET.pd_code,DET.pdc_desc,DET.pdc_alias,DET.pdc_coordinate,MST.PDC_DESC Tooth,MST.PDC_ALIAS TOOTHNO  "
            sqlstring = sqlstring & " from  PRODENTALDETL DET, PRODENTALMAST MST "
            ' Only the detail status is tested here; the master row's PDC_STATUS is not checked.
            sqlstring = sqlstring & " WHERE  MST.PD_CODE=DET.PD_CODE AND DET.PDC_STATUS='Y' AND MST.PDC_CODE=? "
            cmd.Parameters.AddWithValue("?", If(Type, ""))

            cmd.CommandText = sqlstring

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using

            conn.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the active dental categories for the hospital code held in the session.
    ''' </summary>
    Public Function GetDentalCategory() As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection

        cmd = New OleDbCommand
        Dim objDataTable As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""
        Try
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn

            sqlstring = " SELECT DC_CODE,DCC_DESC,DCC_ALIAS FROM DENTALCATMAST "
            sqlstring = sqlstring & " WHERE DCC_STATUS='Y'"


            sqlstring = sqlstring & "AND DCC_MHCODE=? "
            ' Convert.ToString turns a missing session value into an empty string rather than
            ' Nothing.
            cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))


            cmd.CommandText = sqlstring

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using

            conn.Close()
            Return objDataTable
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds one of two procedure queries: a doctor-aware one when DoCode is not empty, and a
    ''' plain one otherwise. It returns the distinct result rows, or Nothing on error. A Nothing
    ''' DoCode, SchemeCode or sFilter throws inside the Try, which also ends in Nothing.
    ''' </summary>
    Public Function GetItems(Optional ByVal dcCode As String = "", Optional ByVal DoCode As String = "",
                             Optional ByVal bFavourites As Boolean = True,
                             Optional ByVal SchemeCode As String = "", Optional ByVal Insured As Boolean = False, Optional ByVal sFilter As String = "", Optional ByVal ListSchemeStateY As Boolean = False, Optional ByVal ConsultType As String = "O", Optional ByVal LoadDeptWisePrcd As Boolean = False, Optional ByVal InsSlNo As String = "")
        Dim objAppSettings As New AppSettings
        Dim cmd As OleDbCommand
        Dim conn As New OleDbConnection

        cmd = New OleDbCommand
        Dim objDataTable As New DataTable
        Dim objDataTableTemp As New DataTable

        Dim sqlstring As String = ""
        Dim sFromClause As String = ""

        Dim FilterText() As String
        Dim ProcTypeDesc As String = ""

        Try
            ' Split() with no arguments splits on white space, so "root canal" becomes two words
            ' and each must match.
            FilterText = sFilter.Split()
            conn.ConnectionString = objAppSettings.GetConnectionString
            conn.Open()
            sClinicalUser = objAppSettings.GetClinicalUser

            cmd.Connection = conn
            ProcTypeDesc = "ALL"

            ' OleDb binds "?" placeholders by position, so in both branches every AddWithValue
            ' call must come in the same order as its "?" appears in the SQL text.
            If DoCode.Length > 0 Then
                sqlstring = " SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode, "

                If DoCode <> Nothing Then
                    ' The description is chosen per doctor and hospital: pdc_cptdesc when
                    ' PSC_SHOWCPTDESC is 'Y', otherwise PDC_DESC. sClinicalUser is placed directly
                    ' in front of the table name with no separator added.
                    sqlstring = sqlstring & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                    cmd.Parameters.AddWithValue("?", DoCode)
                    sqlstring = sqlstring & "    AND PHC_MHCODE   =?),'Y',pdc_cptdesc,PDC_DESC) Description,"
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HOCODE")))
                Else
                    sqlstring = sqlstring & "     PDC_DESC Description,"
                End If

                ' Maps LAB to 1, RADIOLOGY to 2, PROCEDURE to 3 and TREATMENT to 4; any other
                ' CLINICALPROCCODE gives a null TYPE.
                sqlstring = sqlstring & "         DECODE (PDESC.CLINICALPROCCODE, "
                sqlstring = sqlstring & "                 'LAB', 1, "
                sqlstring = sqlstring & "                 'RADIOLOGY', 2, "
                sqlstring = sqlstring & "                 'TREATMENT', 4, "
                sqlstring = sqlstring & "                 'PROCEDURE', 3) "
                sqlstring = sqlstring & "            TYPE, "
                sqlstring = sqlstring & "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                ' Because drprocedure is outer-joined, favourite is 'Y' only when this doctor has
                ' a matching drprocedure row, and DefSelect falls back to 'N'.
                sqlstring = sqlstring & "         nvl(drprocedure.DEFVAL,'N') DefSelect,PDESC.CPT_CODE CPT , decode(drprocedure.do_code,null,'N','Y') favourite,"


                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "      Scheme.sc_CODE SchemeCode,"
                    sqlstring = sqlstring & "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired,"
                    ' Scheme is 'N' when no scheme row matched. Otherwise it is 'I' for insured
                    ' callers and 'Y' for others; the IIf chooses a fixed literal, not user input.
                    sqlstring = sqlstring & "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme,"
                    ' A matched scheme rate is the OP rate less its discount percentage, for
                    ' example 200 - (10 * 200) / 100 = 180. With no scheme row, the procedure's
                    ' PDN_RATE is used.
                    sqlstring = sqlstring & "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate,nvl(Scheme.SC_STATUS,'N') as SchemeStatus,PDESC.PDC_REPTYPE REPORTTYPE  "
                Else
                    sqlstring = sqlstring & "      '' SchemeCode,'N' ApprovalRequired,'N' Scheme,PDESC.PDN_RATE Rate,'N' as SchemeStatus,PDESC.PDC_REPTYPE REPORTTYPE  "
                End If


                ' DENTALPROCMAPPING is an inner join, so only procedures mapped to a dental
                ' category can be returned.
                sqlstring = sqlstring & "    FROM VW_PRODESCRIPTION PDESC,PROGROUP PGRP,PROCATEGORY PCAT,drprocedure,billcounter b,DENTALPROCMAPPING DPCM    "

                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "        , schemeop scheme "
                End If

                ' The department tables are joined only when favourites are off and
                ' department-wise loading is on; the matching WHERE and ORDER BY parts below use
                ' the same condition.
                If Not (bFavourites) And LoadDeptWisePrcd Then
                    sqlstring = sqlstring & "        ,  deptprocedure,SPECIALITY,DOCTOR "
                End If

                sqlstring = sqlstring & "   WHERE     b.ou_code = PDESC.ou_code "
                ' The (+) markers make drprocedure an outer join, so procedures the doctor has not
                ' saved still appear unless bFavourites filters them out.
                sqlstring = sqlstring & "         AND drprocedure.pd_code(+)= PDESC.pd_code "

                sqlstring = sqlstring & "         AND drprocedure.do_code (+)= ? "
                cmd.Parameters.AddWithValue("?", DoCode)

                sqlstring = sqlstring & "         AND PDESC.pg_code = PGRP.pg_Code "
                sqlstring = sqlstring & "         AND PGRP.pc_Code = PCAT.pc_Code "
                sqlstring = sqlstring & "         AND PDESC.mh_code = ? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

                sqlstring = sqlstring & "         AND PDESC.PD_CODE = DPCM.PD_CODE"
                ' dcCode is a comma-separated list, and one "?" is generated per entry for the IN
                ' list.
                If dcCode <> "" Then
                    Dim dcCodes As String() = dcCode.Split(","c)
                    sqlstring = sqlstring & "         AND DPCM.DC_CODE IN (" & String.Join(",", Enumerable.Repeat("?", dcCodes.Length).ToArray()) & ") "
                    For Each sDcCode As String In dcCodes
                        ' Spaces and single quotes are trimmed from each entry, so "'A', 'B'" and
                        ' "A,B" bind the same two values.
                        cmd.Parameters.AddWithValue("?", sDcCode.Trim().Trim("'"c))
                    Next
                End If

                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "     AND Pdesc.pd_code=Scheme.pd_code(+) "
                    sqlstring = sqlstring & "     AND PDESC.mh_code =scheme.SCC_MHCODE(+) "

                    sqlstring = sqlstring & "      AND Scheme.sc_CODE(+)=?"
                    cmd.Parameters.AddWithValue("?", SchemeCode)
                    sqlstring = sqlstring & "  AND scheme.SCC_MHCODE(+) = ? "
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))

                    ' With ListSchemeStateY, the nvl test has no (+), so only procedures with an
                    ' active scheme row survive. Otherwise SC_STATUS(+)='Y' keeps every procedure
                    ' and only ignores inactive scheme rows.
                    If ListSchemeStateY Then
                        sqlstring = sqlstring & "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    Else
                        sqlstring = sqlstring & "      AND Scheme.SC_STATUS(+)='Y'"
                    End If

                End If

                If ProcTypeDesc <> "ALL" Then
                    sqlstring = sqlstring & " AND PDESC.CLINICALPROCCODE = ? "
                    cmd.Parameters.AddWithValue("?", ProcTypeDesc)
                End If
                sqlstring = sqlstring & "         AND pdc_status = 'Y' "
                sqlstring = sqlstring & "         AND PDESC.PDC_REQINBILLSCRN = 'Y' "


                ' Restricts the list to procedures that have a drprocedure row for this doctor.
                If bFavourites Then
                    sqlstring = sqlstring & "    AND decode(drprocedure.do_code,null,'N','Y')='Y'"
                End If
                ' Keeps only procedures listed for the department of the doctor's speciality and
                ' for the given consult type.
                If Not (bFavourites) And LoadDeptWisePrcd Then
                    sqlstring = sqlstring & " AND DECODE(deptprocedure.DP_CODE,NULL,'N','Y')='Y'"
                    sqlstring = sqlstring & " AND DEPTPROCEDURE.DPC_CONSULTTYPE(+)=?"
                    cmd.Parameters.AddWithValue("?", If(ConsultType, ""))
                    sqlstring = sqlstring & " AND DEPTPROCEDURE.pd_code(+) = PDESC.pd_code"

                    sqlstring = sqlstring & " AND DOCTOR.DO_CODE(+)=?"
                    cmd.Parameters.AddWithValue("?", DoCode)
                    sqlstring = sqlstring & " AND DOCTOR.SP_CODE=SPECIALITY.SP_CODE"
                    sqlstring = sqlstring & " AND SPECIALITY.DP_CODE=DEPTPROCEDURE.DP_CODE"
                End If

                ' Each filter word adds its own LIKE test, all joined with AND, and every word
                ' also adds two positional values for the description subquery.
                If sFilter.Length > 0 Then
                    sqlstring = sqlstring & "         AND ( "
                    For i As Integer = 0 To FilterText.Count - 1
                        If i > 0 Then
                            sqlstring = sqlstring & " AND "
                        End If

                        sqlstring = sqlstring & "    upper(   "

                        sqlstring = sqlstring & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                        cmd.Parameters.AddWithValue("?", DoCode)
                        sqlstring = sqlstring & "    AND PHC_MHCODE   =?),'Y',pdc_cptdesc,PDC_DESC) "
                        cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HOCODE")))

                        ' A word is upper-cased and its quotes are doubled before it is placed in
                        ' the LIKE. For example, "crown" yields LIKE '%CROWN%' against the
                        ' description, CPT code and alias together.
                        sqlstring = sqlstring & " ||' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" & FilterText(i).Replace("'", "''").ToUpper & "%'  "
                    Next
                    sqlstring = sqlstring & "         ) "
                End If

                ' Keeping (+) here filters drprocedure rows by consult type without dropping
                ' procedures that have no drprocedure row.
                sqlstring = sqlstring & " and drprocedure.DPC_CONSULTTYPE(+)=?"
                cmd.Parameters.AddWithValue("?", If(ConsultType, ""))

                ' Rows are ranked by department rank or doctor rank, with a missing rank counted
                ' as 0, and then by the displayed description.
                If Not (bFavourites) And LoadDeptWisePrcd Then
                    sqlstring = sqlstring & "ORDER BY nvl(deptprocedure.RANK,0),"
                Else
                    sqlstring = sqlstring & "ORDER BY nvl(DRPROCEDURE.Dr_RANK,0),"
                End If

                ' The ORDER BY repeats the description subquery and adds its own two values last.
                ' With one dc code, favourites on, no scheme and no filter, the command carries
                ' 2+1+1+1+1+2 = 8 values.
                sqlstring = sqlstring & "  DECODE((SELECT NVL(PSC_SHOWCPTDESC,'N') FROM " & sClinicalUser & "pharmacysettings WHERE do_code=?"
                cmd.Parameters.AddWithValue("?", DoCode)
                sqlstring = sqlstring & "    AND PHC_MHCODE   =?),'Y',pdc_cptdesc,PDC_DESC) "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HOCODE")))

            Else
                ' Without a doctor code there is no drprocedure join, so bFavourites,
                ' LoadDeptWisePrcd and ConsultType have no effect here.
                sqlstring = " SELECT PDESC.PD_CODE PDCode,PDC_ALIAS Alias, PDESC.COUCODE ,PDESC.PDN_RATE ProcRate, b.bcc_desc Outlet, b.ou_code OutletCode,  "
                sqlstring = sqlstring & "     PDC_DESC Description,"
                sqlstring = sqlstring & "         DECODE (PDESC.CLINICALPROCCODE, "
                sqlstring = sqlstring & "                 'LAB', 1, "
                sqlstring = sqlstring & "                 'RADIOLOGY', 2, "
                sqlstring = sqlstring & "                 'TREATMENT', 4, "
                sqlstring = sqlstring & "                 'PROCEDURE', 3) "
                sqlstring = sqlstring & "            TYPE, "
                sqlstring = sqlstring & "         PDESC.CLINICALPROCCODE as ProcTypeDesc, "
                ' DefSelect and favourite are fixed at 'N' because no doctor is known in this
                ' branch.
                sqlstring = sqlstring & "         'N' DefSelect,PDESC.CPT_CODE CPT,'N' favourite,   "

                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "      Scheme.sc_CODE SchemeCode, "
                    sqlstring = sqlstring & "      nvl(Scheme.SC_APPROVALREQ,'N') ApprovalRequired, "
                    sqlstring = sqlstring & "      decode(Scheme.sc_CODE,null,'N'," & IIf(Insured, "'I'", "'Y'") & ") Scheme, "
                    sqlstring = sqlstring & "      decode(Scheme.sc_CODE,null, PDESC.PDN_RATE ,Scheme.SCN_OPRATE -((( SCHEME.SCN_DISCOUNTPER )*nvl(Scheme.SCN_OPRATE,0))/100)) Rate,nvl(Scheme.SC_STATUS,'N') as SchemeStatus "
                Else
                    sqlstring = sqlstring & "      '' SchemeCode, "
                    sqlstring = sqlstring & "      'N' ApprovalRequired, "
                    sqlstring = sqlstring & "      'N' Scheme,       "
                    sqlstring = sqlstring & "      PDESC.PDN_RATE Rate,'N' as SchemeStatus "
                End If
                sqlstring = sqlstring & " ,PDESC.PDC_REPTYPE REPORTTYPE "
                sqlstring = sqlstring & "    FROM VW_PRODESCRIPTION PDESC,   PROGROUP PGRP,  "
                sqlstring = sqlstring & "         PROCATEGORY PCAT,  billcounter b,DENTALPROCMAPPING DPCM"

                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "   , schemeop scheme  "
                End If
                sqlstring = sqlstring & "   WHERE     b.ou_code = PDESC.ou_code           "
                sqlstring = sqlstring & "         AND PDESC.pg_code = PGRP.pg_Code  "
                sqlstring = sqlstring & "         AND PGRP.pc_Code = PCAT.pc_Code  "
                sqlstring = sqlstring & "         AND PDESC.mh_code = ? "
                cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                sqlstring = sqlstring & "         AND PDESC.PD_CODE = DPCM.PD_CODE"
                ' As in the doctor branch, each comma-separated code is bound on its own.
                If dcCode <> "" Then
                    Dim dcCodes As String() = dcCode.Split(","c)
                    sqlstring = sqlstring & "         AND DPCM.DC_CODE IN (" & String.Join(",", Enumerable.Repeat("?", dcCodes.Length).ToArray()) & ") "
                    For Each sDcCode As String In dcCodes
                        cmd.Parameters.AddWithValue("?", sDcCode.Trim().Trim("'"c))
                    Next
                End If

                If SchemeCode.Length > 0 Then
                    sqlstring = sqlstring & "     AND Pdesc.pd_code=Scheme.pd_code(+)  "
                    sqlstring = sqlstring & "     AND PDESC.mh_code =scheme.SCC_MHCODE(+) "
                    sqlstring = sqlstring & "     AND Scheme.sc_CODE(+)=? "
                    cmd.Parameters.AddWithValue("?", SchemeCode)
                    sqlstring = sqlstring & "  AND scheme.SCC_MHCODE(+) = ? "
                    cmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("HoCode")))
                    If ListSchemeStateY Then
                        sqlstring = sqlstring & "      AND nvl(Scheme.SC_STATUS,'N')='Y'"
                    Else
                        sqlstring = sqlstring & "      AND Scheme.SC_STATUS(+)='Y'"
                    End If

                End If
                If ProcTypeDesc <> "ALL" Then
                    sqlstring = sqlstring & "         AND PDESC.CLINICALPROCCODE = ?  "
                    cmd.Parameters.AddWithValue("?", ProcTypeDesc)
                End If
                sqlstring = sqlstring & "         AND pdc_status = 'Y'  "
                sqlstring = sqlstring & "         AND PDESC.PDC_REQINBILLSCRN = 'Y'  "

                If sFilter.Length > 0 Then
                    sqlstring = sqlstring & "         AND ( "
                    For i As Integer = 0 To FilterText.Count - 1
                        If i > 0 Then
                            sqlstring = sqlstring & " AND "
                        End If
                        ' Without a doctor, the filter searches PDC_DESC directly instead of the
                        ' per-doctor description, so each word adds no parameters.
                        sqlstring = sqlstring & "         upper(PDC_DESC || ' ' || CPT_CODE || ' ' || PDC_ALIAS) LIKE '%" & FilterText(i).Replace("'", "''").ToUpper & "%'  "
                    Next
                    sqlstring = sqlstring & "         ) "
                End If

                ' Results are sorted alphabetically by description, since no doctor or department
                ' rank is available.
                sqlstring = sqlstring & "ORDER BY pdc_desc "
            End If

            cmd.CommandText = sqlstring

            Using dr As OleDbDataReader = cmd.ExecuteReader()
                objDataTable.Load(dr)
            End Using
            Dim objDataTableDistinct As DataView = New DataView(objDataTable)
            ' ToTable(True, ...) keeps one row per distinct combination of these columns. A
            ' procedure returned twice, for example once for each of two matching dc codes,
            ' appears once.
            objDataTableTemp = objDataTableDistinct.ToTable(True, "PDCode", "Alias", "COUCODE", "ProcRate", "Outlet", "OutletCode", "Description", "TYPE", "ProcTypeDesc", "DefSelect", "CPT", "favourite", "SchemeCode", "ApprovalRequired", "Scheme", "Rate", "SchemeStatus", "REPORTTYPE")
            conn.Close()
            ' The distinct copy is returned, so its columns are exactly those listed above, in
            ' that order.
            Return objDataTableTemp
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

End Class
