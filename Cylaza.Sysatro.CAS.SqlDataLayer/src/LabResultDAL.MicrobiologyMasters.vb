' Reads lookup and result data for the laboratory's microbiology and blood-group forms from an
' Oracle database over OleDb, and returns each result set as a DataTable. Each public method
' follows one pattern. It opens a connection from AppSettings, builds the SQL text by
' concatenation, binds values by position through '?' markers, loads the reader into a DataTable,
' and disposes the command and connection in Finally. Any exception is logged through
' AppSettings.SaveTextToFile with the current request URL, and the method then returns Nothing
' instead of rethrowing. Calls are independent of each other; the only shared state is the
' sClinicalUser field, which some methods refresh.
Imports FentaVo.Sysatro.CAS.Utility
Imports FentaVo.Sysatro.CAS.ErrorHandler
Imports System.Web
Partial Public Class LabResultDAL
#Region "Methods for microbiological Form"
    ''' <summary>
    ''' Returns blood-group determination rows for one sample or a set of samples: reagent readings,
    ''' back-grade columns, Rh type, technician, procedure and test-group descriptions, and
    ''' checked/printed flags. Fprint picks the key filter. 'N' binds one sample serial, one
    ''' procedure code and one count with equality. 'P' and 'C' treat each argument as a
    ''' comma-separated list bound through AddInListParametersTrimQuotes. Any other value adds no
    ''' key filter, so all joined rows come back. Arguments are trimmed first, so a Nothing argument
    ''' in a used branch raises an exception and the method returns Nothing.
    ''' </summary>
    Public Function GetBloodGrpDetermEntry(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String, Optional ByVal Fprint As Char = "N") As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            ' Refreshes the class-level sClinicalUser from settings on every call; the query built
            ' here does not read it.
            sClinicalUser = oAppSettings.GetClinicalUser
            objOleDbCommand.Connection = objOleDbConnection
            strsql = " SELECT patientgroup.BG_CODE, "
            strsql = strsql + "       patientgroup.BGC_NEGA, "
            strsql = strsql + "       patientgroup.BGC_NEGB, "
            strsql = strsql + "       patientgroup.BGC_NEGAB, "
            strsql = strsql + "       patientgroup.BGC_NEGD, "
            strsql = strsql + "       patientgroup.BGC_AC, "
            strsql = strsql + "       BGC_BACKGRADEAC, "
            strsql = strsql + "       patientgroup.BGC_BC, "
            strsql = strsql + "       BGC_BACKGRADEBC, "
            strsql = strsql + "       patientgroup.BGC_OC, "
            strsql = strsql + "       BGC_BACKGRADEOC, "
            strsql = strsql + "       patientgroup.BGC_SC, "
            strsql = strsql + "       BGC_BACKGRADESC, "
            strsql = strsql + "       patientgroup.BGC_LECTIN, "
            strsql = strsql + "       BGC_BACKGRADELECTIN, "
            strsql = strsql + "       patientgroup.BGC_ANTIH, "
            strsql = strsql + "       BGC_BACKGRADEANTIH, "
            strsql = strsql + "       patientgroup.bgc_remarks, "
            strsql = strsql + "       patientgroup.bgc_done, "
            strsql = strsql + "       patientgroup.OU_CODE, "
            strsql = strsql + "       patientgroup.BGD_DATE, "
            strsql = strsql + "       patientgroup.BGC_RHTYPE, "
            strsql = strsql + "       patientgroup.PTC_SLNO, "
            strsql = strsql + "       patientgroup.BMC_SLNO, "
            strsql = strsql + "       patientgroup.US_CODE, "
            strsql = strsql + "       patientgroup.PD_CODE, "
            strsql = strsql + "       patientgroup.bmc_cnt, "
            strsql = strsql + "       'B' PDC_REPTYPE ,"
            ' Builds grpname from the group name and the Rh code: 'P' gives '+', 'N' gives '-',
            ' and anything else gives ' DU +'. For example, name A with code N yields 'A -'.
            strsql = strsql + " bloodgroup.bgc_name || ' '"
            strsql = strsql + "   || DECODE (bloodgroup.bgc_rhtype,"
            strsql = strsql + "       'P', '+',"
            strsql = strsql + "                 (DECODE (bloodgroup.bgc_rhtype, 'N', '-', ' DU +')))"
            ' TESTGROUPNAME comes from a scalar subquery on PROGROUP, so it is null when no group
            ' matches. nvl turns missing checked or printed flags into 'N'.
            strsql = strsql + "     grpname,labtechnician.LTC_DESC ,prodescription.PDC_DESC,(SELECT PROGROUP.PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE = TESTRESULT.PG_CODE ) TESTGROUPNAME,nvl(TESTRESULT.TSC_CHECKED,'N') TSC_CHECKED,nvl(TSC_PRINTED,'N') TSC_PRINTED,TESTRESULT.LT_CODE,TESTRESULT.SMC_SLNO  "
            strsql = strsql + "  FROM patientgroup, testresult,bloodgroup,labtechnician,prodescription "
            ' Only prodescription is outer-joined with (+), so a missing procedure description
            ' keeps the row with a null PDC_DESC. A row must still have matches in testresult,
            ' bloodgroup and labtechnician (through bgc_done) to be returned.
            strsql = strsql + " WHERE     testresult.bmc_slno = patientgroup.BMC_SLNO "
            strsql = strsql + "  and patientgroup.PD_CODE=prodescription.pd_code(+)"
            strsql = strsql + "       AND patientgroup.pd_code = testresult.tsc_pdcodesub "
            strsql = strsql + "       AND patientgroup.bmc_cnt = testresult.bmc_cnt "
            strsql = strsql + "       AND bloodgroup.BG_CODE = patientgroup.BG_CODE "
            strsql = strsql + "       AND labtechnician.LT_CODE = patientgroup.bgc_done "
            ' OleDb markers are positional, so parameters must be added in the same order as their
            ' '?' appear in the text. Each branch appends a clause together with its value to keep
            ' that order.
            If Fprint = "N" Then
                strsql = strsql + "       AND (patientgroup.bmc_slno = ?) "
                objOleDbCommand.Parameters.AddWithValue("?", BmcSlno.Trim())
                strsql = strsql + "       AND (patientgroup.pd_code = ?) "
                objOleDbCommand.Parameters.AddWithValue("?", PdCode.Trim())
                strsql = strsql + "       AND (patientgroup.bmc_cnt = ?)  "
                objOleDbCommand.Parameters.AddWithValue("?", BmcCnt.Trim())
            ElseIf Fprint = "P" Then
                ' The quotes wrapped around BmcSlno here are removed again by the helper, which
                ' splits on commas. For example, 'S1,S2' binds S1 and S2 as two separate markers.
                strsql = strsql + "       AND patientgroup.bmc_slno in (" & AddInListParametersTrimQuotes(objOleDbCommand, "'" & BmcSlno.Trim() & "'") & ") "
                strsql = strsql + "       AND patientgroup.pd_code in (" & AddInListParametersTrimQuotes(objOleDbCommand, PdCode.Trim()) & ") "
                strsql = strsql + "       AND patientgroup.bmc_cnt in (" & AddInListParametersTrimQuotes(objOleDbCommand, BmcCnt.Trim()) & ")  "
            ElseIf Fprint = "C" Then
                strsql = strsql + "       AND patientgroup.bmc_slno in (" & AddInListParametersTrimQuotes(objOleDbCommand, BmcSlno.Trim()) & ") "
                strsql = strsql + "       AND patientgroup.pd_code in (" & AddInListParametersTrimQuotes(objOleDbCommand, PdCode.Trim()) & ") "
                strsql = strsql + "       AND patientgroup.bmc_cnt in (" & AddInListParametersTrimQuotes(objOleDbCommand, BmcCnt.Trim()) & ")  "

            End If

            objOleDbCommand.CommandText = strsql

            ' DataTable.Load consumes the whole reader and takes its columns from it, so the
            ' table's column names are the SQL names and aliases, such as grpname and
            ' TESTGROUPNAME.
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable

        Catch ex As Exception
            ' Logs the class and method name, the message and the request URL, then returns
            ' Nothing without rethrowing. Callers can therefore tell failure (Nothing) apart from
            ' no matching rows (an empty table).
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            ' Runs on both success and failure. Disposing here also releases the connection when
            ' an exception skipped the Close call above.
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Binds each comma-separated item of sList as its own OleDb parameter and returns the matching
    ''' marker text for an IN list. Each item is trimmed of spaces, then of surrounding single
    ''' quotes, and doubled quotes are reduced to one. For example, "'A1', 'B''2'" adds A1 and B'2
    ''' and returns "?,?". An empty sList still yields one empty-string parameter and "?". Items are
    ''' split at every comma, so a single value cannot itself contain one.
    ''' </summary>
    Private Function AddInListParametersTrimQuotes(ByVal oCommand As OleDb.OleDbCommand, ByVal sList As String) As String
        Dim sMarkers As String = ""
        For Each sItem As String In sList.Split(","c)
            ' Spaces are trimmed before quotes so that a quote following a leading space is still
            ' stripped.
            Dim sValue As String = sItem.Trim().Trim("'"c).Replace("''", "'")
            ' Each value is added before its marker is emitted, so values stay in the same order
            ' as these markers and any markers added earlier on the same command.
            oCommand.Parameters.AddWithValue("?", sValue)
            If sMarkers.Length > 0 Then sMarkers += ","
            sMarkers += "?"
        Next
        Return sMarkers
    End Function

    ''' <summary>
    ''' Looks up the lab technician linked to a user code and returns LT_CODE and LTC_DESC only when
    ''' the technician's status is 'Y'. An unknown user or an inactive technician gives an empty
    ''' table.
    ''' </summary>
    Public Function GetDefaultLabTechnician(ByVal US_CODE As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser
            objOleDbCommand.Connection = objOleDbConnection
            strsql = " select USERS.LT_CODE,LABTECHNICIAN.LTC_DESC from users,labtechnician where labtechnician.LTC_STATUS = 'Y' and  USERS.LT_CODE=LABTECHNICIAN.LT_CODE and  USERS.us_code=? "
            objOleDbCommand.Parameters.AddWithValue("?", US_CODE.Trim())
            objOleDbCommand.CommandText = strsql

            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active specimens, optionally narrowed to descriptions containing Searchval, sorted by
    ''' description. The match ignores case because both the column and the value are uppercased.
    ''' Any '%' or '_' typed in Searchval acts as a LIKE wildcard. An empty Searchval binds no
    ''' parameter and returns every active specimen.
    ''' </summary>
    Public Function GetSpecimens(ByVal Searchval As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strsql = "SELECT SPECIMEN.SM_CODE, SPECIMEN.SMC_DESC "
            strsql = strsql + "FROM SPECIMEN "
            strsql = strsql + "WHERE SPECIMEN.SMC_STATUS = 'Y' "
            If Searchval.Length > 0 Then
                ' The wildcards are joined to the marker inside the SQL, so the search value stays
                ' a bound parameter; for Searchval 'ur' the pattern becomes '%UR%'.
                strsql += " AND upper(SPECIMEN.SMC_DESC) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            strsql = strsql + " ORDER BY SPECIMEN.SMC_DESC "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Uses the same search pattern as GetSpecimens on active microbiology investigations in
    ''' MICROINVGST, returning MI_CODE and MIC_DESC ordered by description.
    ''' </summary>
    Public Function GetInvestigations(ByVal Searchval As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strsql = "SELECT MICROINVGST.MI_CODE, MICROINVGST.MIC_DESC "
            strsql = strsql + "FROM MICROINVGST "
            strsql = strsql + "WHERE MICROINVGST.MIC_STATUS = 'Y' "
            If Searchval.Length > 0 Then
                strsql += " AND upper(MICROINVGST.MIC_DESC) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            strsql = strsql + " ORDER BY MICROINVGST.MIC_DESC "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing

        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active organism groups with their alias, filtered on ogc_desc without regard to case
    ''' when Searchval is given.
    ''' </summary>
    Public Function GetOrganismGroups(ByVal Searchval As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strsql = "SELECT organismgroup.OG_CODE, "
            strsql = strsql + "ogc_desc, "
            strsql = strsql + "ogc_alias, "
            ' seq_no is the constant 1 on every row, so ORDER BY seq_no, ogc_desc sorts by
            ' description alone; the column is still returned to callers.
            strsql = strsql + "1 seq_no "
            strsql = strsql + "FROM organismgroup "
            strsql = strsql + "WHERE organismgroup.ogc_status = 'Y' "
            If Searchval.Length > 0 Then
                strsql += " AND upper(ogc_desc) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            strsql = strsql + " ORDER BY seq_no, ogc_desc "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active growth values allowed for one specimen through the SPECIMENGROWTHLINK table,
    ''' optionally filtered on description. Specimen is trimmed and uppercased, then compared
    ''' exactly with SM_CODE; the column itself is not uppercased.
    ''' </summary>
    Public Function GetGrowthValues(ByVal Searchval As String, ByVal Specimen As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' Removes every '/^' sequence from the returned GRC_DESC, while the search condition
            ' below still runs against the stored, uncleaned text.
            strsql = "SELECT GROWTH.GR_CODE,replace(GROWTH.GRC_DESC,'/^','') GRC_DESC  "
            strsql = strsql + "FROM GROWTH , SPECIMENGROWTHLINK S "
            strsql = strsql + "WHERE GROWTH.GRC_STATUS = 'Y'  "
            strsql = strsql + "AND S.GR_CODE=GROWTH.GR_CODE "
            strsql = strsql + "AND S.SM_CODE=? "
            ' The Specimen marker comes before the optional search marker in the text, so its
            ' parameter must be added first.
            objOleDbCommand.Parameters.AddWithValue("?", UCase(Trim(Specimen)))
            If Searchval.Length > 0 Then
                strsql += " AND upper(GROWTH.GRC_DESC) like '%' || ? || '%'"
                objOleDbCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
            End If
            strsql = strsql + "ORDER BY GROWTH.GRC_DESC "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active organisms with their group code and group description, optionally filtered by a
    ''' description substring and by group. Unlike the other search methods, both arguments may be
    ''' Nothing: a Nothing or empty value simply drops that condition.
    ''' </summary>
    Public Function GetOrganismNames(ByVal Searchval As String, ByVal GroupName As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            strsql = "SELECT ORGANISM.OR_CODE, ORGANISM.ORC_DESC, ORGANISM.OG_CODE, ORGANISMGROUP.ogc_desc "
            strsql = strsql + "FROM ORGANISM, organismgroup "
            ' The (+) outer join keeps organisms whose OG_CODE has no organismgroup row and
            ' returns them with a null ogc_desc.
            strsql = strsql + "WHERE ORGANISM.OG_CODE=ORGANISMGROUP.OG_CODE(+) and ORGANISM.ORC_STATUS = 'Y' "
            If Not IsNothing(Searchval) Then
                If Searchval.Length > 0 Then
                    strsql += " AND upper(ORGANISM.ORC_DESC) like '%' || ? || '%'"
                    objOleDbCommand.Parameters.AddWithValue("?", Searchval.ToUpper)
                End If
            End If
            If Not IsNothing(GroupName) Then
                If GroupName.Length > 0 Then
                    ' GroupName is compared with the group code OG_CODE, uppercased on both sides
                    ' and trimmed; for 'gn1 ' the bound value is 'GN1'.
                    strsql += " AND upper(ORGANISM.OG_CODE) = ?"
                    objOleDbCommand.Parameters.AddWithValue("?", GroupName.ToUpper.Trim)
                End If
            End If
            strsql = strsql + " ORDER BY ORGANISM.ORC_DESC "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns active antibiotics linked to organism groups, with the sensitive, moderate and
    ''' resistant range columns from the link table. Rows are ordered by ANN_ORDER with unnumbered
    ''' antibiotics last, then by description. With a non-empty OrganismCode, only links for that
    ''' group are read and og_code holds that group. With an empty code, every link is read and
    ''' og_code is an empty literal.
    ''' </summary>
    Public Function GetAntibioticsWithOrganismCode(ByVal OrganismCode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection
            ' DISTINCT compares the whole selected row. With an empty OrganismCode, an antibiotic
            ' linked to two groups with identical ranges collapses to one row, but with different
            ' ranges it appears twice.
            strsql = "SELECT distinct ANTIBIOTICS.AN_CODE, "
            strsql = strsql + "ANTIBIOTICS.ANC_DESC, "
            strsql = strsql + "ANTIBIOTICS.ANC_ALIAS, "
            strsql = strsql + "ANTIBIOTICS.ANC_MINIM, "
            strsql = strsql + "ANTIBIOTICS.US_CODE, "
            strsql = strsql + "ANTIBIOTICS.ANC_MINIMUM, ANTIBIOTICS.ANN_ORDER, "
            ' The og_code column is switched together with the WHERE condition below, so the
            ' result has the same columns in both cases.
            If OrganismCode.Length > 0 Then
                strsql = strsql + "antiobiotics_organgroup.og_code og_code "
            Else
                strsql = strsql + "'' og_code "
            End If
            strsql = strsql + " ,AOC_SENSRANGE,AOC_MODERANGE,AOC_RESIRANGE  "
            strsql = strsql + "FROM ANTIBIOTICS, antiobiotics_organgroup "
            strsql = strsql + "WHERE ANTIBIOTICS.AN_CODE = ANTIOBIOTICS_ORGANGROUP.AN_CODE "
            If OrganismCode.Length > 0 Then
                strsql += "AND ANTIOBIOTICS_ORGANGROUP.og_code = ? "
                ' OrganismCode is bound as given, without trimming, so surrounding spaces are part
                ' of the comparison.
                objOleDbCommand.Parameters.AddWithValue("?", OrganismCode)
            End If
            strsql = strsql + "AND ANTIBIOTICS.ANC_STATUS = 'Y' "

            strsql = strsql + "ORDER BY  ANTIBIOTICS.ANN_ORDER  NULLS LAST, ANTIBIOTICS.ANC_DESC "
            objOleDbCommand.CommandText = strsql
            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function
#End Region
#Region "Methods for photo"
    ''' <summary>
    ''' Returns up to 50 procedures of the given MH_CODE whose procedure group has pgc_result 'L',
    ''' sorted alphabetically. Each row carries the constant 'Y' columns sall and srow. sFilter is
    ''' appended verbatim after 'And' as SQL text, so it must be a complete condition on the joined
    ''' columns and must not contain '?' markers, because only MHcode is bound.
    ''' </summary>
    Public Function GetProceduresListForWorkListPrinting(ByVal sFilter As String, ByVal MHcode As String) As DataTable
        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable
        Dim strsql As String = ""
        Dim sMessage As String = ""
        Try
            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            sClinicalUser = oAppSettings.GetClinicalUser
            objOleDbCommand.Connection = objOleDbConnection
            strsql = "  SELECT * FROM ( "
            strsql = strsql + "SELECT VW_PRODESCRIPTION.pd_code, "
            strsql = strsql + "VW_PRODESCRIPTION.PDC_DESC , "
            strsql = strsql + "VW_PRODESCRIPTION.PDC_ALIAS,  "
            strsql = strsql + "'Y' sall, "
            strsql = strsql + "'Y' srow "
            strsql = strsql + "FROM VW_PRODESCRIPTION, "
            strsql = strsql + "progroup  "
            strsql = strsql + "WHERE    "
            strsql = strsql + "progroup.pg_code =VW_PRODESCRIPTION.pg_code and  "
            strsql = strsql + "progroup.pgc_result='L' and       "
            strsql = strsql + "VW_PRODESCRIPTION.MH_CODE = ?          "
            ' If(MHcode, "") binds an empty string when MHcode is Nothing.
            objOleDbCommand.Parameters.AddWithValue("?", If(MHcode, ""))
            If sFilter.Trim.Length > 0 Then strsql += " And " + sFilter.Trim
            strsql = strsql + "ORDER BY PDC_DESC ASC  "
            ' rownum is applied in the outer query after the inner ORDER BY, so the 50 rows kept
            ' are the first 50 by PDC_DESC.
            strsql = strsql + "  ) WHERE rownum<=50"
            objOleDbCommand.CommandText = strsql

            Using sdr As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(sdr)
            End Using
            objOleDbConnection.Close()
            Return objDataTable

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' sFilter is untyped and is matched as a case-sensitive substring of either SM_CODE or
    ''' SMC_DESC. The default "" makes both patterns '%%', so every active specimen with a non-null
    ''' code or description is returned.
    ''' </summary>
    Public Function GetSpecimen(Optional ByVal sFilter = "") As DataTable
        '-------------------------------------------------------------------------------------------------------------------------
        'Method Name            :   GetSpecimen()
        'Purpose                :   for fetching the specimen using the information 
        'Parameters              :   filter 
        'Return Value            :   datatable
        '-------------------------------------------------------------------------------------------------------------------------

        Dim oAppSettings As AppSettings = New AppSettings()
        Dim objOleDbConnection As New OleDb.OleDbConnection
        Dim objOleDbCommand As New OleDb.OleDbCommand
        Dim objDataTable As New DataTable

        Dim strSql As String = ""
        Dim strMessage As String = ""

        Try

            objOleDbConnection.ConnectionString = oAppSettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strSql = "   SELECT SPECIMEN.SM_CODE, SPECIMEN.SMC_DESC "
            strSql = strSql + "    FROM SPECIMEN "
            strSql = strSql + "   WHERE SPECIMEN.SMC_STATUS = 'Y' "
            strSql = strSql + "   AND (SPECIMEN.SM_CODE LIKE '%' || ? || '%' OR SPECIMEN.SMC_DESC LIKE '%' || ? || '%') "
            ' The same value is added twice because each of the two '?' markers needs its own
            ' positional parameter. Convert.ToString turns Nothing into an empty string.
            objOleDbCommand.Parameters.AddWithValue("?", Convert.ToString(sFilter))
            objOleDbCommand.Parameters.AddWithValue("?", Convert.ToString(sFilter))
            strSql = strSql + "ORDER BY SPECIMEN.SMC_DESC "
            objOleDbCommand.CommandText = strSql

            Using oOleDbDataReader As OleDb.OleDbDataReader = objOleDbCommand.ExecuteReader()
                objDataTable.Load(oOleDbDataReader)
            End Using

            objOleDbConnection.Close()

            Return objDataTable

        Catch oException As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & oException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & "", oException, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try

    End Function

#End Region

End Class
