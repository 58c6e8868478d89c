#Region "Header"

'****************************************************************
'Module Name    :    EClaimDAL
'Description    :    This class is used to access the database using 
'                    OleDbCommand for EClaim

#End Region

#Region "Import"


Imports System.Data
Imports System.Data.OleDb
Imports System.IO
Imports System.Data.Common
Imports Cylaza.Sysatro.CAS.EntityLayer
Imports System.Web
Imports System.Web.Configuration
Imports System.Reflection
#End Region

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Functions"
    ''' <summary>
    ''' Reads diagnosis codes, complaints, test results, unit conversion data and ICD/procedure
    ''' match counts, and each method returns a DataTable. Every method follows the same steps:
    ''' create a new AppSettings, open its own OleDbConnection from GetConnectionString, bind values
    ''' to positional ? markers, run one SELECT and load the reader into a new table. The methods
    ''' share no connection or state, so they can be called in any order. On any exception a method
    ''' logs its name, the message and the request RawUrl through SaveTextToFile and returns
    ''' Nothing. Callers must therefore tell a failure (Nothing) apart from a query with no rows (an
    ''' empty table).
    ''' </summary>
    Public Function GetipIcdCode(ByVal ipNo As String, ByVal Hosmulti As String, ByVal MHcode As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Dim clinicalUser As String = ""
        Dim cnd As String
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            clinicalUser = appSettings.GetClinicalUser()
            ' OleDb binds parameters by position, not by name, so values must be added in the same
            ' order as the ? markers appear in strQuery; Nothing becomes an empty string, so a
            ' value is always bound.
            command.Parameters.AddWithValue("?", If(ipNo, ""))

            ' Trace: with Hosmulti "Y" the text gets "Dis.IpNo = ? And Dis.DDC_MHCODE=?" and two
            ' values, ipNo then MHcode; with any other value, including Nothing, only the IpNo
            ' marker and one value remain, and no MH code filter is applied.
            If Hosmulti = "Y" Then
                cnd = " And Dis.DDC_MHCODE=? "
                command.Parameters.AddWithValue("?", If(MHcode, ""))
            Else
                cnd = ""
            End If

            ' clinicalUser is pasted into the SQL text as it is, directly before the table name,
            ' rather than bound as a parameter; rows come back sorted on the Primary column.
            strQuery = "Select Icd_Code,Primary,PA_CODE From " & clinicalUser & " Discharge_Diagnosis Dis Where Dis.IpNo = ?" & cnd & " Order By Primary"
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so these methods expect to run
            ' inside a web request; the Nothing returned here is the only failure signal the
            ' caller gets.
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Dispose runs on both the success and the failure path, so the connection is released
            ' even when the Catch returns Nothing.
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns outpatient diagnosis rows for a visit and doctor, with the same Icd_Code, Primary
    ''' and PA_CODE columns as GetipIcdCode.
    ''' </summary>
    Public Function GetOPIcdCode(ByVal vscSlno As String, ByVal docode As String, Optional ByVal Hosmulti As String = "", Optional ByVal MHCode As String = "") As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Dim clinicalUser As String = ""
        Dim cnd As String
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            clinicalUser = appSettings.GetClinicalUser()
            ' The Hosmulti argument is overwritten by GetMultihosp, so the caller's Hosmulti and
            ' MHCode values have no effect, and the MH filter value is taken from the session
            ' instead.
            Hosmulti = GetMultihosp()
            command.Parameters.AddWithValue("?", If(vscSlno, ""))
            command.Parameters.AddWithValue("?", If(docode, ""))
            If Hosmulti = "Y" Then
                cnd = " And Opd.OPC_MHCODE=? "
                ' If the session has no HoCode entry, ToString on Nothing throws, which lands in
                ' the Catch and makes the method return Nothing.
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
            Else
                cnd = ""
            End If

            ' The markers in order are Vsc_Slno, Do_Code, and then OPC_MHCODE when multi-hospital,
            ' which matches the order of the Add calls above.
            strQuery = "Select Icd_Code,Primary,PA_CODE From " & clinicalUser & " Opdiagnosis Opd Where Opd.Vsc_Slno = ? And Opd.Do_Code = ?" & cnd & " Order By Primary"
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Reads bill diagnosis rows for one module record; Odn_Principal is aliased to Primary so the
    ''' table has the same column names as the two diagnosis methods above.
    ''' </summary>
    Public Function GetOPbilldiagnosisICD(ByVal ModSlno As String, ByVal smodule As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            strQuery = "Select Icd_Code,Odn_Principal Primary,PA_CODE From Opbilldiagnosis Where Modules = ? And Moduleslno = ? Order By Odn_Principal"
            ' smodule is bound before ModSlno, although the signature lists ModSlno first, because
            ' Modules = ? comes before Moduleslno = ? in the query.
            command.Parameters.AddWithValue("?", If(smodule, ""))
            command.Parameters.AddWithValue("?", If(ModSlno, ""))
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns complaint text rows for one visit and patient type; no ORDER BY is used, so row
    ''' order is whatever the database returns.
    ''' </summary>
    Public Function GetpatientComplaints(ByVal vscSlno As String, ByVal smodule As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            strQuery = " select  PCC_COMPLAINTS  From  PATIENTCOMPLAINTS  where  PCC_PTYPE=? and  VSC_SLNO=?  "
            ' The first marker is PCC_PTYPE, so smodule goes first and vscSlno second.
            command.Parameters.AddWithValue("?", If(smodule, ""))
            command.Parameters.AddWithValue("?", If(vscSlno, ""))
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads checked test result lines for one item of an investigation, joined with PRODESCRIPTION
    ''' to pick up its e-claim result code.
    ''' </summary>
    Public Function getprocresult(ByVal InvSlno As String, ByVal itemcode As String, ByVal hosmulti As String, ByVal MHcode As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Dim cnd As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            ' InvSlno binds to Bmc_slno and itemcode to testresult.Pd_code, in that order; the
            ' optional MH code marker comes last in the text, after TSc_Checked, so its value is
            ' also added last.
            command.Parameters.AddWithValue("?", If(InvSlno, ""))
            command.Parameters.AddWithValue("?", If(itemcode, ""))
            If hosmulti = "Y" Then
                cnd = " AND testresult.TSC_MHCODE=? "
                command.Parameters.AddWithValue("?", If(MHcode, ""))
            End If
            ' The join keeps only result rows whose TSC_PDCODESUB has a PRODESCRIPTION entry, and
            ' TSc_Checked='Y' drops unchecked lines; cnd starts empty, so unless hosmulti is "Y"
            ' results from all MH codes are included.
            strQuery = "select  prodescription.Pdc_ResultCode_EClaim,testresult.Pd_code ,TSc_pdcodesub,TSc_Units,TSn_Result,TSC_RESULT,testresult.TSC_RESULTREQ_ECLAIM   from   testresult , prodescription  where   PRODESCRIPTION.PD_CODE=TESTRESULT.TSC_PDCODESUB and  Bmc_slno=? and  testresult.Pd_code=?  and  TSc_Checked='Y' " & cnd
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Looks up unit conversion data for one code in Prodescunit, matched on PD_CODE, the same
    ''' column that getprocresult joins to TSC_PDCODESUB.
    ''' </summary>
    Public Function getconvertdata(ByVal Lsubpdcode As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection

            ' An unknown code gives an empty table rather than Nothing, and a code with several
            ' unit rows gives several rows.
            strQuery = "Select CON_FACTOR,SI_UNIT,Cal_factor from  Prodescunit  where  PD_CODE =?"
            command.Parameters.AddWithValue("?", If(Lsubpdcode, ""))
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Counts the Eclaim_ICDgrpdetl rows that carry the given ICD code; on success the table has
    ''' one row with a column named Count, which is 0 when the code is absent.
    ''' </summary>
    Public Function geticdcount(ByVal icd As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection

            strQuery = "Select Count(IC_CODE) Count  From Eclaim_ICDgrpdetl  where  Eclaim_ICDgrpdetl.IC_CODE=?"
            ' Trim strips spaces around the code before binding and turns Nothing into an empty
            ' string, so " X1 " is searched as "X1".
            command.Parameters.AddWithValue("?", Trim(icd))

            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the Eclaim_ICD_ProceDetl rows for one procedure code and returns a single-row table
    ''' with a Count column; unlike geticdcount, the code is not trimmed, so surrounding spaces are
    ''' passed to the database unchanged.
    ''' </summary>
    Public Function getprocedurecount(ByVal itemCode As String) As DataTable
        Dim appSettings As AppSettings = New AppSettings()
        Dim dbconnection As OleDbConnection = New OleDbConnection()
        Dim command As OleDbCommand = New OleDbCommand()
        Dim DtbData As New DataTable
        Dim strQuery As String = ""
        Try
            dbconnection.ConnectionString = appSettings.GetConnectionString()
            dbconnection.Open()
            command.Connection = dbconnection
            ' Count(Pd_code) skips null Pd_code values, which cannot equal the bound code anyway,
            ' so the result equals the number of matching rows.
            strQuery = "Select  Count(Pd_code) Count  From   Eclaim_ICD_ProceDetl   where  Pd_code=?"
            command.Parameters.AddWithValue("?", If(itemCode, ""))
            command.CommandText = strQuery
            Using reader As OleDbDataReader = command.ExecuteReader()
                DtbData.Load(reader)
            End Using
            dbconnection.Close()
            Return DtbData
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            dbconnection.Dispose()
        End Try
    End Function
#End Region


End Class
