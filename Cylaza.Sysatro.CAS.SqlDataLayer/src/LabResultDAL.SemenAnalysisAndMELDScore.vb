' Reads laboratory results from an Oracle database into DataTables for the LabResultDAL partial
' class: semen analysis report rows for a bill serial number, a doctor's chosen procedure results
' for a patient, and the latest bill's results for a set of procedure codes. Each method opens its
' own connection from AppSettings, builds SQL text with bound parameters, and loads the reader
' into a new DataTable. Each method also stores the clinical user from AppSettings in the instance
' field sClinicalUser. On any exception the method logs through App.SaveTextToFile and returns
' Nothing, and the Finally block disposes the command and connection.
Imports System
Imports System.IO
Imports System.Data
Imports System.Xml.Serialization
Imports System.Web
Imports System.Data.SqlClient
Imports System.Data.SqlTypes
Imports System.Web.Security
Imports System.Data.OleDb
Imports System.Data.OracleClient
Imports System.Security.Cryptography
Imports System.Math

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.SqlDataLayer.SqlDBHelper

Partial Public Class LabResultDAL

#Region "Semen Analysis"
    ''' <summary>
    ''' Uses OracleClient with named :parameters, while the other two methods use OleDb with
    ''' positional ? markers. Returns only checked results whose effective report type is 'E' that
    ''' have a matching SemenAnalysis row; the default empty BMC_CNT returns every count of the
    ''' bill.
    ''' </summary>
    Public Function GetSemenAnalysis(ByVal BMC_SlNo As String, Optional ByVal BMC_CNT As String = "") As DataTable
        Dim App As New AppSettings

        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser = ""

        Dim oConnection As New OracleConnection
        Dim oOracleCommand As New OracleCommand

        Try

            ' Uses a different connection string getter than the OleDb methods because this
            ' connection is opened through the OracleClient provider.
            oConnection.ConnectionString = App.GetConnectionStringForFunc()
            oConnection.Open()
            oOracleCommand.Connection = oConnection

            ' Assigns the instance field, not the local sClinicalUser declared above, so the value
            ' outlives this call.
            Me.sClinicalUser = App.GetClinicalUser()

            sSql = "   SELECT  "
            sSql = sSql & "         testresult.bmc_slno, "
            sSql = sSql & "         testresult.bmc_cnt, "
            sSql = sSql & "         testresult.pd_code, "
            sSql = sSql & "         testresult.tsc_pdcodesub, "
            sSql = sSql & "         testresult.TESTREMARKS, "
            sSql = sSql & "         testresult.tsc_units, "
            sSql = sSql & "         testresult.tsc_result, "
            sSql = sSql & "         testresult.tsn_result, "
            sSql = sSql & "         testresult.tsc_normal, "
            sSql = sSql & "         testresult.tsn_from_norm, "
            sSql = sSql & "         testresult.tsn_to_norm, "
            ' A null result flag is reported as 'N'.
            sSql = sSql & "         NVL (testresult.TDC_RESULTFLAG, 'N') TDC_RESULTFLAG, "
            ' Effective report type: when the test's own PDC_TESTREPTYPE is null, NVL maps it to
            ' '-' and DECODE falls back to prodescription.pdc_reptype. For example, a null test
            ' type with 'E' in prodescription yields 'E'. The WHERE clause repeats this
            ' expression, so the two must be changed together.
            sSql = sSql & "         DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)   pdc_reptype, "
            sSql = sSql & "         prodescription.pdc_desc, "
            sSql = sSql & "         progroup.pgc_Desc, "
            sSql = sSql & "         progroup.pg_code, "
            sSql = sSql & "         testresult.bmd_coll, "
            sSql = sSql & "         NVL (testresult.tsc_resultinfile, 'N') tsc_resultinfile, "
            sSql = sSql & "         testresult.tsc_resultfilePATH, "
            sSql = sSql & "         testresult.tsc_resultfilename,  billdetl.bmd_date , testresult.pt_no, "

            '-- For Semen Analysis Report Printing
            sSql = sSql & "        SemenAnalysis.SMN_DATE, SemenAnalysis.SMN_COLLCTDT, SemenAnalysis.SMN_EXAMNDT, SemenAnalysis.ACT_MOTLE_FIRST,SemenAnalysis.MOD_MOTLE_FIRST,SemenAnalysis.MOD_MOTLE_SECOND,  "
            sSql = sSql & "       SemenAnalysis.ACT_MOTLE_SECOND, SemenAnalysis.SLUG_MOTLE_FIRST, SemenAnalysis.SLUG_MOTLE_SECOND,  "
            sSql = sSql & "       SemenAnalysis.NON_MOTLE_FIRST, SemenAnalysis.NON_MOTLE_SECOND, SemenAnalysis.PUC_CELLS_UNIT,  "
            sSql = sSql & "       SemenAnalysis.RBCS_UNIT, SemenAnalysis.PARASITES_UNIT, SemenAnalysis.EPITH_CELLS_UNIT,  "
            sSql = sSql & "       SemenAnalysis.PUC_CELLS_NORMAL, SemenAnalysis.RBCS_NORMAL, SemenAnalysis.PARASITES_NORMAL,  "
            sSql = sSql & "       SemenAnalysis.EPITH_CELLS_NORMAL, SemenAnalysis.APRX_SPERM_UNIT, SemenAnalysis.ABS_SPERM_UNIT,  "
            sSql = sSql & "       SemenAnalysis.NORMFROM_RANGE, SemenAnalysis.ABNORMFROM_RANGE, SemenAnalysis.COLOUR,  "
            sSql = sSql & "       SemenAnalysis.ODOUR, SemenAnalysis.LIQUIFICATION, SemenAnalysis.VOLUME,  "
            sSql = sSql & "       SemenAnalysis.VISCOSITY, SemenAnalysis.REACTION, SemenAnalysis.NORMAL_FORMS,  "
            sSql = sSql & "       SemenAnalysis.ABNORMAL_FORMS, SemenAnalysis.GIANT_HEAD, SemenAnalysis.DOUBLE_HEAD,  "
            sSql = sSql & "       SemenAnalysis.MICRO_HEAD, SemenAnalysis.LONG_NECK, SemenAnalysis.LONG_BIFID_TAIL,  "
            sSql = sSql & "       SemenAnalysis.PUS_CELLS, SemenAnalysis.RBCS, SemenAnalysis.PARASITES,  "
            sSql = sSql & "       SemenAnalysis.EPITH_CELLS, SemenAnalysis.IMMATURE_CELLS, SemenAnalysis.APPROX_SPERM,  "
            sSql = sSql & "       SemenAnalysis.ABS_SPERM_COUNT, SemenAnalysis.FRUCT_ESTIMATION, SemenAnalysis.APRX_SPERM_NORMAL,  "
            sSql = sSql & "       SemenAnalysis.ABS_SPERM_NORMAL, SemenAnalysis.FRUCT_ESTIMATION_NORMAL, SemenAnalysis.PROV_DIAG,  "
            ' The SAC_ columns are unqualified, so they must stay unique across the joined tables
            ' or Oracle rejects the query as ambiguous.
            sSql = sSql & "       SemenAnalysis.CLINIC_DETLS, SemenAnalysis.SMN_COMMENTS,SAC_OVAL, SAC_OVALRANGE, SAC_ROUND,"
            sSql = sSql & "       SAC_ROUNDRANGE, SAC_DOUBLE, SAC_TAPERING, SAC_RUDIMENTARY, SAC_SPERMAUG, SAC_SPERMAUGNORMAL "
            sSql = sSql & "    FROM testresult, "
            sSql = sSql & "         prodescription, "
            sSql = sSql & "         progroup, "
            ' Comma joins: every join condition lives in the WHERE clause below, and dropping one
            ' produces a cross product.
            sSql = sSql & "         billdetl, SemenAnalysis  "
            sSql = sSql & "   WHERE   testresult.bmc_slno = billdetl.bmc_slno "
            sSql = sSql & "        AND testresult.bmc_cnt = billdetl.bmc_cnt "
            sSql = sSql & "         AND testresult.pd_code = billdetl.pd_code "
            sSql = sSql & "         AND testresult.tsc_pdcodesub = prodescription.pd_code "
            sSql = sSql & "         AND testresult.pg_Code = progroup.pg_code "
            sSql = sSql & "         AND testresult.TSC_CHECKED = 'Y' "
            sSql = sSql & "         and  DECODE (NVL (testresult.PDC_TESTREPTYPE, '-'), '-', prodescription.pdc_reptype, testresult.PDC_TESTREPTYPE)='E' "
            ' SemenAnalysis is matched on bill serial and sub-procedure code only, so each count
            ' of the bill pairs with the same SemenAnalysis row.
            sSql = sSql & "         and  testresult.bmc_slno = SemenAnalysis.bmc_slno "
            sSql = sSql & "         and TESTRESULT.tsc_pdcodesub=SemenAnalysis.PD_CODE "
            sSql = sSql & "         and testresult.bmc_slno = :BMC_SlNo "
            ' If() turns a Nothing serial into an empty string so the parameter always has a
            ' value.
            oOracleCommand.Parameters.AddWithValue("BMC_SlNo", If(BMC_SlNo, ""))

            ' Reading Length on a Nothing BMC_CNT throws, and the Catch then turns that into a
            ' Nothing result.
            If BMC_CNT.Length > 0 Then
                ssql = sSql + "      AND testresult.BMC_CNT=:BMC_CNT "
                ' OracleClient binds by name, so this name must equal the :BMC_CNT marker without
                ' its colon.
                oOracleCommand.Parameters.AddWithValue("BMC_CNT", BMC_CNT)
            End If

            '-- Changed OleDbCommand to OracleCommand
            oOracleCommand.CommandText = sSql

            ' The whole result set is loaded into memory, and the reader is disposed before the
            ' connection is closed.
            Using oOracleReader = oOracleCommand.ExecuteReader
                dt.Load(oOracleReader)
            End Using

            oConnection.Close()
            Return dt

        Catch ex As Exception
            ' The log message reads HttpContext.Current.Request, so this path expects to run
            ' inside a web request.
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers must tell failure (Nothing) apart from no matching rows (an empty table).
            Return Nothing
        Finally
            ' Runs on both the success and failure paths, so the connection is released even when
            ' Close above was skipped.
            oOracleCommand.Dispose()
            oConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's entered and checked results for the procedure codes listed in
    ''' drlabresult for the given DO_CODE, along with panic and normal ranges, newest collection
    ''' first.
    ''' </summary>
    Public Function FavouriteProcResult(ByVal doCode As String, ByVal ptno As String) As DataTable
        Dim App As New AppSettings

        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser = ""
        Try
            oOleDbConnection.ConnectionString = App.GetConnectionString()
            oOleDbConnection.Open()
            Me.sClinicalUser = App.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection
            ' NVL reports the text result when present and otherwise the numeric result, in a
            ' single Result column.
            sSql = "select  prodescription.PDC_DESC alias_name,TESTRESULT.BMD_COLL BMD_COLL,TESTRESULT.TSC_UNITS ,NVL(TESTRESULT.TSC_RESULT,TSN_RESULT)  Result, "
            sSql = sSql & " drlabresult.PD_CODE,PANIC_FROM, PANIC_TO,tsn_from_norm,tsn_to_norm From TESTRESULT, drlabresult,prodescription "
            ' OleDb ignores parameter names and binds ? markers by position, so doCode must be
            ' added before ptno.
            sSql = sSql & " Where drlabresult.PD_CODE = TESTRESULT.tsc_pdcodesub and  drlabresult.PD_CODE =prodescription.pd_code and  tsc_entered='Y' and tsc_checked='Y' and drlabresult.DO_CODE=? "
            ' Descending collection date puts the most recent result in the first row.
            sSql = sSql & " and TESTRESULT.PT_NO=? order by BMD_COLL desc"
            oOleDbCommand.Parameters.AddWithValue("@doCode", If(doCode, ""))
            oOleDbCommand.Parameters.AddWithValue("@ptno", If(ptno, ""))

            oOleDbCommand.CommandText = sSql
            Using oOleDbReader = oOleDbCommand.ExecuteReader
                dt.Load(oOleDbReader)
            End Using
            oOleDbConnection.Close()

            Return dt
        Catch ex As Exception
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' PdCode holds codes joined by "','", so the caller's quoted list is reused here as separate
    ''' parameters.
    ''' </summary>
    Public Function GetMELDScoreResult(ByVal Pt_No As String, ByVal PdCode As String, Optional Do_Code As String = "") As DataTable
        Dim App As New AppSettings

        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sClinicalUser = ""
        Try
            oOleDbConnection.ConnectionString = App.GetConnectionString()
            oOleDbConnection.Open()

            Me.sClinicalUser = App.GetClinicalUser()
            oOleDbCommand.Connection = oOleDbConnection
            ' Example: "A','B','C" splits into {"A","B","C"}. Nothing or an empty string gives
            ' {""}, which is still one code and one placeholder.
            Dim sPdCodes As String() = If(PdCode, "").Split(New String() {"','"}, StringSplitOptions.None)
            ' Builds one ? per code, for example "?,?,?" for three codes, and the same list is
            ' placed in both IN clauses.
            Dim sPdPlaceholders As String = String.Join(",", Array.ConvertAll(Of String, String)(sPdCodes, Function(s As String) "?"))
            ' A null numeric result is returned as 0, so callers cannot tell it apart from a real
            ' zero.
            sSql = "Select testresult.BMC_Slno,testresult.bmd_coll,testresult.tsc_result,nvl(testresult.tsn_result,0) tsn_result ,tsc_pdcodesub,Tsc_units "
            sSql = sSql & " from testresult where testresult.pt_no=? and testresult.tsc_pdcodesub in (" & sPdPlaceholders & ") "
            sSql = sSql & " and testresult.tsc_checked='Y' "
            ' The subquery keeps only rows from the patient's highest bmc_slno among these codes;
            ' here tsc_pdcodesub is a table alias, not the column.
            sSql = sSql & " and bmc_slno in (select max(bmc_slno) bmc_slno from testresult tsc_pdcodesub where "
            sSql = sSql & " pt_no = ?  AND tsc_pdcodesub IN  (" & sPdPlaceholders & ")) "
            sSql = sSql & " order by bmd_coll desc "
            ' Parameters follow the order of the ? markers in the text: outer pt_no, outer codes,
            ' subquery pt_no, then subquery codes. The names only keep each parameter distinct.
            oOleDbCommand.Parameters.AddWithValue("@Pt_No1", If(Pt_No, ""))
            For i As Integer = 0 To sPdCodes.Length - 1
                oOleDbCommand.Parameters.AddWithValue("@PdCode1_" & i.ToString(), sPdCodes(i))
            Next
            oOleDbCommand.Parameters.AddWithValue("@Pt_No2", If(Pt_No, ""))
            ' The second loop repeats the same codes for the subquery's IN list, so both lists
            ' always have equal length.
            For i As Integer = 0 To sPdCodes.Length - 1
                oOleDbCommand.Parameters.AddWithValue("@PdCode2_" & i.ToString(), sPdCodes(i))
            Next
            oOleDbCommand.CommandText = sSql
            Using oOleDbReader = oOleDbCommand.ExecuteReader
                dt.Load(oOleDbReader)
            End Using
            ' Closed only on success; the Finally block covers the failure path.
            oOleDbConnection.Close()

            Return dt
        Catch ex As Exception
            App.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

End Class
