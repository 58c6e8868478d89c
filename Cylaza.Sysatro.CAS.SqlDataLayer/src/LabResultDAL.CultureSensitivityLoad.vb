' Reads microbiology culture and sensitivity data, and the list of active lab counters, from an
' OLE DB database into DataTables. Each public function opens its own connection from the
' AppSettings connection string and builds its SQL by concatenation. Every "?" placeholder gets a
' positional parameter, added in the same order as the text. The reader is loaded into a DataTable
' and returned. On any exception the function logs through AppSettings.SaveTextToFile and returns
' Nothing. The private helper turns comma-separated codes into parameterised IN lists for the
' header query's "P" mode.
Imports Microsoft.VisualBasic
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Reflection
Imports System.Web

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the culture header rows for one bill serial number. MICROMAST is inner-joined to
    ''' BILLMAST, testresult, SPECIMEN, ORGANISM, MICROINVGST and LABTECHNICIAN, so a master row
    ''' with no match in any of these is dropped. With Fprint "N", pdcode and bmccnt are single
    ''' values matched exactly. With "P", each is a comma-separated list matched with IN, so one
    ''' call can return several tests.
    ''' </summary>
    Public Function GetCultureAndSencitivityGenInfoLoad(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String, Optional ByVal Fprint As Char = "N") As DataTable
        Dim objAppsettings As New AppSettings
        Dim cmdToExcute As OleDbCommand
        Dim ConToExecute As New OleDbConnection
        cmdToExcute = New OleDbCommand
        ' The table exists before the Try so Load can fill it. dtLoadDetailss is assigned only
        ' after a successful load.
        Dim objds As DataTable = New DataTable
        Dim dtLoadDetailss As DataTable
        Dim sqlstr As String = ""

        Dim strOutput As String = ""

        Try

            ConToExecute.ConnectionString = objAppsettings.GetConnectionString()
            ConToExecute.Open()
            cmdToExcute.Connection = ConToExecute
            sqlstr = "     SELECT MICROMAST.SM_CODE,  "
            sqlstr &= "         MICROMAST.MI_CODE,             "
            sqlstr &= "         MICROMAST.MRC_SMEAR, "
            sqlstr &= "            MICROMAST.MRD_RECEIPT,     "
            sqlstr &= "         MICROMAST.OR_CODE1,   "
            sqlstr &= "                 MICROMAST.OR_CODE2,"
            ' These scalar subqueries resolve the unqualified OR_CODE2 to MICROMAST. A missing
            ' code yields a null description instead of removing the row. If a code matches more
            ' than one ORGANISM row, the whole query fails.
            sqlstr &= "      (select  ORC_DESC from ORGANISM where OR_CODE=OR_CODE2) as organism2,"
            sqlstr &= "      MICROMAST.OR_CODE3,"
            sqlstr &= "            (select  ORC_DESC from ORGANISM where OR_CODE=OR_CODE3) as organism3,"
            sqlstr &= "      MICROMAST.OR_CODE4,"
            sqlstr &= "            (select  ORC_DESC from ORGANISM where OR_CODE=OR_CODE4) as organism4,"
            sqlstr &= "      MICROMAST.GR_CODE1,"
            ' initcap returns the growth description with each word capitalised. As with the
            ' organisms, the join is by subquery, so empty GR_CODE slots become null.
            sqlstr &= "           (select  initcap(GRC_DESC) GRC_DESC from GROWTH where GR_CODE=GR_CODE1) as Growth1,"
            sqlstr &= "      MICROMAST.GR_CODE2,"
            sqlstr &= "            (select  initcap(GRC_DESC) GRC_DESC from GROWTH where GR_CODE=GR_CODE2) as Growth2,"
            sqlstr &= "      MICROMAST.GR_CODE3,"
            sqlstr &= "            (select  initcap(GRC_DESC) GRC_DESC from GROWTH where GR_CODE=GR_CODE3) as Growth3,"
            sqlstr &= "      MICROMAST.GR_CODE4,"
            sqlstr &= "            (select  initcap(GRC_DESC) GRC_DESC from GROWTH where GR_CODE=GR_CODE4) as Growth4,"
            sqlstr &= "     MICROMAST.MRC_DONE,      MICROMAST.OU_CODE,  "
            sqlstr &= "         MICROMAST.BMC_SLNO,  MICROMAST.pd_code,(select PDC_DESC from prodescription where prodescription.pd_code=MICROMAST.pd_code) as PDC_DESC, "
            sqlstr &= "         MICROMAST.US_CODE,   "
            sqlstr &= "         MICROMAST.MRC_CANCEL,   "
            sqlstr &= "         MICROMAST.MRC_PRINTED,   "
            sqlstr &= "         MICROMAST.MRC_SLNO  ,"
            sqlstr &= "            MICROMAST.MR_NO,   "
            sqlstr &= "         MICROMAST.MRD_DATE,MRC_LABNO,CLINICAL_DETL,MRC_DIAGNOSIS,MRC_SITE,MRD_COLLDATE,"
            ' PDC_REPTYPE is always the literal 'L' for these rows. nvl turns a null TSC_PRINTED
            ' or TSC_CHECKED into 'N', so callers see only concrete flags.
            sqlstr &= "            CENTRALLINE,NOSOCOMIAL,MRC_OPINION,MICROMAST.bmc_cnt,'L' PDC_REPTYPE,SPECIMEN.SMC_DESC,ORGANISM.ORC_DESC as Organism1 ,MICROINVGST.MIC_DESC,LABTECHNICIAN.LTC_DESC,MRC_LABNO,MRC_DONE,(SELECT PGC_DESC FROM PROGROUP WHERE PROGROUP.PG_CODE=testresult.PG_CODE) TESTGROUPNAME,nvl(testresult.TSC_PRINTED,'N') TSC_PRINTED,nvl(testresult.TSC_CHECKED,'N') TSC_CHECKED,testresult.LT_CODE  "
            sqlstr &= "    FROM BILLMAST,   "
            sqlstr &= "         MICROMAST,   "
            sqlstr &= "         testresult,specimen,ORGANISM,MICROINVGST,LABTECHNICIAN"
            sqlstr &= "   WHERE  MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO  and"
            sqlstr &= "   SPECIMEN.SM_CODE=MICROMAST.SM_CODE and "
            sqlstr &= "     MICROINVGST.MI_CODE=MICROMAST.MI_CODE and "
            ' Only the first organism is a real join. A culture with no OR_CODE1 matching ORGANISM
            ' returns no header row at all.
            sqlstr &= "     ORGANISM.OR_CODE=MICROMAST.OR_CODE1 and "
            ' The technician is found through MRC_DONE, which holds an LT_CODE; that column is
            ' also returned raw.
            sqlstr &= "     LABTECHNICIAN.LT_CODE=micromast.MRC_DONE and"

            sqlstr &= "         testresult.bmc_slno =BILLMAST.BMC_SLNO  and"
            sqlstr &= "                testresult.TSC_PDCODESUB=MICROMAST.pd_code and"
            sqlstr &= "                testresult.bmc_cnt=MICROMAST.bmc_cnt and"
            ' OLE DB ignores the parameter name and binds by position. Each AddWithValue must
            ' follow the "?" it belongs to, in text order.
            sqlstr &= "                ( testresult.bmc_slno = ?) and "
            cmdToExcute.Parameters.AddWithValue("?", Bmcslno.Trim())

            ' Fprint defaults to "N", so callers that omit it get the single-test filter.
            If Fprint = "N" Then
                sqlstr &= "                ( testresult.TSC_PDCODESUB = ?) and "
                cmdToExcute.Parameters.AddWithValue("?", pdcode.Trim())
                sqlstr &= "                ( testresult.bmc_cnt = ?)  "
                cmdToExcute.Parameters.AddWithValue("?", bmccnt.Trim())

            ElseIf Fprint = "P" Then
                ' Example: pdcode "'A1', 'B''2'" appends "?,?" with values A1 and B'2. The pdcode
                ' helper call runs before the bmccnt call, so its parameters come first, matching
                ' the text order.
                sqlstr &= "                 testresult.TSC_PDCODESUB in (" & AddInListParametersTrimInQuotes(cmdToExcute, pdcode.Trim()) & ") and "
                sqlstr &= "                testresult.bmc_cnt in (" & AddInListParametersTrimInQuotes(cmdToExcute, bmccnt.Trim()) & ")  "

            End If

            cmdToExcute.CommandText = sqlstr
            ' Disposing the reader inside Using releases it before the connection is closed.
            Using objOLEDB = cmdToExcute.ExecuteReader()
                objds.Load(objOLEDB)
            End Using
            ConToExecute.Close()
            dtLoadDetailss = objds

        Catch ex As Exception
            ' The log line records the declaring type, the method name, the message and the
            ' current request's raw URL. The function then returns Nothing, so callers must test
            ' for Nothing rather than expect an exception.
            objAppsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on both success and the early Return Nothing, so the command and connection are
            ' always disposed.
            cmdToExcute.Dispose()
            ConToExecute.Dispose()
        End Try
        Return dtLoadDetailss
    End Function
    ''' <summary>
    ''' Splits values on commas and trims each item. If an item is wrapped in single quotes, it
    ''' strips that one pair and turns doubled quotes into single ones. Each item becomes one
    ''' positional parameter, and the placeholders come back joined by commas. An empty string still
    ''' gives one "?" bound to an empty value. A comma inside quotes still splits the item, because
    ''' splitting happens first.
    ''' </summary>
    Private Function AddInListParametersTrimInQuotes(ByVal cmd As OleDbCommand, ByVal values As String) As String
        Dim placeholders As New System.Collections.Generic.List(Of String)
        For Each item As String In values.Split(","c)
            Dim value As String = item.Trim()
            ' The length check stops a lone "'" from being treated as quoted, where Substring(1,
            ' -1) would throw. An item quoted at only one end is kept as it is.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2).Replace("''", "'").Trim()
            End If
            placeholders.Add("?")
            cmd.Parameters.AddWithValue("?", value)
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function
    ''' <summary>
    ''' Returns the antibiotic sensitivity grid for one test. The first branch gives the saved
    ''' MICRODETL rows with MRC_ANTITAKEN 'N', flagged Saved 1 and Removed 0. The UNION ALL adds
    ''' every active antibiotic not already among those codes, with blank MIC and sensitivity
    ''' values, zero zones, Saved 0 and Removed 1. The caller gets one row per saved or available
    ''' antibiotic.
    ''' </summary>
    Public Function GetAntiBioticEntry(ByVal Bmcslno As String, ByVal bmccnt As String, ByVal pdcode As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim cmdToExcute As OleDbCommand
        Dim ConToExecute As New OleDbConnection
        cmdToExcute = New OleDbCommand
        Dim objds As DataTable = New DataTable
        Dim dtLoadDetailss As DataTable
        Dim sqlstr As String = ""

        Dim strOutput As String = ""

        Try

            ConToExecute.ConnectionString = objAppsettings.GetConnectionString()
            ConToExecute.Open()
            cmdToExcute.Connection = ConToExecute


            sqlstr = "  SELECT AN_CODE, "
            sqlstr &= "                MRC_MIC1, "
            sqlstr &= "                MRC_MIC2, "
            sqlstr &= "                MRC_MIC3, "
            sqlstr &= "                MRC_MIC4, "
            sqlstr &= "                MRC_SEN1, "
            sqlstr &= "                MRC_SEN2, "
            sqlstr &= "                MRC_SEN3, "
            sqlstr &= "                MRC_SEN4, "
            ' nvl makes saved rows carry 0 for a missing zone. This matches the literal 0 the
            ' second branch supplies.
            sqlstr &= "               nvl(MRN_ZONE1,0) MRN_ZONE1, "
            sqlstr &= "               nvl( MRN_ZONE2,0) MRN_ZONE2, "
            sqlstr &= "               nvl( MRN_ZONE3,0) MRN_ZONE3, "
            sqlstr &= "               nvl( MRN_ZONE4,0) MRN_ZONE4, "
            sqlstr &= "                MRC_SEN5, "
            sqlstr &= "                ANC_MINIM, "
            sqlstr &= "                ANC_DESC, "
            sqlstr &= "                anc_alias, "
            sqlstr &= "                MRC_SLNO, "
            sqlstr &= "                MRC_ANTITAKEN, "
            sqlstr &= "                ANC_MINIMUM, "
            sqlstr &= "                MRD_EDDATE,Saved,Removed  "
            ' UNION ALL pairs columns by position, so both inner selects must list the same
            ' columns in the same order. The outer select then picks them by name.
            sqlstr &= "  FROM ( (SELECT MRC_MIC1, "
            sqlstr &= "                 MRC_MIC2, "
            sqlstr &= "                 MRC_MIC3, "
            sqlstr &= "                 MRC_MIC4, "
            sqlstr &= "                 MICRODETL.MRC_SEN1, "
            sqlstr &= "                 MICRODETL.MRC_SEN2, "
            sqlstr &= "                 MICRODETL.MRC_SEN3, "
            sqlstr &= "                 MICRODETL.MRC_SEN4, "
            sqlstr &= "                 MICRODETL.MRN_ZONE1, "
            sqlstr &= "                 MICRODETL.MRN_ZONE2, "
            sqlstr &= "                 MICRODETL.MRN_ZONE3, "
            sqlstr &= "                 MICRODETL.MRN_ZONE4, "
            sqlstr &= "                 MICRODETL.MRC_SEN5, "
            sqlstr &= "                 ANTIBIOTICS.ANC_MINIM, "
            sqlstr &= "                 ANTIBIOTICS.ANC_DESC, "
            sqlstr &= "                 ANTIBIOTICS.anc_alias, "
            sqlstr &= "                 MICRODETL.MRC_SLNO, "
            sqlstr &= "                 MICRODETL.AN_CODE, "
            sqlstr &= "                 MRC_ANTITAKEN, "
            sqlstr &= "                 ANTIBIOTICS.ANC_MINIMUM, "
            sqlstr &= "                 MICRODETL.MRD_EDDATE,1 Saved,0 Removed "
            sqlstr &= "            FROM ANTIBIOTICS, "
            sqlstr &= "                 MICRODETL, "
            sqlstr &= "                 MICROMAST, "
            sqlstr &= "                 BILLMAST, "
            sqlstr &= "                 testresult "
            sqlstr &= "           WHERE     MICRODETL.AN_CODE = ANTIBIOTICS.AN_CODE "
            sqlstr &= "                 AND MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO "
            sqlstr &= "                 AND micromast.mrc_slno = microdetl.mrc_slno "
            sqlstr &= "                 AND testresult.bmc_slno = BILLMAST.BMC_SLNO "
            sqlstr &= "                 AND testresult.TSC_PDCODESUB = MICROMAST.pd_code "
            sqlstr &= "                 AND testresult.bmc_cnt = MICROMAST.bmc_cnt "
            sqlstr &= "                 AND (testresult.bmc_slno = ?) "
            ' These three values are bound again further down, because the NOT IN subquery repeats
            ' the same filter with its own positional placeholders. Six parameters in all.
            cmdToExcute.Parameters.AddWithValue("?", Bmcslno.Trim())
            sqlstr &= "                 AND (testresult.TSC_PDCODESUB = ?) "
            cmdToExcute.Parameters.AddWithValue("?", pdcode.Trim())
            sqlstr &= "                 AND (testresult.bmc_cnt = ?) "
            cmdToExcute.Parameters.AddWithValue("?", bmccnt.Trim())
            ' Only rows with MRC_ANTITAKEN 'N' count as saved. This same condition in the subquery
            ' decides which antibiotics are offered as new.
            sqlstr &= "                 AND MRC_ANTITAKEN = 'N') "
            sqlstr &= "        UNION ALL "
            ' Empty strings and zeros pad the unsaved antibiotics so each column's type lines up
            ' with the first branch.
            sqlstr &= "        (SELECT '' MRC_MIC1, "
            sqlstr &= "                '' MRC_MIC2, "
            sqlstr &= "                '' MRC_MIC3, "
            sqlstr &= "                '' MRC_MIC4, "
            sqlstr &= "                '' MRC_SEN1, "
            sqlstr &= "                '' MRC_SEN2, "
            sqlstr &= "                '' MRC_SEN3, "
            sqlstr &= "                '' MRC_SEN4, "
            sqlstr &= "                0 MRN_ZONE1, "
            sqlstr &= "                0 MRN_ZONE2, "
            sqlstr &= "                0 MRN_ZONE3, "
            sqlstr &= "                0 MRN_ZONE4, "
            sqlstr &= "                '' MRC_SEN5, "
            sqlstr &= "                  antibiotics.ANC_MINIM, "
            sqlstr &= "                  antibiotics.ANC_DESC, "
            sqlstr &= "                   antibiotics.anc_alias, "
            sqlstr &= "                '' MRC_SLNO, "
            sqlstr &= "                antibiotics.AN_CODE, "
            sqlstr &= "                '' MRC_ANTITAKEN, "
            sqlstr &= "                antibiotics.ANC_MINIMUM, "
            ' Unsaved rows take the database's current date as MRD_EDDATE, since they have no edit
            ' date of their own.
            sqlstr &= "                SYSDATE MRD_EDDATE,0 Saved,1 Removed "
            sqlstr &= "           FROM antibiotics "
            ' ANC_STATUS 'Y' limits the offered antibiotics to active ones. Saved rows in the
            ' first branch are returned even if their antibiotic is no longer active.
            sqlstr &= "          WHERE ANTIBIOTICS.ANC_STATUS = 'Y'  and antibiotics.AN_CODE NOT IN "
            sqlstr &= "                   (SELECT MICRODETL.AN_CODE "
            sqlstr &= "                      FROM ANTIBIOTICS, "
            sqlstr &= "                           MICRODETL, "
            sqlstr &= "                           MICROMAST, "
            sqlstr &= "                           BILLMAST, "
            sqlstr &= "                           testresult "
            sqlstr &= "                     WHERE     MICRODETL.AN_CODE = ANTIBIOTICS.AN_CODE "
            sqlstr &= "                           AND MICROMAST.BMC_SLNO = BILLMAST.BMC_SLNO "
            sqlstr &= "                           AND micromast.mrc_slno = microdetl.mrc_slno "
            sqlstr &= "                           AND testresult.bmc_slno = BILLMAST.BMC_SLNO "
            sqlstr &= "                           AND testresult.TSC_PDCODESUB = MICROMAST.pd_code "
            sqlstr &= "                           AND testresult.bmc_cnt = MICROMAST.bmc_cnt "
            sqlstr &= "                           AND (testresult.bmc_slno = ?) "
            cmdToExcute.Parameters.AddWithValue("?", Bmcslno.Trim())
            sqlstr &= "                           AND (testresult.TSC_PDCODESUB = ?) "
            cmdToExcute.Parameters.AddWithValue("?", pdcode.Trim())
            sqlstr &= "                           AND (testresult.bmc_cnt = ?) "
            cmdToExcute.Parameters.AddWithValue("?", bmccnt.Trim())
            ' The three closing parentheses end the subquery, the second branch and the FROM
            ' clause's derived table.
            sqlstr &= "                           AND MRC_ANTITAKEN = 'N')))  "
            cmdToExcute.CommandText = sqlstr
            Using objOLEDB = cmdToExcute.ExecuteReader()
                objds.Load(objOLEDB)
            End Using
            ConToExecute.Close()
            dtLoadDetailss = objds

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExcute.Dispose()
            ConToExecute.Dispose()
        End Try
        Return dtLoadDetailss
    End Function
    ''' <summary>
    ''' Returns the active bill counters whose OU_CODE is some hospital's lab outlet, with the
    ''' hospital description and code, sorted by counter description. It takes no parameters.
    ''' </summary>
    Public Function GetDefaultLab() As DataTable
        Dim objAppsettings As New AppSettings
        Dim cmdToExcute As OleDbCommand
        Dim ConToExecute As New OleDbConnection
        cmdToExcute = New OleDbCommand
        Dim objds As DataTable = New DataTable
        Dim dtLoadDetailss As DataTable
        Dim sqlstr As String = ""

        Dim strOutput As String = ""

        Try

            ConToExecute.ConnectionString = objAppsettings.GetConnectionString()
            ConToExecute.Open()
            cmdToExcute.Connection = ConToExecute

            sqlstr = "            SELECT BCC_DESC,"
            sqlstr &= "        MHC_DESC,"
            sqlstr &= "        OU_CODE,"
            sqlstr &= "        BILLCOUNTER.MH_CODE"
            sqlstr &= "   FROM BILLCOUNTER, multihospital"
            sqlstr &= "  WHERE BILLCOUNTER.BCC_STATUS = 'Y' "
            ' A counter appears once for each MULTIHOSPITAL row whose LABOUTLET equals its
            ' OU_CODE. A counter shared by two hospitals therefore comes back twice.
            sqlstr &= "        AND MULTIHOSPITAL.LABOUTLET = BILLCOUNTER.ou_code"
            sqlstr &= "    ORDER BY BCC_DESC ASC"

            cmdToExcute.CommandText = sqlstr
            Using objOLEDB = cmdToExcute.ExecuteReader()
                objds.Load(objOLEDB)
            End Using
            ConToExecute.Close()
            dtLoadDetailss = objds

        Catch ex As Exception
            ' As in the other functions, errors are logged and Nothing is returned, so a failed
            ' lookup cannot be told apart from a null result except through the log.
            objAppsettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExcute.Dispose()
            ConToExecute.Dispose()
        End Try
        Return dtLoadDetailss
    End Function

End Class
