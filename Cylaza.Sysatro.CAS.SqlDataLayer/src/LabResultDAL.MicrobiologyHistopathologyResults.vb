' Five report readers fetch one lab sample's results for a given report type, each returning a
' DataTable built from its own Oracle query. Every reader follows the same path. It opens a fresh
' connection from AppSettings and builds a SELECT that joins TESTRESULT to BILLDETL and a detail
' table for that report type. It binds the sample serial, plus any optional filters, as named
' parameters, then loads the whole reader into a DataTable. On any exception the failure is logged
' and Nothing is returned, so callers must tell a failed call (Nothing) apart from a sample with
' no rows (an empty table). Other than assigning sClinicalUser, the readers share no state, and no
' call order between them is required.
Imports System.Web
Imports System.Data.OracleClient
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Data
Imports System.Reflection
Imports FentaVo.Sysatro.CAS.Core


Partial Public Class LabResultDAL


#Region "Report Data "
    ''' <summary>
    ''' Returns microbiology result rows for a sample serial. TESTRESULT is joined to MICROMAST on
    ''' serial and count. Each MICRODETL antibiotic row is outer-joined to that, so a sample with
    ''' three antibiotic detail rows gives three output rows, and a sample with none gives one row
    ''' with null antibiotic columns. BMC_CNT and TSC_PDCODESUB narrow the result only when they are
    ''' non-empty. showantibiotic acts only when it is exactly "N".
    ''' </summary>
    Public Function GetMicrobiology(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "", Optional ByVal TSC_PDCODESUB As String = "", Optional ByVal showantibiotic As String = "") As DataTable
        ' Each call makes its own AppSettings, which supplies the connection string, the clinical
        ' user and the error log writer used below.
        Dim dpath As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTableInv As New DataTable
        Dim objOracleConnection As OracleConnection
        Dim objDatatable As Data.DataTable

        Dim sqlQuery As String = ""
        Dim DataPath As String = ""

        ' The connection is created before the Try so that the Finally block can dispose it even
        ' when Open fails.
        objOracleConnection = New OracleConnection
        Dim objOracleCommand As New OracleCommand

        Try

            ' A bad connection string or a failed Open throws inside the Try, so it ends in the
            ' logged, Nothing-returning path.
            objOracleConnection.ConnectionString = dpath.GetConnectionStringForFunc
            objOracleConnection.Open()
            objOracleCommand.Connection = objOracleConnection

            ' Refreshes the instance's sClinicalUser from settings on every call; the query built
            ' below does not use it.
            sClinicalUser = dpath.GetClinicalUser

            ' The resolved report type prefers the result's own PDC_TESTREPTYPE over the product
            ' description's PDC_REPTYPE. If A.PDC_TESTREPTYPE is null, NVL gives '-', DECODE
            ' matches '-' and returns E.PDC_REPTYPE. If it holds 'M', 'M' is returned unchanged.
            sqlQuery = "  SELECT  B.BMC_SLNO, "
            sqlQuery += "        DECODE (NVL (A.PDC_TESTREPTYPE, '-'), '-', E.PDC_REPTYPE, A.PDC_TESTREPTYPE)  PDC_REPTYPE,   "
            sqlQuery += "        E.PDC_DESC,   B.MRC_SLNO,  B.MRD_DATE, B.MRC_SMEAR,     "
            sqlQuery += "        B.GR_CODE1,  B.GR_CODE2, B.GR_CODE3, B.GR_CODE4,   "
            sqlQuery += "        B.OR_CODE1,  B.OR_CODE2, B.OR_CODE3, B.OR_CODE4,   "
            sqlQuery += "        A.BMD_COLL,  C.MIC_DESC,  D.SMC_DESC ,  B. MRC_SLNO,  G.ANC_MINIMUM,   "
            sqlQuery += "        G.ANC_DESC,    F.MRC_SEN1,   F.MRC_SEN2,    F.MRC_SEN3, F.MRC_SEN4,  F.MRN_ZONE1,  F.MRN_ZONE2,  F.MRN_ZONE3,  F.MRN_ZONE4,   "
            sqlQuery += "        O1.ORC_DESC ORC_DESC1,O2.ORC_DESC ORC_DESC2,O3.ORC_DESC ORC_DESC3,O4.ORC_DESC ORC_DESC4,   "
            sqlQuery += "        W1.GRC_DESC GRC_DESC1,W2.GRC_DESC GRC_DESC2,W3.GRC_DESC GRC_DESC3,W4.GRC_DESC GRC_DESC4 ,  "
            sqlQuery += "        B.MRD_RECEIPT ,  B.MRC_DONE ,  B.OU_CODE , B.MR_NO , B.MRC_LABNO, B.CLINICAL_DETL, B.MRC_DIAGNOSIS,  "
            sqlQuery += "        B.MRC_SITE,  B.MRD_COLLDATE, B.CENTRALLINE, B.NOSOCOMIAL,  B.MRC_OPINION , Preliminary_date, MRC_REMARKS,CUTOFFVAL, "
            sqlQuery += "        B.MRC_CULTUREREPORT,B.MRC_FLUIDTYPE,B.GR_CODE1_REMARKS, B.GR_CODE2_REMARKS, B.GR_CODE3_REMARKS, B.GR_CODE4_REMARKS, "
            ' STYPE is a scalar subquery. It gives null when no SpecimenType matches B.ST_CODE. If
            ' more than one row matches, Oracle fails the whole query, and the method then returns
            ' Nothing.
            sqlQuery += "        DOZE, DURATION, MRC_ANTITAKEN, MRC_SEN5,B.MRC_COMMENTS ,B.MRC_FLUIDTYPE,(SELECT P.STC_DESC FROM SpecimenType P WHERE P.ST_CODE = B.ST_CODE) STYPE,"
            'WR-MB046 Microbiology Benchmark
            sqlQuery += "  B.MRN_SAMPLEVOL,DECODE(B.MRC_RESULTSTATUS,'P','Preliminary','F','Final','') STATUSSTR, B.MRD_RESULTTIME,"
            ' GROWTH holds more than one kind of entry, told apart by GRC_TYPE. The 'I' and 'C'
            ' filters keep an isolation code from picking up a culture description that has the
            ' same GR_CODE.
            sqlQuery += " (SELECT  GRC_DESC FROM GROWTH WHERE GR_CODE=B.MRC_ISOLATION  AND GRC_TYPE= 'I' ) ISOLATION, "
            sqlQuery += " (SELECT  GRC_DESC FROM GROWTH WHERE GR_CODE=B.MRC_CULTURE  AND GRC_TYPE= 'C' ) CULTURE, "
            'End WR-MB046 Microbiology Benchmark
            sqlQuery += " F.MRC_MIC1, "
            sqlQuery += "     F.MRC_MIC2,"
            sqlQuery += "     F.MRC_MIC3,"
            sqlQuery += "     F.MRC_MIC4,"
            'WR009169_Microbiology_Antibiogram
            sqlQuery += " B.MRC_MSCOPYCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_MSCOPYCODE) microscopy, "
            sqlQuery += " B.MRC_PUSCELLCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_PUSCELLCODE) puscell,  "
            sqlQuery += " B.MRC_EPITHCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_EPITHCODE) Epi_Cell, "
            sqlQuery += " B.MRC_GSTAINCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_GSTAINCODE) Gram_Strain,"
            sqlQuery += " B.MRC_ZIEHLCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_ZIEHLCODE) MRC_Ziehl, "
            sqlQuery += " B.MRC_GRADECODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_GRADECODE) grading,"
            sqlQuery += " B.MRC_FSTIANCODE,(SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_FSTIANCODE) Flu_starin, "
            sqlQuery += " B.MRC_SSTIANCODE, (SELECT MAC_DESC FROM MICROAGENT WHERE MA_CODE=B.MRC_SSTIANCODE) special_starin "
            ' Old-style comma joins are used; Oracle's (+) marks the side that may be missing,
            ' making those joins outer joins.
            sqlQuery += "  FROM TESTRESULT A,  "
            sqlQuery += "       MICROMAST B,  "
            sqlQuery += "       MICROINVGST C,  "
            sqlQuery += "       SPECIMEN D,  "
            sqlQuery += "       PRODESCRIPTION E,MICRODETL F, ANTIBIOTICS G,  "
            sqlQuery += "       ORGANISM O1,ORGANISM O2,ORGANISM O3,ORGANISM O4,  " '2014/02/04:organism multiplied
            sqlQuery += "       GROWTH W1,GROWTH W2,GROWTH W3,GROWTH W4,BILLDETL BILL  "
            ' Joining on both BMC_SLNO and BMC_CNT keeps rows from different counts of the same
            ' serial from pairing with each other. Without the count join, two counts would each
            ' match both MICROMAST rows.
            sqlQuery += " WHERE   A.BMC_SLNO = B.BMC_SLNO  " '2014/02/07:bmc_cnt join
            sqlQuery += " AND   A.BMC_cnt = B.BMC_cnt "
            sqlQuery += "       AND B.MI_CODE = C.MI_CODE  "
            sqlQuery += "       AND B.SM_CODE = D.SM_CODE  "
            ' Both the product description and the micro master row are matched through
            ' A.TSC_PDCODESUB, the sub-test code, rather than the billed PD_CODE.
            sqlQuery += "       AND E.PD_CODE = A.TSC_PDCODESUB  "
            sqlQuery += "       AND B.PD_CODE = A.TSC_PDCODESUB  "
            ' The detail row is outer-joined to the master, and the antibiotic is outer-joined to
            ' the detail row. A master row with no detail still appears, with null F and G
            ' columns.
            sqlQuery += "        AND B.MRC_SLNO=F.MRC_SLNO(+)  "
            sqlQuery += "        AND  F.AN_CODE = G.AN_CODE(+)  "
            ' Each of the four growth and organism slots has its own alias and outer join, so an
            ' empty slot such as a null GR_CODE3 leaves only GRC_DESC3 null and keeps the row.
            sqlQuery += "        AND B.GR_CODE1=W1.GR_CODE(+)  "
            sqlQuery += "        AND B.GR_CODE2=W2.GR_CODE(+)  "
            sqlQuery += "        AND B.GR_CODE3=W3.GR_CODE(+)  "
            sqlQuery += "        AND B.GR_CODE4=W4.GR_CODE(+)  "
            sqlQuery += "         AND B.OR_CODE1=O1.OR_CODE(+)  "
            sqlQuery += "        AND B.OR_CODE2=O2.OR_CODE(+)  "
            sqlQuery += "        AND B.OR_CODE3=O3.OR_CODE(+)  "
            sqlQuery += "        AND B.OR_CODE4=O4.OR_CODE(+)     "
            ' BILLDETL is an inner join on serial, count and A.PD_CODE, so results that have no
            ' matching billing detail row never appear.
            sqlQuery += "        AND A.BMC_SLNO = BILL.BMC_SLNO   "
            sqlQuery += "        AND A.BMC_CNT = BILL.BMC_CNT   "
            sqlQuery += "        AND A.pd_code = BILL.pd_Code   "
            ' A Nothing serial is turned into an empty string before binding rather than raising.
            ' The parameter is bound by name, so adding it here, before later fragments, has no
            ' effect on matching.
            sqlQuery += "       AND b.bmc_slno = :slno "
            objOracleCommand.Parameters.AddWithValue("slno", If(BMC_SlNo, ""))


            ' An explicit Nothing passed for BMC_CNT throws on .Length inside the Try, so the call
            ' logs the error and returns Nothing. Omitting the argument uses "" and skips the
            ' filter.
            If BMC_CNT.Length > 0 Then
                sqlQuery += "      AND A.BMC_CNT=:cnt "
                objOracleCommand.Parameters.AddWithValue("cnt", BMC_CNT)
            End If

            ' Unlike GetFormatedFormResult, the sub-test code is bound as given, without trimming.
            If TSC_PDCODESUB.Length > 0 Then
                sqlQuery += "      AND A.TSC_PDCODESUB =:pdcodesub "
                objOracleCommand.Parameters.AddWithValue("pdcodesub", TSC_PDCODESUB)
            End If

            'CV Nrl-urgent_usa21_n2-00005
            If showantibiotic = "N" Then
                ' Excludes detail rows flagged in any of the four hide columns. Rows with no
                ' MICRODETL match still pass, because NVL turns their null flags into 'N'. For
                ' example, a row with MRC_HIDEINPRINT3 = 'Y' is dropped, while a master-only row
                ' survives.
                sqlQuery += "AND Nvl(F.MRC_HIDEINPRINT,'N') = 'N'"
                sqlQuery += "AND Nvl(F.MRC_HIDEINPRINT2,'N') = 'N'"
                sqlQuery += "AND Nvl(F.MRC_HIDEINPRINT3,'N') = 'N'"
                sqlQuery += "AND Nvl(F.MRC_HIDEINPRINT4,'N') = 'N'"
            End If

            ' CommandText is set only after every optional fragment has been appended, so the text
            ' and the bound parameters agree.
            objOracleCommand.CommandText = sqlQuery

            ' Load reads every row into the table before the Using block ends. The reader is
            ' therefore disposed before the connection is closed, and the returned table does not
            ' depend on either.
            Using objOraDataReader As OracleDataReader = objOracleCommand.ExecuteReader()
                objDataTableInv.Load(objOraDataReader)
            End Using

            objOracleConnection.Close()

            objDatatable = objDataTableInv

        Catch ex As Exception
            ' The log entry is built from the current method and type names found by reflection,
            ' the exception message, and the raw URL of the current HTTP request. The exception
            ' object is passed along as well.
            dpath.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod().DeclaringType.Name,
                                ex, "", "")
            ' Nothing, rather than an empty table, is the only sign of failure that callers get.
            objDatatable = Nothing

        Finally
            ' Runs on both success and failure. Disposing after the explicit Close above is
            ' harmless.
            objOracleCommand.Dispose()
            objOracleConnection.Dispose()

        End Try


        Return objDatatable

    End Function
    ''' <summary>
    ''' Returns checked histopathology rows for a sample. TESTRESULT is joined to billing, product
    ''' description, product group and HISTOPATHOLOGY on serial, count and sub-test code. The
    ''' pathologist lookup is outer-joined. BMC_CNT narrows the rows only when it is non-empty. An
    ''' explicit Nothing makes the call return Nothing.
    ''' </summary>
    Public Function GetHistopathology(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim dpath As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTableInv As New DataTable
        Dim objOracleConnection As OracleConnection
        Dim objDatatable As Data.DataTable

        Dim sqlQuery As String = ""
        Dim DataPath As String = ""

        objOracleConnection = New OracleConnection
        Dim objOracleCommand As New OracleCommand

        Try

            ' As in the other readers, connection failures are caught below and turn into a
            ' Nothing result.
            objOracleConnection.ConnectionString = dpath.GetConnectionStringForFunc
            objOracleConnection.Open()
            objOracleCommand.Connection = objOracleConnection

            sClinicalUser = dpath.GetClinicalUser

            ' Unlike the GTT, form and urine readers, this query returns TSC_MAIN_PDCODESUB.
            sqlQuery = "  SELECT  "
            sqlQuery += "         testresult.bmc_slno, "
            sqlQuery += "         testresult.bmc_cnt, "
            sqlQuery += "         testresult.pd_code, "
            sqlQuery += "         testresult.tsc_pdcodesub,  TESTRESULT.TSC_MAIN_PDCODESUB,"
            sqlQuery += "         testresult.TESTREMARKS, "
            sqlQuery += "         testresult.tsc_units, "
            sqlQuery += "         testresult.tsc_result, "
            sqlQuery += "         testresult.tsn_result, "
            sqlQuery += "         testresult.tsc_normal, "
            ' Only this reader replaces null normal-range bounds with 0. A result with no lower
            ' bound reads as 0 here but as DBNull in the other readers.
            sqlQuery += "         nvl(testresult.tsn_from_norm,0) tsn_from_norm, "
            sqlQuery += "         nvl(testresult.tsn_to_norm,0) tsn_to_norm , "
            ' A missing result flag reads as 'N' instead of DBNull.
            sqlQuery += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sqlQuery += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            sqlQuery += "         prodescription.pdc_desc, "
            sqlQuery += "         progroup.pgc_Desc, "
            sqlQuery += "         progroup.pg_code, "
            sqlQuery += "         testresult.bmd_coll, "
            ' tsc_resultinfile defaults to 'N' when null, so callers can test it without a null
            ' check.
            sqlQuery += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sqlQuery += "         testresult.tsc_resultfilePATH, "
            sqlQuery += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            ' histopathology.* returns every column of that table, so the result's shape follows
            ' the table. DONE_BY is repeated under the alias labTechName. The technician
            ' description found through HPC_DONE comes back as PathologistName.
            sqlQuery += "         histopathology.* ,Nvl(Tsc_Addendumentered,'N') Tsc_Addendumentered ,histopathology.DONE_BY labTechName,labtechnician.LTC_DESC PathologistName "
            sqlQuery += "    FROM testresult, "
            sqlQuery += "         prodescription, "
            sqlQuery += "         progroup, "
            sqlQuery += "         billdetl,histopathology,labtechnician "
            sqlQuery += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sqlQuery += "        AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sqlQuery += "         AND testresult.pd_code = billdetl.pd_code "
            sqlQuery += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sqlQuery += "         AND testresult.pg_Code = progroup.pg_code "
            ' The outer join keeps a report whose HPC_DONE has no LABTECHNICIAN match;
            ' PathologistName is then null.
            sqlQuery += "         AND histopathology.HPC_DONE = labtechnician.LT_CODE(+) "
            ' Only results marked TSC_CHECKED = 'Y' are returned. GetFormatedFormResult also
            ' accepts 'P'.
            sqlQuery += "         AND testresult.TSC_CHECKED = 'Y' "
            ' Filters on the resolved type 'H'. A null PDC_TESTREPTYPE with a product type of 'H'
            ' is included. A result type of 'R' overrides a product type of 'H' and excludes the
            ' row.
            sqlQuery += "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='H' "
            sqlQuery += "         and  testresult.bmc_slno = histopathology.bmc_slno "
            ' HISTOPATHOLOGY is keyed by the sub-test code, not the billed PD_CODE.
            sqlQuery += "         and TESTRESULT.tsc_pdcodesub=histopathology.pd_code "
            sqlQuery += "         AND testresult.bmc_slno = :slno "
            objOracleCommand.Parameters.AddWithValue("slno", If(BMC_SlNo, ""))
            ' The count join to HISTOPATHOLOGY always applies, even when no BMC_CNT filter is
            ' given.
            sqlQuery += "         and testresult.bmc_cnt=histopathology.bmc_cnt "
            If BMC_CNT.Length > 0 Then
                sqlQuery += "      AND testresult.BMC_CNT=:cnt "
                objOracleCommand.Parameters.AddWithValue("cnt", BMC_CNT)
            End If
            objOracleCommand.CommandText = sqlQuery

            Using objOraDataReader As OracleDataReader = objOracleCommand.ExecuteReader()
                objDataTableInv.Load(objOraDataReader)
            End Using

            objOracleConnection.Close()

            objDatatable = objDataTableInv

        Catch ex As Exception
            dpath.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod().DeclaringType.Name,
                                ex, "", "")
            objDatatable = Nothing

        Finally
            objOracleCommand.Dispose()
            objOracleConnection.Dispose()

        End Try


        Return objDatatable
    End Function
    ''' <summary>
    ''' Returns checked glucose tolerance rows, those with resolved type 'G', for a sample serial,
    ''' optionally limited to one count. GTTREPORT is matched on serial and billed PD_CODE only.
    ''' Each GTTREPORT row for that serial and code therefore pairs with every matching result row:
    ''' three GTTREPORT rows give three output rows per result.
    ''' </summary>
    Public Function GetGlucoseToleranceTest(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim dpath As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTableInv As New DataTable
        Dim objOracleConnection As OracleConnection
        Dim objDatatable As Data.DataTable

        Dim sqlQuery As String = ""
        Dim DataPath As String = ""

        objOracleConnection = New OracleConnection
        Dim objOracleCommand As New OracleCommand

        Try

            objOracleConnection.ConnectionString = dpath.GetConnectionStringForFunc
            objOracleConnection.Open()
            objOracleCommand.Connection = objOracleConnection

            sClinicalUser = dpath.GetClinicalUser

            sqlQuery = "  SELECT  "
            sqlQuery += "         testresult.bmc_slno, "
            sqlQuery += "         testresult.bmc_cnt, "
            sqlQuery += "         testresult.pd_code, "
            sqlQuery += "         testresult.tsc_pdcodesub, "
            sqlQuery += "         testresult.TESTREMARKS, "
            sqlQuery += "         testresult.tsc_units, "
            sqlQuery += "         testresult.tsc_result, "
            sqlQuery += "         testresult.tsn_result, "
            sqlQuery += "         testresult.tsc_normal, "
            ' Normal-range bounds are returned raw here, so they may be DBNull.
            sqlQuery += "         testresult.tsn_from_norm, "
            sqlQuery += "         testresult.tsn_to_norm, "
            sqlQuery += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sqlQuery += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            sqlQuery += "         prodescription.pdc_desc, "
            sqlQuery += "         progroup.pgc_Desc, "
            sqlQuery += "         progroup.pg_code, "
            sqlQuery += "         testresult.bmd_coll, "
            sqlQuery += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sqlQuery += "         testresult.tsc_resultfilePATH, "
            sqlQuery += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            ' These columns come from GTTREPORT; every other column is repeated on each of its
            ' rows.
            sqlQuery += "         gttreport.gtc_desc, gttreport.gtc_fast, gttreport.gtc_unit, gttreport.gtc_normal, gttreport.gtc_urine, gttreport.gtc_urunit "
            sqlQuery += "    FROM testresult, "
            sqlQuery += "         prodescription, "
            sqlQuery += "         progroup, "
            sqlQuery += "         billdetl,gttreport "
            sqlQuery += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sqlQuery += "         AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sqlQuery += "         AND testresult.pd_code = billdetl.pd_code "
            sqlQuery += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sqlQuery += "         AND testresult.pg_Code = progroup.pg_code "
            sqlQuery += "         AND testresult.TSC_CHECKED = 'Y' "
            ' Same resolved-type rule as the other readers, with 'G' selecting this report.
            sqlQuery += "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='G' "
            sqlQuery += "         and  testresult.bmc_slno = gttreport.bmc_slno "
            ' Unlike the histopathology and microbiology queries, the detail table here is joined
            ' on TESTRESULT.PD_CODE rather than on the sub-test code.
            sqlQuery += "         and TESTRESULT.PD_CODE=gttreport.pd_code "
            sqlQuery += "         and  testresult.bmc_slno = :slno "
            objOracleCommand.Parameters.AddWithValue("slno", If(BMC_SlNo, ""))
            ' BMC_CNT restricts only TESTRESULT, because GTTREPORT has no count join.
            If BMC_CNT.Length > 0 Then
                sqlQuery += "      AND testresult.BMC_CNT=:cnt "
                objOracleCommand.Parameters.AddWithValue("cnt", BMC_CNT)
            End If


            objOracleCommand.CommandText = sqlQuery

            Using objOraDataReader As OracleDataReader = objOracleCommand.ExecuteReader()
                objDataTableInv.Load(objOraDataReader)
            End Using

            objOracleConnection.Close()

            objDatatable = objDataTableInv

        Catch ex As Exception
            dpath.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod().DeclaringType.Name,
                                ex, "", "")
            objDatatable = Nothing

        Finally
            objOracleCommand.Dispose()
            objOracleConnection.Dispose()

        End Try


        Return objDatatable

    End Function

    ''' <summary>
    ''' Returns rows of resolved type 'R', joined to SCANRESULT on serial, count, PD_CODE and
    ''' sub-test code. Results whose TSC_CHECKED is 'P' are included as well as 'Y'. Optional code
    ''' filters narrow the rows further.
    ''' </summary>
    Public Function GetFormatedFormResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "", Optional ByVal pdcode As String = "", Optional ByVal pdcodesub As String = "") As DataTable
        Dim dpath As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTableInv As New DataTable
        Dim objOracleConnection As OracleConnection
        Dim objDatatable As Data.DataTable

        Dim sqlQuery As String = ""
        Dim DataPath As String = ""

        objOracleConnection = New OracleConnection
        Dim objOracleCommand As New OracleCommand

        Try

            objOracleConnection.ConnectionString = dpath.GetConnectionStringForFunc
            objOracleConnection.Open()
            objOracleCommand.Connection = objOracleConnection

            sClinicalUser = dpath.GetClinicalUser

            sqlQuery = "          SELECT  "
            sqlQuery += "         testresult.bmc_slno, "
            sqlQuery += "         testresult.bmc_cnt, "
            sqlQuery += "         testresult.pd_code, "
            sqlQuery += "         testresult.tsc_pdcodesub, "
            sqlQuery += "         testresult.TESTREMARKS, "
            sqlQuery += "         testresult.tsc_units, "
            sqlQuery += "         testresult.tsc_result, "
            sqlQuery += "         testresult.tsn_result, "
            sqlQuery += "         testresult.tsc_normal, "
            sqlQuery += "         testresult.tsn_from_norm, "
            sqlQuery += "         testresult.tsn_to_norm, "
            sqlQuery += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sqlQuery += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            sqlQuery += "         prodescription.pdc_desc, "
            sqlQuery += "         progroup.pgc_Desc, "
            sqlQuery += "         progroup.pg_code, "
            sqlQuery += "         testresult.bmd_coll, "
            sqlQuery += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sqlQuery += "         testresult.tsc_resultfilePATH, "
            sqlQuery += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            ' InHtmlData is 'N' when src_htmldata is null, so callers get a non-null flag for
            ' every row.
            sqlQuery += "         scanresult.scandata ,scanresult.scan_date, scanresult.impression,nvl(scanresult.src_htmldata,'N') InHtmlData, "
            ' A missing addendum flag reads as 'N', as in the histopathology query.
            sqlQuery += "         Nvl(Tsc_Addendumentered,'N') Tsc_Addendumentered "
            sqlQuery += "   FROM testresult, "
            sqlQuery += "         prodescription, "
            sqlQuery += "         progroup, "
            sqlQuery += "         billdetl,scanresult "

            sqlQuery += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sqlQuery += "         AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sqlQuery += "         AND testresult.pd_code = billdetl.pd_code "
            sqlQuery += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sqlQuery += "         AND testresult.pg_Code = progroup.pg_code "
            ' Only this reader accepts 'P' alongside 'Y'.
            sqlQuery += "         AND testresult.TSC_CHECKED in ('Y','P') "
            sqlQuery += "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='R' "
            sqlQuery += "         and  testresult.bmc_slno = scanresult.bmc_slno "
            ' SCANRESULT is matched on all four keys, so each result pairs with the scan row for
            ' its own count and sub-test.
            sqlQuery += "         and  testresult.bmc_cnt = scanresult.bmc_cnt "
            sqlQuery += "         and TESTRESULT.PD_CODE=scanresult.pd_code "
            sqlQuery += "         and TESTRESULT.TSC_PDCODESUB = scanresult.tsc_pdcodesub "
            sqlQuery += "         and  testresult.bmc_slno = :slno "
            objOracleCommand.Parameters.AddWithValue("slno", If(BMC_SlNo, ""))
            If BMC_CNT.Length > 0 Then
                sqlQuery += "      AND testresult.BMC_CNT=:cnt "
                objOracleCommand.Parameters.AddWithValue("cnt", BMC_CNT)
            End If

            ' The emptiness check uses the untrimmed value but the untrimmed value is not what
            ' gets bound. A pdcode of "  " passes Length > 0 and is bound after Trim as an empty
            ' string.
            If pdcode.Length > 0 Then
                sqlQuery += "       AND testresult.pd_code = :pdcode "
                objOracleCommand.Parameters.AddWithValue("pdcode", pdcode.Trim)
            End If

            ' Same rule as pdcode: the test is on raw length and the bound value is trimmed, so "
            ' S1 " filters on "S1".
            If pdcodesub.Length > 0 Then
                sqlQuery += "       AND testresult.tsc_pdcodesub = :pdcodesub "
                objOracleCommand.Parameters.AddWithValue("pdcodesub", pdcodesub.Trim)
            End If
            objOracleCommand.CommandText = sqlQuery

            Using objOraDataReader As OracleDataReader = objOracleCommand.ExecuteReader()
                objDataTableInv.Load(objOraDataReader)
            End Using

            objOracleConnection.Close()

            objDatatable = objDataTableInv

        Catch ex As Exception
            dpath.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod().DeclaringType.Name,
                                ex, "", "")
            objDatatable = Nothing

        Finally
            objOracleCommand.Dispose()
            objOracleConnection.Dispose()

        End Try


        Return objDatatable
    End Function
    ''' <summary>
    ''' Returns checked urine microscopy rows, those with resolved type 'U', for a sample serial,
    ''' optionally limited to one count. URINEMICRO is matched on serial and billed PD_CODE only, so
    ''' every URINEMICRO row for that pair repeats the result columns.
    ''' </summary>
    Public Function GetUrineMicroResult(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim dpath As New AppSettings
        Dim objOleDbConnection As New OleDbConnection
        Dim objOleDbCommand As New OleDbCommand
        Dim objDataTableInv As New DataTable
        Dim objOracleConnection As OracleConnection
        Dim objDatatable As Data.DataTable

        Dim sqlQuery As String = ""
        Dim DataPath As String = ""

        objOracleConnection = New OracleConnection
        Dim objOracleCommand As New OracleCommand

        Try

            objOracleConnection.ConnectionString = dpath.GetConnectionStringForFunc
            objOracleConnection.Open()
            objOracleCommand.Connection = objOracleConnection

            sClinicalUser = dpath.GetClinicalUser

            sqlQuery = "  SELECT  "
            sqlQuery += "         testresult.bmc_slno, "
            sqlQuery += "         testresult.bmc_cnt, "
            sqlQuery += "         testresult.pd_code, "
            sqlQuery += "         testresult.tsc_pdcodesub, "
            sqlQuery += "         testresult.TESTREMARKS, "
            sqlQuery += "         testresult.tsc_units, "
            sqlQuery += "         testresult.tsc_result, "
            sqlQuery += "         testresult.tsn_result, "
            sqlQuery += "         testresult.tsc_normal, "
            sqlQuery += "         testresult.tsn_from_norm, "
            sqlQuery += "         testresult.tsn_to_norm, "
            sqlQuery += "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            sqlQuery += "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            sqlQuery += "         prodescription.pdc_desc, "
            sqlQuery += "         progroup.pgc_Desc, "
            sqlQuery += "         progroup.pg_code, "
            sqlQuery += "         testresult.bmd_coll, "
            sqlQuery += "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sqlQuery += "         testresult.tsc_resultfilePATH, "
            sqlQuery += "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "
            ' These URINEMICRO columns, including its remarks, are returned next to TESTREMARKS
            ' from TESTRESULT.
            sqlQuery += "         urinemicro.URC_PUS,  urinemicro.URC_RBC,  urinemicro.urc_epith,   "
            sqlQuery += "         urinemicro.urc_crystal,  urinemicro.urc_cast,  urinemicro.urc_parasite,  urinemicro.remarks  "
            sqlQuery += "    FROM testresult, "
            sqlQuery += "         prodescription, "
            sqlQuery += "         progroup, "
            sqlQuery += "         billdetl, urinemicro "
            sqlQuery += "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sqlQuery += "        AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sqlQuery += "         AND testresult.pd_code = billdetl.pd_code "
            sqlQuery += "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sqlQuery += "         AND testresult.pg_Code = progroup.pg_code "
            sqlQuery += "         AND testresult.TSC_CHECKED = 'Y' "
            ' As elsewhere, a non-null PDC_TESTREPTYPE on the result decides the type before the
            ' product description does.
            sqlQuery += "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='U' "
            sqlQuery += "         and  testresult.bmc_slno = urinemicro.bmc_slno "
            ' There is no count join to URINEMICRO, so BMC_CNT narrows only the TESTRESULT side.
            sqlQuery += "         and TESTRESULT.PD_CODE=urinemicro.pd_code "
            sqlQuery += "         and  testresult.bmc_slno = :slno "
            objOracleCommand.Parameters.AddWithValue("slno", If(BMC_SlNo, ""))
            If BMC_CNT.Length > 0 Then
                sqlQuery += "      AND testresult.BMC_CNT=:cnt "
                objOracleCommand.Parameters.AddWithValue("cnt", BMC_CNT)
            End If

            objOracleCommand.CommandText = sqlQuery

            Using objOraDataReader As OracleDataReader = objOracleCommand.ExecuteReader()
                objDataTableInv.Load(objOraDataReader)
            End Using

            objOracleConnection.Close()

            ' An empty table here means no checked 'U' result matched; a failure returns Nothing
            ' instead.
            objDatatable = objDataTableInv

        Catch ex As Exception
            dpath.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message &
                               " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " + MethodBase.GetCurrentMethod().DeclaringType.Name,
                                ex, "", "")
            objDatatable = Nothing

        Finally
            objOracleCommand.Dispose()
            objOracleConnection.Dispose()

        End Try


        Return objDatatable

    End Function
#End Region

End Class
