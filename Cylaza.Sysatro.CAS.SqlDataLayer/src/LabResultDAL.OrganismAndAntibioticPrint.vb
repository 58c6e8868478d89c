' Reads microbiology culture results, antibiotic sensitivity details, per-hospital report footer
' text and scan result entries for lab report printing, each returned as a DataTable. The first
' three methods use OleDb with positional parameters on the main connection string. The scan query
' uses the Oracle client with named parameters on a separate connection string. Every public
' method opens its own connection, loads the whole reader into a table, and disposes the command
' and connection in Finally. On any exception each method logs the error together with the current
' request URL and returns Nothing instead of throwing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports FentaVo.Sysatro.Cas.Core

Imports System.Reflection
Imports System.Data.OracleClient
Imports System.Collections.Generic

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the organism, growth, growth remarks and organism code for each of the four numbered
    ''' slots of the MICROMAST row matching Mrcslno, as one output row per slot.
    ''' </summary>
    Public Function GetOrganismDataForPrint(ByVal Mrcslno As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim cnLocal As OleDbConnection = New OleDbConnection
        Dim cmdLocal As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSearchSql As String = ""
        Try
            ' A new AppSettings and a new connection are created on every call, so nothing is
            ' shared between calls except the class-level sClinicalUser assignment below.
            cnLocal.ConnectionString = oAppSetting.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            ' Four SELECT branches joined by UNION ALL each read the same MICROMAST row. Each
            ' branch tags its output with a literal ORDR of '4', '3', '2' or '1' and uses that
            ' literal to pick the matching numbered column set. A single matching MICROMAST row
            ' therefore yields four rows even when some slots are empty.
            sSql = "  SELECT ORC_DESC, GROWTH, GROWTH_REMARKS, ORDR, ORGCODE "
            ' DECODE compares the branch literal against 1 to 4 and returns the value for the
            ' matching slot. In the '4' branch it picks F_ORGANISM(OR_CODE4), GR_CODE4 and the
            ' other slot 4 columns.
            sSql = sSql & "    FROM (SELECT '4' ORDR,  "
            sSql = sSql & "                 DECODE ('4', "
            sSql = sSql & "                         1, F_ORGANISM (OR_CODE1), "
            sSql = sSql & "                         2, F_ORGANISM (OR_CODE2), "
            sSql = sSql & "                         3, F_ORGANISM (OR_CODE3), "
            sSql = sSql & "                         4, F_ORGANISM (OR_CODE4)) "
            sSql = sSql & "                    ORC_DESC, "
            sSql = sSql & "                 DECODE ('4', "
            sSql = sSql & "                         1, F_GROWTH (GR_CODE1), "
            sSql = sSql & "                         2, F_GROWTH (GR_CODE2), "
            sSql = sSql & "                         3, F_GROWTH (GR_CODE3), "
            sSql = sSql & "                         4, F_GROWTH (GR_CODE4)) "
            sSql = sSql & "                    GROWTH, "
            sSql = sSql & "                 DECODE ('4', "
            sSql = sSql & "                         1, GR_CODE1_REMARKS, "
            sSql = sSql & "                         2, GR_CODE2_REMARKS, "
            sSql = sSql & "                         3, GR_CODE3_REMARKS, "
            sSql = sSql & "                         4, GR_CODE4_REMARKS) "
            sSql = sSql & "                    GROWTH_REMARKS, "
            sSql = sSql & "                 DECODE ('4', "
            sSql = sSql & "                         1, OR_CODE1, "
            sSql = sSql & "                         2, OR_CODE2, "
            sSql = sSql & "                         3, OR_CODE3, "
            sSql = sSql & "                         4, OR_CODE4) "
            sSql = sSql & "                    ORGCODE "
            sSql = sSql & "            FROM MICROMAST "
            sSql = sSql & "           WHERE (MICROMAST.MRC_SLNO = ?) "
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT '3' ORDR, "
            sSql = sSql & "                 DECODE ('3', "
            sSql = sSql & "                         1, F_ORGANISM (OR_CODE1), "
            sSql = sSql & "                         2, F_ORGANISM (OR_CODE2), "
            sSql = sSql & "                         3, F_ORGANISM (OR_CODE3), "
            sSql = sSql & "                         4, F_ORGANISM (OR_CODE4)) "
            sSql = sSql & "                    ORC_DESC, "
            sSql = sSql & "                 DECODE ('3' , "
            sSql = sSql & "                         1, F_GROWTH (GR_CODE1), "
            sSql = sSql & "                         2, F_GROWTH (GR_CODE2), "
            sSql = sSql & "                         3, F_GROWTH (GR_CODE3), "
            sSql = sSql & "                         4, F_GROWTH (GR_CODE4)) "
            sSql = sSql & "                    GROWTH, "
            sSql = sSql & "                 DECODE ('3', "
            sSql = sSql & "                         1, GR_CODE1_REMARKS, "
            sSql = sSql & "                         2, GR_CODE2_REMARKS, "
            sSql = sSql & "                         3, GR_CODE3_REMARKS, "
            sSql = sSql & "                         4, GR_CODE4_REMARKS) "
            sSql = sSql & "                    GROWTH_REMARKS , "
            sSql = sSql & "                 DECODE ('3', "
            sSql = sSql & "                         1, OR_CODE1, "
            sSql = sSql & "                         2, OR_CODE2, "
            sSql = sSql & "                         3, OR_CODE3, "
            sSql = sSql & "                         4, OR_CODE4) "
            sSql = sSql & "                    ORGCODE "
            sSql = sSql & "            FROM MICROMAST "
            sSql = sSql & "           WHERE (MICROMAST.MRC_SLNO = ?) "
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT '2' ORDR, "
            sSql = sSql & "                 DECODE ('2', "
            sSql = sSql & "                         1, F_ORGANISM (OR_CODE1), "
            sSql = sSql & "                         2, F_ORGANISM (OR_CODE2), "
            sSql = sSql & "                         3, F_ORGANISM (OR_CODE3), "
            sSql = sSql & "                         4, F_ORGANISM (OR_CODE4)) "
            sSql = sSql & "                    ORC_DESC, "
            sSql = sSql & "                 DECODE ('2', "
            sSql = sSql & "                         1, F_GROWTH (GR_CODE1), "
            sSql = sSql & "                         2, F_GROWTH (GR_CODE2), "
            sSql = sSql & "                         3, F_GROWTH (GR_CODE3), "
            sSql = sSql & "                         4, F_GROWTH (GR_CODE4)) "
            sSql = sSql & "                    GROWTH, "
            sSql = sSql & "                 DECODE ('2', "
            sSql = sSql & "                         1, GR_CODE1_REMARKS, "
            sSql = sSql & "                         2, GR_CODE2_REMARKS, "
            sSql = sSql & "                         3, GR_CODE3_REMARKS, "
            sSql = sSql & "                         4, GR_CODE4_REMARKS) "
            sSql = sSql & "                    GROWTH_REMARKS , "
            sSql = sSql & "                 DECODE ('2', "
            sSql = sSql & "                         1, OR_CODE1, "
            sSql = sSql & "                         2, OR_CODE2, "
            sSql = sSql & "                         3, OR_CODE3, "
            sSql = sSql & "                         4, OR_CODE4) "
            sSql = sSql & "                    ORGCODE "
            sSql = sSql & "            FROM MICROMAST "
            sSql = sSql & "           WHERE (MICROMAST.MRC_SLNO = ?) "
            sSql = sSql & "          UNION ALL "
            sSql = sSql & "          SELECT '1' ORDR, "
            sSql = sSql & "                 DECODE ('1', "
            sSql = sSql & "                         1, F_ORGANISM (OR_CODE1), "
            sSql = sSql & "                         2, F_ORGANISM (OR_CODE2), "
            sSql = sSql & "                         3, F_ORGANISM (OR_CODE3), "
            sSql = sSql & "                         4, F_ORGANISM (OR_CODE4)) "
            sSql = sSql & "                    ORC_DESC, "
            sSql = sSql & "                 DECODE ('1', "
            sSql = sSql & "                         1, F_GROWTH (GR_CODE1), "
            sSql = sSql & "                         2, F_GROWTH (GR_CODE2), "
            sSql = sSql & "                         3, F_GROWTH (GR_CODE3), "
            sSql = sSql & "                         4, F_GROWTH (GR_CODE4)) "
            sSql = sSql & "                    GROWTH, "
            sSql = sSql & "                 DECODE ('1', "
            sSql = sSql & "                         1, GR_CODE1_REMARKS, "
            sSql = sSql & "                         2, GR_CODE2_REMARKS, "
            sSql = sSql & "                         3, GR_CODE3_REMARKS, "
            sSql = sSql & "                         4, GR_CODE4_REMARKS) "
            sSql = sSql & "                    GROWTH_REMARKS , "
            sSql = sSql & "                 DECODE ('1', "
            sSql = sSql & "                         1, OR_CODE1, "
            sSql = sSql & "                         2, OR_CODE2, "
            sSql = sSql & "                         3, OR_CODE3, "
            sSql = sSql & "                         4, OR_CODE4) "
            sSql = sSql & "                    ORGCODE "
            sSql = sSql & "            FROM MICROMAST "
            sSql = sSql & "           WHERE (MICROMAST.MRC_SLNO = ?)) "
            ' ORDR is a one-character string, so ascending order gives slots 1, 2, 3, 4, the
            ' reverse of the order the branches are written in.
            sSql = sSql & "ORDER BY ORDR "
            cmdLocal.CommandText = sSql
            ' OleDb binds '?' markers by position, not by name, so the names here are only labels.
            ' Four values must be added because the query has four '?' markers, one per branch. A
            ' Nothing serial number is sent as an empty string.
            cmdLocal.Parameters.AddWithValue("MRC_SLNO4", If(Mrcslno, ""))
            cmdLocal.Parameters.AddWithValue("MRC_SLNO3", If(Mrcslno, ""))
            cmdLocal.Parameters.AddWithValue("MRC_SLNO2", If(Mrcslno, ""))
            cmdLocal.Parameters.AddWithValue("MRC_SLNO1", If(Mrcslno, ""))
            ' Load consumes the entire reader into dt before the reader is disposed, so the
            ' returned table does not depend on the connection staying open.
            Using rd As OleDbDataReader = cmdLocal.ExecuteReader
                dt.Load(rd)
            End Using
            cnLocal.Close()
            Return dt
        Catch ex As Exception
            ' The log line records the declaring type, the method name, the exception message and
            ' the current request's raw URL. Callers must test the result for Nothing, because no
            ' exception reaches them.
            oAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try or in Catch, so the command and connection are
            ' disposed on both the success and the failure path.
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try

    End Function
    ''This code for Antibiotic data  for Lab Result.
    Public Function GetAntibioticsPrint(ByVal MrcSlno) As DataTable
        ' Returns one row per antibiotic recorded in MICRODETL for the given serial number, joined
        ' to ANTIBIOTICS for its description, display order and ANC_MINIMUM. MrcSlno is declared
        ' without a type, so it arrives as Object.
        Dim oAppSetting As New AppSettings
        Dim cnLocal As OleDbConnection = New OleDbConnection
        Dim cmdLocal As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSearchSql As String = ""
        Try
            cnLocal.ConnectionString = oAppSetting.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            ' The sensitivity, zone and MIC columns come in sets numbered 1 to 4, the same
            ' numbering used by the slot columns in GetOrganismDataForPrint.
            sSql = " SELECT MICRODETL.AN_CODE, "
            sSql = sSql & "         ANC_DESC, ANN_ORDER, "
            sSql = sSql & "         MICRODETL.MRC_SEN1, "
            sSql = sSql & "         MICRODETL.MRC_SEN2, "
            sSql = sSql & "         MICRODETL.MRC_SEN3, "
            sSql = sSql & "         MICRODETL.MRC_SEN4, "
            sSql = sSql & "         MICRODETL.MRN_ZONE1, "
            sSql = sSql & "         MICRODETL.MRN_ZONE2, "
            sSql = sSql & "         MICRODETL.MRN_ZONE3, "
            sSql = sSql & "         MICRODETL.MRN_ZONE4, "
            sSql = sSql & "         MICRODETL.MRC_MIC1, "
            sSql = sSql & "         MICRODETL.MRC_MIC2, "
            sSql = sSql & "         MICRODETL.MRC_MIC3, "
            sSql = sSql & "         MICRODETL.MRC_MIC4, "
            sSql = sSql & "         ANC_MINIMUM "
            sSql = sSql & "    FROM MICRODETL, ANTIBIOTICS "
            ' This is an inner join written in the WHERE clause, so a MICRODETL row whose AN_CODE
            ' has no ANTIBIOTICS entry is left out.
            sSql = sSql & "   WHERE ANTIBIOTICS.AN_CODE = MICRODETL.AN_CODE AND MRC_SLNO = ? "
            ' Antibiotics with an ANN_ORDER are sorted by that value first, and those without one
            ' come last. Ties are broken alphabetically by ANC_DESC.
            sSql = sSql & " ORDER BY ANN_ORDER  NULLS LAST, ANC_DESC "
            cmdLocal.CommandText = sSql 'command  object command text
            ' Because MrcSlno is an Object, it is tested against Nothing and then converted with
            ' CStr. A Nothing value is bound as an empty string.
            cmdLocal.Parameters.AddWithValue("MRC_SLNO", If(MrcSlno Is Nothing, "", CStr(MrcSlno)))
            Using rd As OleDbDataReader = cmdLocal.ExecuteReader
                dt.Load(rd)
            End Using
            cnLocal.Close()
            Return dt
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result delivery remark and the lab result footer text stored for one hospital
    ''' code in MULTIHOSPITAL. If no row matches, the table is empty rather than Nothing.
    ''' </summary>
    Public Function GetDeliveryRemarksFooterNotes(ByVal MhCode As String) As DataTable
        Dim oAppSetting As New AppSettings
        Dim cnLocal As OleDbConnection = New OleDbConnection
        Dim cmdLocal As OleDbCommand = New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sSearchSql As String = ""
        Try
            cnLocal.ConnectionString = oAppSetting.GetConnectionString()
            cnLocal.Open()
            sClinicalUser = oAppSetting.GetClinicalUser()
            cmdLocal.Connection = cnLocal
            sSql = " SELECT MHC_RESDELIVERYREMARK, "
            sSql = sSql & "         MHC_LABRESULTFOOTER  "
            sSql = sSql & "    FROM MULTIHOSPITAL  "
            sSql = sSql & "   WHERE MH_CODE = ? "

            cmdLocal.CommandText = sSql 'command  object command text
            ' A Nothing MhCode is sent as an empty string, so the query runs and returns an empty
            ' table instead of failing on a null parameter.
            cmdLocal.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            Using rd As OleDbDataReader = cmdLocal.ExecuteReader
                dt.Load(rd)
            End Using
            cnLocal.Close()
            Return dt
        Catch ex As Exception
            oAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdLocal.Dispose()
            cnLocal.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns scan and radiology result rows, with patient, doctor, form and test result details,
    ''' for one sample serial number. With the default FPrint of "N" it matches a single count,
    ''' product code and sub-product code. With any other FPrint value, bmcCnt, pdcode and PdCodeSub
    ''' are treated as comma-separated lists. The comparison with "N" is case-sensitive, so "n"
    ''' takes the list branch.
    ''' </summary>
    Public Function GetScanResultResultEntry(ByVal bmcslno As String, ByVal bmcCnt As String, ByVal pdcode As String, ByVal PdCodeSub As String, ByVal MH_CODE As String, ByVal OU_CODE As String, Optional ByVal FPrint As String = "N") As DataTable
        Dim oAppSetting As New AppSettings
        Dim cm As OracleCommand = New OracleCommand
        Dim cn As OracleConnection = New OracleConnection
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            ' This method connects through the Oracle client and uses GetConnectionStringForFunc,
            ' not the OleDb connection string used by the methods above.
            cn.ConnectionString = oAppSetting.GetConnectionStringForFunc()
            cn.Open()
            cm.Connection = cn
            sSql = " SELECT SCAN_NO, "
            sSql = sSql & "       scanresult.PT_NO, "
            sSql = sSql & "       SCANDATA, "
            sSql = sSql & "       IMPRESSION, "
            sSql = sSql & "       REPORTNAME, "
            sSql = sSql & "       SCAN_DATE, "
            sSql = sSql & "       REFDO_CODE, "
            sSql = sSql & "      scanresult.SRC_HTMLDATA, "
            sSql = sSql & "       DOC_NAME, "
            sSql = sSql & "       PTC_PTNAME, "
            sSql = sSql & "      scanresult.SA_CODE, "
            sSql = sSql & "       PTC_SEX, "
            sSql = sSql & "       PTN_YEARAGE, "
            sSql = sSql & "       PTN_MONTHAGE, "
            sSql = sSql & "       PTN_DAYAGE, "
            sSql = sSql & "      scanresult.FORMID, "
            sSql = sSql & "       scanresult.bmc_slno, "
            sSql = sSql & "      scanresult. pd_code, "
            sSql = sSql & "       scanresult.tsc_pdcodesub, "
            sSql = sSql & "       scanresult.bmc_cnt, "
            sSql = sSql & "       ou_code, "
            ' Each scalar subquery returns at most one value per row: the NABL flag defaulting to
            ' 'N', the test group name, and the sub-product description.
            sSql = sSql & " (select nvl(PDC_NABL,'N') from prodescription where pd_code=scanresult.tsc_pdcodesub) NABL,"
            sSql = sSql & "       SRC_RADDOCODE,(SELECT PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE=testresult.PG_CODE) TESTGROUPNAME, "
            sSql = sSql & " (select pdc_desc from prodescription where pd_code=scanresult.tsc_pdcodesub) pdc_desc,nvl(testresult.TSC_PRINTED,'N') TSC_PRINTED,"
            sSql = sSql & " nvl(testresult.TSC_CHECKED,'N') TSC_CHECKED,TESTRESULT.LT_CODE , "
            ' ApproveDoctor joins the salutation alias, or 'Dr.' when there is none, directly to
            ' the doctor's name with no space between them.
            sSql = sSql & "             ( NVL(SAC_ALIAS,'Dr.')"
            sSql = sSql & "    ||doc_name"
            sSql = sSql & "   ) ApproveDoctor,scanresult.SRC_RADDOCODE,"
            sSql = sSql & " (SELECT "
            sSql = sSql & "   initcap(DTC_DESC) "
            sSql = sSql & "  FROM "
            sSql = sSql & "    doctype "
            sSql = sSql & "  WHERE "
            sSql = sSql & "    doctype.dt_code=doctor.dt_code) DTC_DESC,Nvl(Tsc_Addendumentered,'N') Tsc_Addendumentered "
            ' DOCTOR and SALUTATION are outer-joined with (+), so a scan with no radiologist code
            ' still returns a row with null doctor fields. FORMATEDFORM and TESTRESULT are inner
            ' joins, so a scan without a matching form or test result row is dropped. TESTRESULT
            ' is matched on serial number, sub-product code and count together.
            sSql = sSql & "  FROM SCANRESULT, FORMATEDFORM, DOCTOR ,TESTRESULT,SALUTATION"
            sSql = sSql & " WHERE     SCANRESULT.FORMID = FORMATEDFORM.FORMID "
            sSql = sSql & "       AND SCANRESULT.SRC_RADDOCODE = DOCTOR.do_code(+) "
            sSql = sSql & "       AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
            sSql = sSql & "      AND TESTRESULT.BMC_SLNO = scanresult.BMC_SLNO "
            sSql = sSql & "       AND TESTRESULT.TSC_PDCODESUB = scanresult.tsc_pdcodesub "
            sSql = sSql & "       AND TESTRESULT.BMC_CNT = scanresult.BMC_CNT "
            sSql = sSql & "       AND scanresult.bmc_slno = :pBmcSlno "
            ' Oracle parameters are bound by the :name in the SQL, so the order in which they are
            ' added does not matter. Trim is called directly on each argument, so a Nothing
            ' argument throws here and ends in the Catch block, which returns Nothing.
            cm.Parameters.AddWithValue("pBmcSlno", bmcslno.Trim())
            ' The single-value branch binds each argument whole, so a comma in an argument is
            ' compared literally instead of being split.
            If FPrint = "N" Then
                sSql = sSql & "       AND scanresult.bmc_cnt = :pBmcCnt "
                sSql = sSql & "       AND scanresult.pd_code = :pPdCode "
                sSql = sSql & "       AND scanresult.tsc_pdcodesub = :pPdCodeSub "
                cm.Parameters.AddWithValue("pBmcCnt", bmcCnt.Trim())
                cm.Parameters.AddWithValue("pPdCode", pdcode.Trim())
                cm.Parameters.AddWithValue("pPdCodeSub", PdCodeSub.Trim())
            Else
                ' Each call uses a different prefix, so the generated parameter names from the
                ' three lists never collide within the one command.
                sSql = sSql & "       AND scanresult.bmc_cnt  in (" & AddInListParameters(cm, "pBmcCnt", bmcCnt.Trim()) & ") "
                sSql = sSql & "       AND scanresult.pd_code in (" & AddInListParameters(cm, "pPdCode", pdcode.Trim()) & ") "
                sSql = sSql & "       AND scanresult.tsc_pdcodesub in (" & AddInListParameters(cm, "pPdCodeSub", PdCodeSub.Trim()) & ") "
            End If

            cm.CommandText = sSql
            ' ExecuteReader runs only after CommandText is assigned the finished SQL, and every
            ' placeholder in that SQL already has its parameter added by this point.
            Using rd As OracleDataReader = cm.ExecuteReader()
                dt.Load(rd)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' The failure path is the same as in the OleDb methods: the error is logged with the
            ' request URL and Nothing is returned.
            oAppSetting.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close is called here as well as after the load. This path also releases the
            ' connection when the Try block failed before reaching its own Close.
            cn.Close()
            cm.Dispose()
            cn.Dispose()
            oAppSetting = Nothing
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated value list into separate named parameters on cm and returns the
    ''' matching placeholder text for an SQL IN clause, so list values are bound rather than joined
    ''' into the SQL.
    ''' </summary>
    Private Function AddInListParameters(ByVal cm As OracleCommand, ByVal sPrefix As String, ByVal sList As String) As String
        Dim names As New List(Of String)
        ' A comma always splits, even inside quotes. An empty sList still gives one empty item,
        ' and so one parameter bound to an empty string.
        Dim items() As String = sList.Split(","c)
        For i As Integer = 0 To items.Length - 1
            Dim sItem As String = items(i).Trim()
            ' Surrounding single quotes are stripped and doubled quotes are collapsed, so lists
            ' written in SQL literal style bind as plain values. For "'A1', 'B''C', D", the items
            ' bind as A1, B'C and D. The length check keeps a lone "'" from reaching Substring
            ' with a negative length.
            If sItem.Length >= 2 AndAlso sItem.StartsWith("'") AndAlso sItem.EndsWith("'") Then
                sItem = sItem.Substring(1, sItem.Length - 2).Replace("''", "'")
            End If
            ' Names are the prefix plus the item's zero-based index: with prefix pPdCode, three
            ' items become pPdCode0, pPdCode1 and pPdCode2.
            Dim sName As String = sPrefix & i.ToString()
            cm.Parameters.AddWithValue(sName, sItem)
            names.Add(":" & sName)
        Next
        ' Returns the placeholders in item order, such as ":pPdCode0, :pPdCode1, :pPdCode2", ready
        ' to sit between the parentheses of IN ( ).
        Return String.Join(", ", names.ToArray())
    End Function
End Class
