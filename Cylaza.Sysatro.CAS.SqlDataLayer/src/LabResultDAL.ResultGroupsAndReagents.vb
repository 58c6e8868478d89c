' Reads lab and radiology results, lab scheme codes, growth codes, reagent-linked medicine
' categories and items, and hospital settings from an Oracle database over OLE DB. Each method
' opens its own connection from AppSettings.GetConnectionString, builds SQL text with positional
' "?" placeholders, binds values in the same order, and returns a DataTable, a string or a
' settings object. On any exception a method logs through AppSettings.SaveTextToFile and returns
' Nothing, so callers must check for Nothing. ReagentGetMedListWROutlet calls GetHospitalSettings,
' which opens a second connection, to decide whether to filter by the session's hospital code.
Imports System
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data
Imports System.Data.OleDb

Partial Public Class LabResultDAL

    ''' <summary>
    ''' Returns the checked test results of one patient, joined to test description, test group and,
    ''' where present, the lab technician. The date window applies only when dFromDate differs from
    ''' the #12:00:00 AM# default. sSort picks the ordering and defaults to "D".
    ''' </summary>
    Public Function GetLabResultGroup(ByVal sPtno As String, Optional ByVal dFromDate As Date = #12:00:00 AM#, Optional ByVal dTodate As Date = #12:00:00 AM#, Optional ByVal sSort As String = "D") As DataTable

        Dim appDAL As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection

        Dim dtscan As New DataTable
        Dim sSQL As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            ocmd.Connection = oconn
            oconn.Open()

            sSQL = " SELECT bmc_slno,"
            sSQL += " labtechnician.ltc_desc AS Labtech,"
            sSQL += "  bmc_cnt,"
            sSQL += "  testresult.tsd_entdate,"
            sSQL += "  testresult.pd_code,"
            sSQL += "  testresult.tsc_pdcodesub,"
            sSQL += "  testresult.tsc_units,"
            sSQL += "  testresult.tsc_result,"
            sSQL += "  testresult.tsn_result,"
            sSQL += "  testresult.tsc_normal,"
            sSQL += "  testresult.tsn_from_norm,"
            sSQL += "  testresult.tsn_to_norm,"
            sSQL += "  testresult.TDC_RESULTFLAG,"
            ' Prefers the report type stored on the result row: NVL turns a null into '-', and
            ' DECODE then falls back to the description's report type for '-'.
            sSQL += "  DECODE(NVL(testresult.PDC_TESTREPTYPE,'-'),'-',prodescription.pdc_reptype,testresult.PDC_TESTREPTYPE) pdc_reptype,"
            sSQL += "            prodescription.pdc_desc,"
            sSQL += "            progroup.pgc_Desc,"
            sSQL += "            progroup.pg_code,"
            sSQL += "            testresult.bmd_coll"
            sSQL += "            FROM testresult,"
            sSQL += "              prodescription,"
            sSQL += "              progroup,"
            sSQL += "              labtechnician "
            sSQL += "            WHERE testresult.tsc_pdcodesub = prodescription.pd_code"
            sSQL += " AND prodescription.pg_Code     = progroup.pg_code"
            ' The Oracle (+) marks an outer join, so results with no matching technician are still
            ' returned, with Labtech null.
            sSQL += " AND testresult.lt_code         =labtechnician.lt_code(+)"
            sSQL += " AND testresult.tsc_checked     = 'Y'"
            sSQL += " AND testresult.pt_no           = ?"
            ' OLE DB ignores parameter names and binds by position, so each AddWithValue must
            ' follow the order of the "?" marks in the final SQL. A Nothing patient number is
            ' bound as an empty string.
            ocmd.Parameters.AddWithValue("?", If(sPtno, ""))

            ' The two bounds are formatted as dd/MM/yyyy with the invariant culture and padded to
            ' 00:00:00 and 23:59:59. The range therefore covers whole days at both ends, so a from
            ' and to date on the same day return that full day.
            If (dFromDate <> #12:00:00 AM#) Then
                sSQL += "  and testresult.bmd_coll between to_date ('" + dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/mm/yyyy hh24:mi:ss') "
                sSQL += "  and to_date ('" + dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/mm/yyyy hh24:mi:ss') "
            End If
            ' "G" and "P" both order by group order and description. "P" also orders by group
            ' code. "D" lists the newest collection date first within each group. Any other value
            ' orders by group description and sub test code only.
            If (sSort = "G") Then ' group  
                sSQL += "  order by PGN_ORDER, PGC_DESC,PDN_ORDER,testresult.PD_CODE,TGN_NO,PDC_DESC"
            ElseIf sSort = "P" Then
                sSQL += "  order by PGN_ORDER,PGC_DESC,progroup.PG_CODE,PDN_ORDER,testresult.PD_CODE,TGN_NO,PDC_DESC"
            ElseIf sSort = "D" Then
                sSQL += "  order by PGN_ORDER,PGC_DESC,BMD_COLL Desc,PDN_ORDER,testresult.PD_CODE,TGN_NO"
            Else
                sSQL += "  order by pgc_Desc,tsc_pdcodesub"
            End If
            ocmd.CommandText = sSQL
            Using oReader As OleDbDataReader = ocmd.ExecuteReader()
                dtscan.Load(oReader)
            End Using
            Return dtscan
        Catch ex As Exception
            ' The log text carries the class name, the method name, the exception message and the
            ' raw URL of the current web request. The same pattern is used in every method here.
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on both the success path and the error path, and disposing the
            ' connection also closes it.
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the group and description of a patient's radiology scans that are both entered and
    ''' checked. NVL makes a null flag count as 'N', so rows with unset flags are left out. Only
    ''' rows whose TSC_PDCODESUB is null are included.
    ''' </summary>
    Public Function GetRadiologyResultGroup(ByVal sPtno As String, Optional ByVal dFromDate As Date = #12:00:00 AM#, Optional ByVal dTodate As Date = #12:00:00 AM#) As DataTable

        Dim appDAL As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim dtscan As New DataTable
        Dim sSQL As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            ocmd.Connection = oconn
            oconn.Open()

            sSQL = "SELECT PROGROUP.PG_CODE PG_CODE ,PROGROUP.PGC_DESC PGC_DESC,PRODESCRIPTION.PD_CODE PD_CODE,PRODESCRIPTION.PDC_DESC FROM SCANRESULT,PRODESCRIPTION ,PROGROUP "
            sSQL += " WHERE SCANRESULT.PD_CODE=PRODESCRIPTION.PD_CODE AND PRODESCRIPTION.PG_CODE=PROGROUP.PG_CODE AND "
            sSQL += " NVL(SCANRESULT.SCAN_ENTERED,'N')='Y'  AND NVL(SCANRESULT.SCAN_CHECKED,'N')='Y' " _
                  & " AND TSC_PDCODESUB IS NULL " _
                  & " AND  PT_NO=?"
            ocmd.Parameters.AddWithValue("?", If(sPtno, ""))


            ' Applies the same whole-day window as GetLabResultGroup, but on SCAN_DATE.
            If (dFromDate <> #12:00:00 AM#) Then
                sSQL += " and SCAN_DATE BETWEEN to_date ('" + dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 00:00:00',  'dd/mm/yyyy hh24:mi:ss') "
                sSQL += " and to_date ('" + dTodate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) + " 23:59:59',   'dd/mm/yyyy hh24:mi:ss') "
            End If
            sSQL += " ORDER BY PGC_DESC,PD_CODE"
            ocmd.CommandText = sSQL
            Using oReader As OleDbDataReader = ocmd.ExecuteReader()
                dtscan.Load(oReader)
            End Using
            Return dtscan
        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the scheme code of the lab with the given code, matched only among labs whose
    ''' LBC_STATUS is 'Y'.
    ''' </summary>
    Public Function GetSchemeForLab(ByVal lbCode As String) As String

        Dim appDAL As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim sScheme As String
        Dim sSQL As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn
            sSQL = " SELECT LABMAST.LBC_SCCODE "
            sSQL += " FROM  LABMAST WHERE LABMAST.LBC_STATUS='Y' AND LB_CODE = ? "
            ocmd.Parameters.AddWithValue("?", If(lbCode, ""))
            ocmd.CommandText = sSQL
            ' ExecuteScalar returns Nothing when no row matches, and concatenating with "" turns
            ' that into an empty string. A missing or inactive lab therefore yields "" rather than
            ' Nothing.
            sScheme = ocmd.ExecuteScalar & ""
            oconn.Close()

            Return sScheme

        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Despite the parameter name, looks up and returns GR_CODE from GROWTH for a description. The
    ''' match is case-insensitive after trimming the input.
    ''' </summary>
    Public Function GetGrowthDescription(ByVal GrowthDesc As String) As String


        Dim appDAL As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand

        Dim sSQL As String = ""
        Dim GrowtDesc As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            oconn.Open()
            ' Stores the clinical user in the class's sClinicalUser field; the query below does
            ' not read it.
            sClinicalUser = appDAL.GetClinicalUser()

            ocmd.Connection = oconn

            sSQL = "select G.GR_CODE from GROWTH G where upper(G.GRC_DESC)=?"
            ' A Nothing GrowthDesc throws here, which goes to the Catch block and returns Nothing.
            ocmd.Parameters.AddWithValue("?", GrowthDesc.Trim.ToUpper)

            ocmd.CommandText = sSQL
            ' When no description matches, ExecuteScalar yields Nothing, so the caller gets
            ' Nothing on both a miss and an error.
            GrowtDesc = ocmd.ExecuteScalar()
            oconn.Close()
            Return GrowtDesc
        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try


    End Function
    ''' <summary>
    ''' Lists medicine categories that contain at least one item listed in
    ''' Reagentconsumptionsettings. A non-empty Searchval filters by case-insensitive substring. An
    ''' empty SelAll caps the list at 50 rows.
    ''' </summary>
    Public Function GetMedicineCategory(Optional ByVal Searchval As String = "", Optional ByVal SelAll As String = "") As DataTable
        Dim appDAL As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sClinicalUserCode As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn

            sSQL = "Select Mc_Code,Initcap(Mcc_Desc) Mcc_Desc,Mcc_Alias From Medcategory Where 1 = 1 "
            sSQL += "And Mc_Code In (Select Distinct Mc_Code From Meddesc Where It_Code In (Select It_Code From Reagentconsumptionsettings))"
            If Not IsNothing(Searchval) AndAlso Searchval.Length > 0 Then
                sSQL += " And Upper(Mcc_Desc) Like ? "
                ' Surrounding the upper-cased term with % makes LIKE match it anywhere in the
                ' upper-cased description.
                ocmd.Parameters.AddWithValue("?", "%" & Searchval.ToUpper & "%")
            End If
            sSQL += "Order By Mcc_Desc"
            ' The ordered query is wrapped before ROWNUM is applied, because Oracle numbers rows
            ' before ORDER BY at the same query level. This returns the first 50 categories
            ' alphabetically.
            If SelAll.Trim.Length = 0 Then sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"

            ocmd.CommandText = sSQL
            Using oreader As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(oreader)
            End Using
            oconn.Close()
            Return dt
        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active, unblocked reagent items stocked in pharmacy detail, with their category and
    ''' break settings. Optional filters are outlet, central hospital code, category and a search
    ''' word. Parameters are added in the same order as their placeholders appear, so a new filter
    ''' must be inserted at the matching point in both.
    ''' </summary>
    Public Function ReagentGetMedListWROutlet(ByVal sword As String, ByVal OutletCode As String, Optional ByVal mc_code As String = "", Optional ByVal mode As String = "") As DataTable

        Dim appDAL As New AppSettings
        Dim ocmd As New OleDbCommand
        Dim oconn As New OleDbConnection

        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUserCode As String = ""
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            oconn.Open()
            sClinicalUser = appDAL.GetClinicalUser()

            ocmd.Connection = oconn

            sSql += "Select Distinct Meddesc.It_Code,"
            sSql += "Meddesc.Itc_Alias, "
            sSql += "Meddesc.It_Code Medcode, "
            sSql += "Initcap(Meddesc.Itc_Desc) Meddesc, "
            sSql += "Meddesc.Mc_Code,"
            sSql += "Initcap(Medcategory.Mcc_Desc) Mcc_Desc, "
            sSql += "Medcategory.Mc_Code,Nvl(Itc_Breakable,'N') Itc_Breakable,Nvl(Itn_Breakqty,0) Itn_Breakqty "
            sSql += "From Meddesc,Phameddetl,Medcategory "
            sSql += "Where Phameddetl.It_Code = Meddesc.It_Code "
            sSql += "And Meddesc.Itc_Status = 'Y' "
            sSql += "And Nvl(Meddesc.Itc_Block,'N') = 'N' "
            ' An empty OutletCode skips the outlet filter. A Nothing OutletCode throws on .Length
            ' and ends in the Catch block.
            If OutletCode.Length <> 0 Then
                sSql += "And Phameddetl.Ou_Code = ? "
                ocmd.Parameters.AddWithValue("?", OutletCode)
            End If
            ' Each call reads the whole HOSPITAL table through GetHospitalSettings. If that
            ' returns Nothing, the property access throws and this method returns Nothing too.
            If GetHospitalSettings.CentralHospital = True Then
                sSql += "And Phameddetl.Phc_Mhcode = ? "
                ' The hospital code is taken from the web session, and a missing value becomes an
                ' empty string through concatenation.
                ocmd.Parameters.AddWithValue("?", Web.HttpContext.Current.Session("HoCode") & "")
            End If
            If mc_code <> "" Then
                sSql += "And Meddesc.Mc_Code = ? "
                ocmd.Parameters.AddWithValue("?", mc_code)
            End If
            sSql += "And Meddesc.It_Code In (Select It_Code From Reagentconsumptionsettings) "
            If sword <> "" Then
                ' Mode "AL" searches the alias only. Any other mode searches description or alias,
                ' and the term is bound twice because each "?" needs its own parameter.
                If mode = "AL" Then
                    sSql += "And Upper(Meddesc.Itc_Alias) Like ? "
                    ocmd.Parameters.AddWithValue("?", "%" & sword.ToUpper & "%")
                Else
                    sSql += " And ( Upper(Meddesc.Itc_Desc) Like ? Or Upper(Meddesc.Itc_Alias) Like ? ) "
                    ocmd.Parameters.AddWithValue("?", "%" & sword.ToUpper & "%")
                    ocmd.Parameters.AddWithValue("?", "%" & sword.ToUpper & "%")

                End If
            End If
            sSql += "And Medcategory.Mc_Code = Meddesc.Mc_Code "
            ' ROWNUM here sits at the same level as ORDER BY, so Oracle takes up to 50 matching
            ' rows first and then sorts only those. This differs from the wrapped form in
            ' GetMedicineCategory.
            sSql += "And Rownum <= 50 "
            sSql += "Order By Meddesc "

            ocmd.CommandText = sSql
            Using oreader As OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(oreader)
            End Using
            oconn.Close()
            Return dt
        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the HOSPITAL table into an IndentHospitalSettingsDto, applying defaults and minimums
    ''' to each setting. Every row overwrites the same object, so with several rows the last one
    ''' read wins. With no rows, the object keeps its own initial values.
    ''' </summary>
    Public Function GetHospitalSettings() As IndentHospitalSettingsDto

        Dim appDAL As New AppSettings
        Dim oconn As New OleDbConnection
        Dim ocmd As New OleDbCommand


        Dim sSQL As String = ""
        Dim Dto As New IndentHospitalSettingsDto
        Try

            oconn.ConnectionString = appDAL.GetConnectionString
            oconn.Open()

            ocmd.Connection = oconn

            sSQL = " SELECT "
            sSQL += "       HO_CODE, "
            sSQL += "       HOC_NAME as HospName, "
            ' NVL supplies the defaults when a column is null: month 4, 'N' for both flags, 2
            ' price decimals and 4 inventory decimals. The IsDBNull checks below therefore only
            ' guard HO_CODE and HOC_NAME in practice.
            sSQL += "       NVL(HON_FMONTH,4) HON_FMONTH, "
            sSQL += "       NVL(HOC_CENTRALHOSPITAL,'N') HOC_CENTRALHOSPITAL, "
            sSQL += "       NVL(HON_DECIMAL,'2') HON_DECIMAL,NVL(HOC_CENTRALSTORE,'N') HOC_CENTRALSTORE,  "
            sSQL += "       NVL(HON_INVENTORYDECIMAL,'4') HON_INVENTORYDECIMAL,  "
            sSQL += "       SYSDATE  "
            sSQL += "  FROM HOSPITAL  "
            ocmd.CommandText = sSQL
            Using orddr As OleDbDataReader = ocmd.ExecuteReader()
                While orddr.Read
                    If Not orddr.IsDBNull(0) Then
                        Dto.HospitalCode = orddr.GetValue(0)
                    End If
                    If Not orddr.IsDBNull(1) Then
                        Dto.HospitalName = orddr.GetValue(1)
                    End If
                    If Not orddr.IsDBNull(2) Then
                        ' A stored month of 0 is also replaced by 4, so the financial year start
                        ' month is never 0.
                        Dto.FinYearStartingMonth = IIf(orddr.GetValue(2) = 0, 4, orddr.GetValue(2))
                    End If
                    If Not orddr.IsDBNull(3) Then
                        ' Only an exact "Y" sets the flag; any other text gives False.
                        Dto.CentralHospital = IIf(orddr.GetString(3) = "Y", True, False)
                    End If
                    If Not orddr.IsDBNull(4) Then
                        ' Raises the value to at least 2; for example, 0 becomes 2 and 3 stays 3.
                        ' IIf evaluates both branches, so GetValue is called twice.
                        Dto.HospitalDecimal = IIf(orddr.GetValue(4) < 2, 2, orddr.GetValue(4))
                    End If
                    If Not orddr.IsDBNull(5) Then
                        Dto.CentralStore = IIf(orddr.GetString(5) = "Y", True, False)
                    End If
                    If Not orddr.IsDBNull(6) Then
                        ' Raises inventory decimals to at least 4; for example, 2 becomes 4 and 6
                        ' stays 6.
                        Dto.HospitalInventoryDecimal = IIf(orddr.GetValue(6) < 4, 4, orddr.GetValue(6))
                    End If
                    If Not orddr.IsDBNull(7) Then
                        ' SYSDATE is the database server's clock, so OracleDate reflects server
                        ' time rather than web server time.
                        Dto.OracleDate = orddr.GetValue(7)
                    End If
                End While
            End Using
            oconn.Close()
            Return Dto
        Catch ex As Exception
            appDAL.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , " & "Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try

    End Function


End Class
