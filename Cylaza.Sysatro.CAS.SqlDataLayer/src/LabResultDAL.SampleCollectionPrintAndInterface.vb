' Reads laboratory data for printing, doctor approval, machine interface results, discharge
' diagnoses and group ordering from an OleDb database, using Oracle SQL (NVL, DECODE, (+) outer
' joins). Each public method opens its own connection from the AppSettings connection string and
' builds SQL text with positional ? placeholders. It adds parameters in the same order the
' placeholders appear, then loads a DataTable or reads a scalar. The command and connection are
' disposed in Finally. On any exception the method logs through SaveTextToFile and returns
' Nothing, so callers must check for Nothing. BuildInList is the shared helper that expands
' comma-separated lists into placeholders on the command being built.
Partial Public Class LabResultDAL
    ''' <summary>
    ''' Returns non-cancelled sample collection rows whose sample, main test and subtest codes fall
    ''' in all three comma-separated lists, each expanded by BuildInList. Each row gets its print
    ''' descriptions, its group name and code, the user name, an ISGRP flag and an outside flag.
    ''' </summary>
    Public Function GetSampleCollectionDataForPrint(ByVal bmcslno As String, ByVal pdcode As String, ByVal pdcodesub As String) As DataTable
        Dim cS As New AppSettings
        Dim oDBase As New ClassDbFunctions
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Dim sSql As String = ""
        Dim oDT As New DataTable
        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSql = " SELECT SAMPLECOLLECTION.SMC_SLNO, "
            sSql += "       SAMPLECOLLECTION.SMC_DATE, "
            sSql += "       SAMPLECOLLECTION.SMC_TSCPDCODE, "
            sSql += "       SAMPLECOLLECTION.BMC_SLNO, "
            sSql += "       SAMPLECOLLECTION.US_CODE, "
            sSql += "       SAMPLECOLLECTION.PD_CODE, "
            ' Prefers the print text and falls back to the plain description when PDC_PRINT is
            ' null; SUBTEST uses the same rule for the subtest code.
            sSql += "       (SELECT NVL(PRODESCRIPTION.PDC_PRINT,PRODESCRIPTION.PDC_DESC) FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=SAMPLECOLLECTION.PD_CODE) MAINTEST,"
            sSql += "       (SELECT NVL(PRODESCRIPTION.PDC_PRINT,PRODESCRIPTION.PDC_DESC) FROM PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=SAMPLECOLLECTION.SMC_TSCPDCODE) SUBTEST, "
            sSql += "       (SELECT PROGROUP.PGC_DESC FROM PROGROUP,PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=SAMPLECOLLECTION.PD_CODE AND PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE) GROUPNAME,"
            sSql += "       (SELECT PROGROUP.PG_CODE FROM PROGROUP,PRODESCRIPTION WHERE PRODESCRIPTION.PD_CODE=SAMPLECOLLECTION.PD_CODE AND PROGROUP.PG_CODE = PRODESCRIPTION.PG_CODE) PG_CODE, "
            sSql += "       (select usc_name from users where users.us_code=SAMPLECOLLECTION.US_CODE) usname, "
            ' A row whose main code equals its subtest code, for example both 'A', gives 'N'; a
            ' row for subtest 'B' under main test 'A' gives 'Y'.
            sSql += "       (CASE WHEN PD_CODE=SMC_TSCPDCODE THEN 'N' ELSE 'Y' END) ISGRP, "
            sSql += "  NVL( "
            ' Matches the test result on five keys, including BMC_CNT, and yields 'N' when no row
            ' matches; as a scalar subquery it must match at most one row, otherwise the database
            ' raises an error and the method returns Nothing.
            sSql += "  (SELECT tsc_testoutside "
            sSql += "  FROM testresult "
            sSql += "  WHERE SAMPLECOLLECTION.SMC_SLNO   =TESTRESULT.SMC_SLNO "
            sSql += "  AND SAMPLECOLLECTION.bmc_slno     =TESTRESULT.bmc_slno "
            sSql += "  AND SAMPLECOLLECTION.pd_code      =TESTRESULT.pd_code "
            sSql += "  AND SAMPLECOLLECTION.SMC_TSCPDCODE=TESTRESULT.TSC_PDCODESUB "
            sSql += "    AND SAMPLECOLLECTION.BMC_CNT=TESTRESULT.BMC_CNT "
            sSql += "  ),'N') outside "
            sSql += " FROM SAMPLECOLLECTION  "
            ' OleDb binds ? by position, not by name, so the three BuildInList calls must run in
            ' the same order as their IN clauses appear; a blank list yields an empty IN list,
            ' which the database rejects, so the method then returns Nothing.
            sSql += " WHERE     SAMPLECOLLECTION.BMC_SLNO IN (" & BuildInList(oCmd, bmcslno, "BmcSlno") & ") "
            sSql += "       AND SAMPLECOLLECTION.PD_CODE IN (" & BuildInList(oCmd, pdcode, "PdCode") & ") "
            sSql += "       AND SAMPLECOLLECTION.SMC_TSCPDCODE IN (" & BuildInList(oCmd, pdcodesub, "PdCodeSub") & ") "
            sSql += "       AND SMC_CANCEL IS NULL "
            ' Sorts by the computed aliases, so rows come grouped by group description and then by
            ' main test text.
            sSql += "       ORDER BY GROUPNAME,MAINTEST ASC"

            oCmd.CommandText = sSql
            oCmd.CommandText = sSql
            ' The Using block closes the reader after Load has copied every row into the table,
            ' before the connection is disposed in Finally.
            Using dr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(dr)
            End Using

            Return oDT

        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            ' The log line combines the declaring type and method name, the exception message and
            ' the raw URL of the current web request.
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return as well, so the command and connection are disposed on
            ' both the success and the failure path.
            oCmd.Dispose()
            oConnection.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Adds one parameter per comma-separated item to oCmd and returns the matching "?,?,..." text;
    ''' Nothing or an all-blank string adds nothing and returns "". Each item is trimmed, and one
    ''' pair of surrounding single quotes is removed with doubled quotes unescaped. For example,
    ''' "'A01', 'B''X'" adds the values A01 and B'X and returns "?,?". An empty item, as in "A,,B",
    ''' becomes an empty-string parameter.
    ''' </summary>
    Private Function BuildInList(ByVal oCmd As OleDb.OleDbCommand, ByVal values As String, ByVal prefix As String) As String
        If values Is Nothing OrElse values.Trim.Length = 0 Then Return ""
        Dim marks As New System.Collections.Generic.List(Of String)
        For Each item As String In values.Split(","c)
            Dim v As String = item.Trim
            ' The length check stops a lone "'" from being treated as quoted: it both starts and
            ' ends with a quote, and Substring(1, -1) would throw.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            ' The suffix is the current parameter count, so names stay distinct across several
            ' calls on one command; for example, a third parameter with prefix PdCode is named
            ' @PdCode2.
            oCmd.Parameters.AddWithValue("@" & prefix & oCmd.Parameters.Count.ToString(), v)
            marks.Add("?")
        Next
        Return String.Join(",", marks.ToArray())
    End Function

    ''' <summary>
    ''' Reads one flag from HOSPITAL and turns a null column into 'N'. ExecuteScalar takes the first
    ''' column of the first row, so only one row counts; an empty table gives Nothing. The Object
    ''' result is converted to String on return.
    ''' </summary>
    Public Function GetSampleCollectParam() As String
        Dim cS As New AppSettings
        Dim oDBase As New ClassDbFunctions
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim oTrans As OleDb.OleDbTransaction = Nothing
        Dim sSql As String = ""
        Dim oDT As New DataTable
        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSql = "SELECT NVL(HOC_BLCKSMP_PENDOPBL,'N') FROM HOSPITAL "
            oCmd.CommandText = sSql
            Return oCmd.ExecuteScalar
        Catch ex As Exception
            If oTrans IsNot Nothing Then oTrans.Rollback()
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists discharge diagnoses for one patient, newest discharge first. Each row has the doctor
    ''' name with a 'Dr.' prefix, the discharge date as DiagDate, the ICD description and code, the
    ''' report status and the constant Type 'DIS'.
    ''' </summary>
    Public Function GetDischargeSummaryDiagnosis(PtNo As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim strselectcmd As String = ""
        Dim oDT As New DataTable
        ' The clinical user value is put directly before the table names, so it must carry its own
        ' separator when non-empty; for example, "CLIN." gives CLIN.discharge_diagnosis, and an
        ' empty value leaves the names unqualified.
        Dim strClUsr As String = oAppSettings.GetClinicalUser

        Try
            oConnection.ConnectionString = oAppSettings.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection


            strselectcmd += "SELECT "
            ' The doctor name comes from a scalar subquery, so a diagnosis with no matching doctor
            ' still appears, with a null DOCNAME; ICD descriptions are looked up the same way.
            strselectcmd += "  (SELECT 'Dr.' ||doc_name FROM doctor WHERE doctor.do_code(+)=T1.do_code "
            strselectcmd += "  ) DOCNAME , "
            strselectcmd += "  T2.IPD_DISC DiagDate, "
            strselectcmd += "  (SELECT icc_desc FROM icdscodes WHERE icdscodes.ic_code(+) = T1.icd_code "
            strselectcmd += "  ) DIAGNOSIS, "
            strselectcmd += "  T1.icd_code, "
            strselectcmd += "  T1.ODN_REPORT STATUS , "
            strselectcmd += "  'DIS' Type "
            strselectcmd += "FROM " & strClUsr & "discharge_diagnosis T1, "
            strselectcmd += "  " & strClUsr & "dischargesummary T2 "
            strselectcmd += "       WHERE T1.PT_NO = ? "
            strselectcmd += "       AND T1.DS_SLNO = T2.DS_SLNO "
            ' A Nothing patient number throws on Trim inside Try, so it is logged and the method
            ' returns Nothing.
            oCmd.Parameters.AddWithValue("@PtNo", PtNo.Trim)
            strselectcmd += "       ORDER BY DiagDate DESC"

            oCmd.CommandText = strselectcmd
            Using DRObj As OleDb.OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(DRObj)
            End Using
            oConnection.Close()
            Return oDT

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Has no declared return type, so it returns the DataTable as Object. Builds one row that
    ''' joins the checking doctor and the first-check doctor of a sample's test results. Each UNION
    ''' ALL branch fills its own columns and leaves the other branch's columns as ''. The outer MAX
    ''' aggregates without GROUP BY, so exactly one row comes back, with nulls when nothing matches.
    ''' </summary>
    Public Function getApprovedDocuser(ByVal BmcSlno As String, ByVal pdcode As String)
        Dim cS As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim sSql As String = ""
        Dim oDT As New DataTable
        Dim strClUsr As String = cS.GetClinicalUser()
        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            sSql = "SELECT "
            ' MAX works per column, so when several test results match, each column takes its
            ' greatest value separately, and one output row can mix values from different doctors.
            sSql += "  MAX( chkdoccode) do_code, "
            sSql += "  MAX(chkdocname) doc_name, "
            sSql += "  MAX(chkdocqul) docqul, "
            sSql += "  MAX(chkdocspc) spc_desc, "
            sSql += "  MAX(firstchkdoc) FCHKDOC, "
            sSql += "  MAX(firstchkdocname) FCHKNAME, "
            sSql += "  MAX(chkdocname) doc_name, "
            sSql += "  MAX(firstchkdocqual) FCHKQUAL, "
            sSql += "  MAX(firstchkdocspc) FCHKSPEC "
            sSql += "FROM "
            sSql += "  ( "
            sSql += "    SELECT "
            sSql += "      users.do_code chkdoccode, "
            sSql += "      'Dr.' "
            sSql += "      ||doctor.doc_name chkdocname, "
            sSql += "      doctor.DOC_QUAL chkdocqul, "
            sSql += "      DESIGNATION.DSG_NAME chkdocspc, "
            ' Oracle treats '' as NULL, so these filler columns are ignored by MAX and do not hide
            ' the values from the other branch.
            sSql += "      ''firstchkdoc, "
            sSql += "      ''firstchkdocname, "
            sSql += "      ''firstchkdocqual, "
            sSql += "      ''firstchkdocspc "
            sSql += "    FROM "
            sSql += "      TESTRESULT, "
            sSql += "      users, "
            sSql += "      doctor, "
            sSql += "      Designation "
            sSql += "    WHERE "
            sSql += "      users.us_code        =testresult.tsc_chekuscode "
            sSql += "    AND users.do_code(+)   =doctor.do_code "
            sSql += "    AND users.ds_code =Designation.ds_code(+) "
            ' Parameters are added in text order: the PdCodeA list, BmcSlno1, the PdCodeB list,
            ' then BmcSlno2; moving an AddWithValue call away from its text fragment breaks
            ' positional binding.
            sSql += "    AND testresult.tsc_pdcodesub IN (" & BuildInList(oCmd, pdcode, "PdCodeA") & ") "
            sSql += "    AND testresult.bmc_slno       =? "
            oCmd.Parameters.AddWithValue("@BmcSlno1", BmcSlno.Trim)
            sSql += "    UNION ALL "
            sSql += "    SELECT "
            sSql += "      ''chkdoccode, "
            sSql += "      ''chkdocname, "
            sSql += "      ''chkdocqul, "
            sSql += "      ''chkdocspc, "
            sSql += "      users.do_code firstchkdoc, "
            sSql += "      'Dr.' "
            sSql += "      ||doctor.doc_name firstchkdocname, "
            sSql += "      doctor.DOC_QUAL firstchkdocqual, "
            sSql += "      DESIGNATION.DSG_NAME firstchkdocspc "
            sSql += "    FROM "
            sSql += "      TESTRESULT, "
            sSql += "      users, "
            sSql += "      doctor, "
            sSql += "      Designation "
            sSql += "    WHERE "
            sSql += "      users.us_code    =testresult.TSC_FCHECKUSCODE "
            sSql += "    AND users.do_code  =doctor.do_code "
            sSql += "    AND users.ds_code =Designation.ds_code(+) "
            ' The same pdcode list is expanded a second time, so each of its items gets its own
            ' parameter in both branches.
            sSql += "    AND testresult.tsc_pdcodesub IN (" & BuildInList(oCmd, pdcode, "PdCodeB") & ") "
            sSql += "    AND testresult.bmc_slno       =? "
            oCmd.Parameters.AddWithValue("@BmcSlno2", BmcSlno.Trim)
            sSql += "  ) "
            sSql += "  TESTTAB"
            oCmd.CommandText = sSql
            Using dr As OleDb.OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(dr)
            End Using
            oConnection.Close()
            Return oDT
        Catch ex As Exception
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads instrument results staged in tempinsertresult for one sample and test, keeping rows
    ''' that have a matching test result for the same subtest mapping. The two optional filters are
    ''' appended only when non-blank. For example, TestPdCode "" with SmcSlno "S1" binds BmcSlno,
    ''' PdCode and SmcSlno in that order. Passing Nothing for an optional argument throws on Trim,
    ''' which is logged, and the method returns Nothing.
    ''' </summary>
    Public Function GetMachineInterfaceData(ByVal BmcSlno As String, ByVal PdCode As String, Optional ByVal TestPdCode As String = "", Optional SmcSlno As String = "") As DataTable
        Dim cS As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim strselectcmd As String = ""
        Dim oDT As New DataTable
        Dim strClUsr As String = cS.GetClinicalUser

        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            strselectcmd += "  SELECT tempinsertresult.ins_date, "
            ' When the test's norm type is 'C' or null, the text result c_result is returned; any
            ' other type returns n_result, so both cases share one column.
            strselectcmd += "    DECODE(NVL(prodescription.pdc_normtype,'C'),'C',tempinsertresult.c_result, tempinsertresult.n_result) result, "
            strselectcmd += "    NVL(testresult.tsc_normtype,'C') normtype "
            strselectcmd += "  FROM prodescription, "
            strselectcmd += "    tempinsertresult, "
            strselectcmd += "    testresult "
            strselectcmd += "  WHERE prodescription.pd_code =tempinsertresult.pd_code "
            strselectcmd += "  AND testresult.pd_code       =tempinsertresult.pd_code "
            strselectcmd += "  AND testresult.tsc_pdcodesub =tempinsertresult.mapcode "
            ' This fragment has no trailing space; the next fragment starts with spaces, which
            ' keep the SQL tokens apart.
            strselectcmd += "  AND testresult.bmc_slno      =tempinsertresult.bmc_slno"

            strselectcmd += "   and tempinsertresult.bmc_slno=? and tempinsertresult.pd_code=? "
            oCmd.Parameters.AddWithValue("@BmcSlno", BmcSlno.Trim)
            oCmd.Parameters.AddWithValue("@PdCode", PdCode.Trim)

            ' The optional placeholders are appended after the two required ones, matching the
            ' order in which their parameters are added.
            If TestPdCode.Trim.Length > 0 Then
                strselectcmd += "   and tempinsertresult.MAPCODE=?"
                oCmd.Parameters.AddWithValue("@TestPdCode", TestPdCode.Trim)
            End If
            If SmcSlno.Trim.Length > 0 Then
                strselectcmd += "   and tempinsertresult.SMPNO=?"
                oCmd.Parameters.AddWithValue("@SmcSlno", SmcSlno.Trim)
            End If

            oCmd.CommandText = strselectcmd
            Using DRObj As OleDb.OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(DRObj)
            End Using
            oConnection.Close()
            Return oDT

        Catch ex As Exception
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Works like GetMachineInterfaceData, but joins the description on mapcode rather than
    ''' pd_code. This returns one row per staged subtest result of the group, each with that
    ''' subtest's description and code. The norm type that picks c_result or n_result therefore
    ''' comes from each subtest's own description row.
    ''' </summary>
    Public Function GetMachineInterfaceDataForGroupTest(ByVal BmcSlno As String, ByVal PdCode As String) As DataTable
        Dim cS As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim strselectcmd As String = ""
        Dim oDT As New DataTable
        Dim strClUsr As String = cS.GetClinicalUser

        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection
            strselectcmd = " SELECT tempinsertresult.ins_date, "
            strselectcmd += "   DECODE(NVL(prodescription.pdc_normtype,'C'),'C',tempinsertresult.c_result, tempinsertresult.n_result) result, "
            strselectcmd += "   NVL(testresult.tsc_normtype,'C') normtype, "
            strselectcmd += "   prodescription.pdc_desc, "
            strselectcmd += "   tempinsertresult.mapcode "
            strselectcmd += " FROM prodescription, "
            strselectcmd += "   tempinsertresult, "
            strselectcmd += "   testresult "
            strselectcmd += " WHERE prodescription.pd_code =tempinsertresult.mapcode "
            strselectcmd += " AND testresult.pd_code       =tempinsertresult.pd_code "
            strselectcmd += " AND testresult.tsc_pdcodesub =tempinsertresult.mapcode "
            strselectcmd += " AND testresult.bmc_slno      =tempinsertresult.bmc_slno "
            strselectcmd += " AND tempinsertresult.bmc_slno=? "
            oCmd.Parameters.AddWithValue("@BmcSlno", BmcSlno.Trim)
            strselectcmd += " AND tempinsertresult.pd_code =?"
            oCmd.Parameters.AddWithValue("@PdCode", PdCode.Trim)
            oCmd.CommandText = strselectcmd
            Using DRObj As OleDb.OleDbDataReader = oCmd.ExecuteReader
                oDT.Load(DRObj)
            End Using
            oConnection.Close()
            Return oDT
        Catch ex As Exception
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns a group's order value, with a null order turned into 0 by NVL and then converted to
    ''' a String, for example "0". An unknown group code gives no row, so ExecuteScalar returns
    ''' Nothing.
    ''' </summary>
    Public Function GetPgnorder(ByVal PG_CODE As String) As String
        Dim cS As New AppSettings
        Dim oConnection As New OleDb.OleDbConnection
        Dim oCmd As New OleDb.OleDbCommand
        Dim strselectcmd As String = "", strClUsr As String = ""
        Dim oDT As New DataTable
        Dim result As String

        strClUsr = cS.GetClinicalUser
        Try
            oConnection.ConnectionString = cS.GetConnectionString
            oConnection.Open()
            oCmd.Connection = oConnection

            strselectcmd = "  SELECT NVL(PGN_ORDER,0) PGN_ORDER FROM PROGROUP WHERE PG_CODE=? "
            oCmd.Parameters.AddWithValue("@PgCode", PG_CODE.Trim)

            oCmd.CommandText = strselectcmd
            result = oCmd.ExecuteScalar

            Return result

        Catch ex As Exception
            cS.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod.Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConnection.Dispose()
        End Try

    End Function
End Class
