' Reads laboratory result data over OleDb for result-entry screens: glucose tolerance test rows,
' the list of active blood groups, a blood group matched by its reaction pattern and the reverse
' lookup, and the patient and bill header for one test. Every method follows the same sequence:
' open a connection from AppSettings, set the class-level sClinicalUser field, build SQL text that
' uses Oracle functions such as NVL and DECODE with positional "?" markers, then load a DataTable
' or DTO. OleDb binds parameters by position, not by name, so each run of AddWithValue calls must
' follow the order of the "?" markers in the text. On any exception the error is written through
' SaveTextToFile and Nothing is returned, so callers must test for Nothing instead of catching
' exceptions.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.Sql

Partial Public Class LabResultDAL

#Region "GttTestGrid Details"
    ''' <summary>
    ''' Returns the GTT rows for one bill serial, procedure code and count, ordered by GTN_ORDER,
    ''' with several columns renamed (for example GTC_FAST as BGResult) to the names the result grid
    ''' binds to.
    ''' </summary>
    Public Function GetGttResultEntry(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim ObjCommand As New OleDb.OleDbCommand
        Dim dTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString()
            objConnection.Open()
            ' Stores the clinical user on the shared class field on every call; none of the
            ' queries in this file read it.
            sClinicalUser = objAppsettings.GetClinicalUser
            ObjCommand.Connection = objConnection

            strSQL = " SELECT GTTREPORT.GTC_SLNO Gtslno, "
            strSQL += "         GTTREPORT.OU_CODE, "
            strSQL += "         GTTREPORT.GTD_DATE, "
            strSQL += "         GTTREPORT.BMC_SLNO, "
            strSQL += "         GTTREPORT.GTT_TIME, "
            strSQL += "         GTTREPORT.GTC_FAST BGResult, "
            strSQL += "         GTTREPORT.GTC_UNIT BGUnit, "
            strSQL += "         GTTREPORT.GTC_NORMAL NormalValue, "
            strSQL += "         GTTREPORT.GTC_URINE UGResult, "
            strSQL += "         GTTREPORT.GTC_URUNIT UGUnit, "
            strSQL += "         GTTREPORT.GTC_DONE, "
            strSQL += "         GTTREPORT.GTC_CHECK, "
            strSQL += "         GTTREPORT.US_CODE, "
            strSQL += "         GTTREPORT.GTC_CANCEL, "
            strSQL += "         GTTREPORT.BDC_PRINTED, "
            strSQL += "         GTC_DESC Description, "
            strSQL += "         GTTREPORT.PD_CODE, "
            strSQL += "         GTN_ORDER, "
            strSQL += "         GTTREPORT.bmc_cnt, "
            ' Every returned row carries the constants 'G', '1' and '0' in PDC_REPTYPE, Saved and
            ' Removed, so rows loaded from the table can be told apart from rows the caller adds
            ' later.
            strSQL += "         'G' PDC_REPTYPE,'1' Saved,'0' Removed "
            strSQL += "    FROM GTTREPORT "

            strSQL += "   WHERE     GTTREPORT.BMC_SLNO = ? "
            strSQL += "         AND GTTREPORT.PD_CODE = ? "
            strSQL += "         AND GTTREPORT.bmc_cnt = ? "
            ' NVL makes a NULL cancel flag count as 'N', so rows that were never cancelled are
            ' still returned; only rows whose flag is set to some other value are dropped.
            strSQL += "         AND NVL(GTTREPORT.GTC_CANCEL,'N') = 'N' "
            strSQL += "ORDER BY GTN_ORDER "

            ObjCommand.CommandText = strSQL
            ' A Nothing argument is sent as an empty string rather than a NULL parameter. The
            ' three values must stay in the order BMC_SLNO, PD_CODE, bmc_cnt to match the markers.
            ObjCommand.Parameters.AddWithValue("?", If(BmcSlno, ""))
            ObjCommand.Parameters.AddWithValue("?", If(PdCode, ""))
            ObjCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))

            ' Load reads the whole result set. Using closes the reader before the connection is
            ' closed on the next line.
            Using dataReader As OleDb.OleDbDataReader = ObjCommand.ExecuteReader
                dTable.Load(dataReader)
            End Using
            objConnection.Close()
            Return dTable

        Catch ex As Exception
            ' Logs the class name, method name, message and the current HTTP request's raw URL,
            ' then returns Nothing, so an empty result and a failure can be told apart.
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") : Return Nothing
        Finally
            ' Runs after the Return in both Try and Catch, so the command and connection are
            ' disposed on every path.
            ObjCommand.Dispose()
            objConnection.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Lists active blood groups with a display name. When BGC_NAME is 'A', grpname is "A +" for
    ''' rhtype 'P', "A -" for 'N', and "A  DU +" for any other value, including NULL, because the
    ''' inner DECODE falls through to its default.
    ''' </summary>
    Public Function GetBloodGroup(Optional ByVal _FIlter As String = "") As DataTable
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim ObjCommand As New OleDb.OleDbCommand
        Dim dTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppsettings.GetClinicalUser
            ObjCommand.Connection = objConnection

            ' DISTINCT removes repeated rows that share the same code, name and rh type.
            strSQL = "   SELECT DISTINCT "
            strSQL += "         BG_CODE, "
            strSQL += "         BGC_NAME, "
            strSQL += "         BGC_RHTYPE, "
            strSQL += "         bgc_name || ' ' "
            strSQL += "         || DECODE (bgc_rhtype, "
            strSQL += "                    'P', '+', "
            strSQL += "                    (DECODE (bgc_rhtype, 'N', '-', ' DU +'))) "
            strSQL += "            grpname "
            strSQL += "    FROM bloodgroup "
            strSQL += "      where BGC_STATUS='Y' "
            ' An empty or all-blank filter leaves the query unfiltered. An explicitly passed
            ' Nothing makes Trim throw, and the Catch turns that into a Nothing result.
            If _FIlter.Trim.Length > 0 Then
                ' The marker and its parameter are added together, so the marker count always
                ' matches the parameter count. A filter of " pos " becomes "POS" and matches any
                ' alias containing POS, whatever its case.
                strSQL += " and upper(BGC_ALIAS) like '%' || ? || '%'"
                ObjCommand.Parameters.AddWithValue("?", UCase(_FIlter.Trim))
            End If
            strSQL += "ORDER BY BGC_NAME, BGC_RHTYPE ASC "


            ObjCommand.CommandText = strSQL

            Using dataReader As OleDb.OleDbDataReader = ObjCommand.ExecuteReader
                dTable.Load(dataReader)
            End Using
            objConnection.Close()
            Return dTable

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") : Return Nothing
        Finally
            ObjCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Finds the blood group rows whose ten reaction columns all equal the DTO's values. The result
    ''' can hold zero, one or several rows, and any mismatch in a single column excludes the row.
    ''' </summary>
    Public Function GetBloodGroupBasedOnValue(ByVal _BlodGrpDTo As BloodGroupDeterminationDTO) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim ObjCommand As New OleDb.OleDbCommand
        Dim dTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppsettings.GetClinicalUser
            ObjCommand.Connection = objConnection

            strSQL = "          SELECT bg_code,"
            strSQL += "       BGC_NAME,"
            strSQL += "       bgc_rhtype,"
            strSQL += "       bgc_name || ' '"
            strSQL += "       || DECODE (bgc_rhtype,"
            strSQL += "                'P', '+',"
            strSQL += "                  (DECODE (bgc_rhtype, 'N', '-', ' DU +')))"
            strSQL += "          grpname"
            strSQL += "  FROM bloodgroup"
            ' Plain "=" comparisons mean a table row whose column is NULL is never returned, even
            ' when the DTO holds "N" for that column.
            strSQL += " WHERE     bgc_nega = ?"
            strSQL += "       AND BGC_NEGB =  ?"
            strSQL += "       AND BGC_NEGAB =  ?"
            strSQL += "       AND BGC_NEGD = ?"
            strSQL += "       AND BGC_AC = ?"
            strSQL += "       AND BGC_BC =  ?"
            strSQL += "       AND bGC_OC = ?"
            strSQL += "       AND BGC_SC = ?"
            strSQL += "       AND BGC_LECTIN = ?"
            strSQL += "       AND BGC_ANTIH =  ?"

            ObjCommand.CommandText = strSQL
            ' CStr turns each DTO value into text before binding. The ten values follow the same
            ' column order as the WHERE clause above, starting with bgc_nega.
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.bgc_negA))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_NEGB))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_NEGAB))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_NEGD))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_AC))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_BC))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.bGC_OC))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_SC))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_LECTIN))
            ObjCommand.Parameters.AddWithValue("?", CStr(_BlodGrpDTo.BGC_ANTIH))

            Using dataReader As OleDb.OleDbDataReader = ObjCommand.ExecuteReader
                dTable.Load(dataReader)
            End Using
            objConnection.Close()
            Return dTable

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") : Return Nothing
        Finally
            ObjCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Does the reverse of GetBloodGroupBasedOnValue: reads the ten reaction columns for one
    ''' bg_code into a new DTO. If no row matches, the DTO is returned exactly as its constructor
    ''' left it.
    ''' </summary>
    Public Function GetBloodGroupFactors(ByVal BG_CODE As String) As BloodGroupDeterminationDTO
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim ObjCommand As New OleDb.OleDbCommand
        Dim dTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppsettings.GetClinicalUser
            ObjCommand.Connection = objConnection

            strSQL = "       SELECT bgc_nega,"
            strSQL += "       BGC_NEGB,"
            strSQL += "       BGC_NEGAB,"
            strSQL += "       BGC_NEGD,"
            strSQL += "       BGC_AC,"
            strSQL += "       BGC_BC,"
            strSQL += "       bGC_OC,"
            strSQL += "       BGC_SC,"
            strSQL += "       BGC_LECTIN,"
            strSQL += "       BGC_ANTIH"
            strSQL += "  FROM bloodgroup"
            strSQL += " WHERE bg_code = ?"

            ObjCommand.CommandText = strSQL
            ' The code is trimmed before binding, so padding in the argument does not prevent a
            ' match. A Nothing code throws here and the method returns Nothing.
            ObjCommand.Parameters.AddWithValue("?", BG_CODE.Trim)

            Dim RetValue As New BloodGroupDeterminationDTO
            Using dataReader As OleDb.OleDbDataReader = ObjCommand.ExecuteReader

                ' If several rows share the code, each pass overwrites every field, so the last
                ' row read wins.
                Do While dataReader.Read

                    ' A NULL column becomes "N". IIf evaluates both branches, but GetValue on a
                    ' NULL column returns DBNull.Value without throwing, so only the chosen branch
                    ' reaches the DTO.
                    RetValue.bgc_negA = IIf(dataReader.IsDBNull(0), "N", dataReader.GetValue(0))
                    RetValue.BGC_NEGB = IIf(dataReader.IsDBNull(1), "N", dataReader.GetValue(1))
                    RetValue.BGC_NEGAB = IIf(dataReader.IsDBNull(2), "N", dataReader.GetValue(2))
                    RetValue.BGC_NEGD = IIf(dataReader.IsDBNull(3), "N", dataReader.GetValue(3))
                    RetValue.BGC_AC = IIf(dataReader.IsDBNull(4), "N", dataReader.GetValue(4))
                    RetValue.BGC_BC = IIf(dataReader.IsDBNull(5), "N", dataReader.GetValue(5))
                    RetValue.bGC_OC = IIf(dataReader.IsDBNull(6), "N", dataReader.GetValue(6))
                    RetValue.BGC_SC = IIf(dataReader.IsDBNull(7), "N", dataReader.GetValue(7))
                    RetValue.BGC_LECTIN = IIf(dataReader.IsDBNull(8), "N", dataReader.GetValue(8))
                    RetValue.BGC_ANTIH = IIf(dataReader.IsDBNull(9), "N", dataReader.GetValue(9))

                Loop
            End Using
            objConnection.Close()

            Return RetValue

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") : Return Nothing
        Finally
            ObjCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the bill, patient, doctor and procedure details for one test result, plus the time
    ''' elapsed since its sample was collected. Inner joins mean that a bill with no matching
    ''' salutation or doctor row returns no rows.
    ''' </summary>
    Public Function GetPatientInfoForResEntStl(ByVal BmcSlno As String, ByVal PdCode As String, ByVal BmcCnt As String) As DataTable
        Dim objAppsettings As New AppSettings
        Dim objConnection As New OleDb.OleDbConnection
        Dim ObjCommand As New OleDb.OleDbCommand
        Dim dTable As New DataTable
        Dim strSQL As String = ""
        Dim strWhere As String = ""

        Try
            objConnection.ConnectionString = objAppsettings.GetConnectionString()
            objConnection.Open()
            sClinicalUser = objAppsettings.GetClinicalUser
            ObjCommand.Connection = objConnection

            strSQL = " SELECT BILLMAST.BM_NO, "
            strSQL += "       BILLMAST.BMD_DATE, "
            strSQL += "       BILLMAST.PT_NO, "
            strSQL += "       BILLMAST.BMC_IPOP, "
            strSQL += "       SALUTATION.SAC_ALIAS, "
            strSQL += "       BILLMAST.PTC_NAME, "
            strSQL += "       DOCTOR.DOC_NAME, "
            strSQL += "       BILLMAST.PTN_YEARAGE, "
            strSQL += "       BILLMAST.PTN_MONTHAGE, "
            strSQL += "       BILLMAST.PTN_DAYAGE, "
            strSQL += "       BILLMAST.PTC_SEX, "
            strSQL += "       PRODESCRIPTION.PDC_DESC, "
            strSQL += "       PRODESCRIPTION.PDC_NORMTYPE, "
            strSQL += "       TESTRESULT.FF_CODE, "
            strSQL += "       TESTRESULT.SMC_SLNO, "
            ' A NULL medico-legal flag is returned as 'N'.
            strSQL += "       NVL (BILLMAST.BMC_MLC, 'N') BMC_MLC, "
            ' PDC_DESC is returned a second time under the alias MainProcedure for callers that
            ' bind to that name.
            strSQL += "       TESTRESULT.TSC_WORKLISTNO,    PDC_DESC AS MainProcedure ,"
            ' Builds readable text from the non-cancelled sample for this test. For a collection 1
            ' day, 3 hours and 20 minutes ago it gives "27 Hours, 20 Minutes", because days are
            ' folded into hours (1 × 24 + 3). If no sample matches, the column is NULL.
            strSQL += "       (Select Distinct (Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date))||' Hours, '||Extract(Minute From Systimestamp - Smc_Date) ||' Minutes' From Samplecollection Where Smc_Slno = Testresult.Smc_Slno And Nvl(Smc_Cancel,'N') = 'N' And Samplecollection.Bmc_Slno = Testresult.Bmc_Slno And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Elapsetime, "

            ' Converts to minutes the elapsed time down to the unit chosen by Pdn_Durtype. For the
            ' same 1 day, 3 h and 20 min: 'D' gives 1440, 'H' gives 1620 and 'M' gives 1640. Any
            ' other type gives 0.
            strSQL += " (Select Distinct Decode(Prodescription.Pdn_Durtype,'D',Extract(Day From Systimestamp - Smc_Date) * 24 * 60,"
            strSQL += " 'H',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60,'M',(Extract(Day From Systimestamp - Smc_Date) * 24 + Extract(Hour From Systimestamp - Smc_Date)) * 60 + Extract(Minute From Systimestamp - Smc_Date),0) "
            strSQL += " From Samplecollection "
            strSQL += " Where Smc_Slno = Testresult.Smc_Slno "
            strSQL += " And Nvl(Smc_Cancel,'N') = 'N' "
            ' Joins on Billmast.Bmc_Slno here, while Elapsetime uses Testresult.Bmc_Slno. The
            ' WHERE clause makes the two equal, so both subqueries see the same samples.
            strSQL += " And Samplecollection.Bmc_Slno = Billmast.Bmc_Slno "
            strSQL += " And Samplecollection.Smc_Tscpdcode = Testresult.Tsc_Pdcodesub) Actelapsetime, "
            ' Converts the procedure's allowed duration to minutes so it can be compared with
            ' Actelapsetime: 1 with 'D' gives 1440, 2 with 'H' gives 120, 45 with 'M' gives 45,
            ' and any other type gives 0.
            strSQL += " Decode(Prodescription.Pdn_Durtype,'D',Prodescription.Pdn_Duration * 24 * 60,"
            strSQL += " 'H',Prodescription.Pdn_Duration * 60,'M',Prodescription.Pdn_Duration,0) Pdn_Duration "
            strSQL += "       FROM TESTRESULT, "
            strSQL += "       BILLMAST, "
            strSQL += "       SALUTATION, "
            strSQL += "       DOCTOR, "

            strSQL += "       PRODESCRIPTION "
            strSQL += " WHERE     (BILLMAST.BMC_SLNO = TESTRESULT.BMC_SLNO) "
            strSQL += "       AND (SALUTATION.SA_CODE = BILLMAST.SA_CODE) "
            strSQL += "       AND (DOCTOR.DO_CODE = BILLMAST.DO_CODE) "

            ' Both join lines compare against PRODESCRIPTION.PD_CODE, so only results whose
            ' TSC_PDCODESUB equals their own PD_CODE are returned.
            strSQL += "       AND (TESTRESULT.TSC_PDCODESUB = PRODESCRIPTION.PD_CODE) "
            strSQL += "       AND prodescription.pd_code = TESTRESULT.PD_CODE"
            strSQL += "       AND (TESTRESULT.BMC_SLNO = ?) "
            strSQL += "       AND (TESTRESULT.TSC_PDCODESUB = ?) "
            strSQL += "       AND (TESTRESULT.BMC_CNT = ?) "
            ObjCommand.CommandText = strSQL
            ' Bound in the order bill serial, sub procedure code, count. Nothing values are sent
            ' as empty strings.
            ObjCommand.Parameters.AddWithValue("?", If(BmcSlno, ""))
            ObjCommand.Parameters.AddWithValue("?", If(PdCode, ""))
            ObjCommand.Parameters.AddWithValue("?", If(BmcCnt, ""))

            Using dataReader As OleDb.OleDbDataReader = ObjCommand.ExecuteReader
                dTable.Load(dataReader)
            End Using
            objConnection.Close()
            Return dTable

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "") : Return Nothing
        Finally
            ObjCommand.Dispose()
            objConnection.Dispose()
        End Try

    End Function
End Class
