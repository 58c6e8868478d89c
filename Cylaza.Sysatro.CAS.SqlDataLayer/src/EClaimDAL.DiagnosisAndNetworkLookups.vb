' These functions run single Oracle lookups for the e-claim screens over OleDb and return the rows
' as a DataTable: inpatient approval codes, bill claim data, inpatient and outpatient diagnoses,
' settings, insurers, policy networks, submission numbers and ICD search results. Every method
' follows the same sequence: open a new connection from AppSettings.GetConnectionString, bind
' positional parameters, load the reader into a DataTable, and dispose the command and connection
' in Finally. Methods share no fields, so they can be called in any order. On any exception a
' method writes the message, method name and request URL through AppSettings.SaveTextToFile and
' returns Nothing, never an empty table, so callers must check for Nothing before using the
' result.
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Configuration
Imports System.Web.HttpContext
Imports System.IO.Path
Imports System.Web.Compilation
Imports System.IO
Imports System.Runtime.InteropServices
Imports System

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page
    ''' <summary>
    ''' Returns the Ipc_Inspprovalcode column of Ipadmiss for one inpatient number and serial
    ''' number. No match gives an empty table, and a failure gives Nothing.
    ''' </summary>
    Public Function GetApprIPC(ByVal strIpno As String, ByVal strSlno As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            ' Each call opens its own connection and keeps no pooled state in this class, so
            ' nothing needs to be set up before the call.
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = "Select Ipc_Inspprovalcode From Ipadmiss Where Ip_No = ? And Dmc_Slno = ?"
            cmd.CommandText = sSql
            ' OleDb binds "?" placeholders by position and ignores the parameter names, so the
            ' AddWithValue calls must follow the order of the "?" marks in the SQL. A Nothing
            ' argument is bound as an empty string, which Oracle reads as NULL, so it matches no
            ' row.
            cmd.Parameters.AddWithValue("IpNo", If(strIpno, ""))
            cmd.Parameters.AddWithValue("DmcSlno", If(strSlno, ""))
            ' DataTable.Load reads the whole result set, so the reader can be closed before the
            ' connection is.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            ' The log line reads HttpContext.Current.Request, so this handler relies on the call
            ' running inside a web request.
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs on both the success and the failure path, so the command and connection
            ' are released even after the early Return.
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the claim field and pharmacy approval code from Pbillmast for one bill serial
    ''' number. The result is one row per matching bill and is empty when the serial number is
    ''' Nothing.
    ''' </summary>
    Public Function GetClaimPBL(ByVal strSlno As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = "Select Bmc_Insclame,Ins_Phapprovalcode From Pbillmast Where Bmc_Slno = ?"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("BmcSlno", If(strSlno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the discharge diagnoses of one inpatient admission. The columns are the same as in
    ''' both branches of GetGiagnosisnonIPC, so one grid can show inpatient or outpatient diagnoses.
    ''' </summary>
    Public Function GetGiagnosisIPC(ByVal diaSlno As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim strClinicaluser As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            ' GetClinicalUser is joined straight onto the table name with no separator added here.
            ' Whatever it returns has to produce a valid qualified name such as a schema prefix,
            ' and an empty value leaves the bare table name.
            strClinicaluser = cache.GetClinicalUser
            cmd.Connection = cn
            ' Decode maps Primary 1 to the principal label and every other value, NULL included,
            ' to 'Secondary'. It maps Odn_Report 2 to 'Final' and anything else to 'Provisional'.
            ' The raw codes also come back as PrinCode and FinalCode. ItemSelect is always 'Y',
            ' Orgicd_Code copies Icd_Code and IcdExclude is empty. The (+) outer join keeps a
            ' diagnosis even when its category is missing, leaving It_Code and Itc_Desc null. The
            ' join to Icdscodes is inner, so rows whose trimmed code is not in Icdscodes are
            ' dropped.
            sSql = "Select Ds_Slno PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, " &
                "Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, " &
                "Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect,Icd_Code Orgicd_Code,'' IcdExclude From " & strClinicaluser & "Discharge_Diagnosis Discharge,Icdscategory,Icdscodes Where " &
                "Trim(Discharge.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Discharge.Icd_Code) = Trim(Icdscodes.Ic_Code) And " &
                "Discharge.Ipno = ?"
            cmd.CommandText = sSql
            ' The diaSlno argument is compared with Discharge.Ipno. It is not compared with a
            ' discharge serial number.
            cmd.Parameters.AddWithValue("IpNo", If(diaSlno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns outpatient diagnoses in the same column layout as GetGiagnosisIPC. The diaSlno value
    ''' picks one of two queries with different sources.
    ''' </summary>
    Public Function GetGiagnosisnonIPC(ByVal strModule As String, ByVal strSlno As String, Optional ByVal diaSlno As String = "") As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim strClinicaluser As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strClinicaluser = cache.GetClinicalUser
            ' A grid cell with no text renders as "&nbsp;", and that value selects the
            ' bill-diagnosis query. Leaving diaSlno at its default "" takes the first branch
            ' and binds Vsc_Slno to an empty string. Oracle treats that as NULL, so the result
            ' is an empty table, not the bill diagnoses.
            If diaSlno <> "&nbsp;" Then
                ' This branch reads the consultation diagnoses of one visit. It keeps only doctors
                ' whose Do_Code appears in Vw_Billsdetails for the given module and bill number,
                ' and it keeps categoryless rows through the outer join.
                sSql = "Select Opn_Key PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, " &
                    "Decode(Primary,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, " &
                    "Primary PrinCode,Odn_Report FinalCode,'Y' ItemSelect,Icd_Code Orgicd_Code,''IcdExclude From " & strClinicaluser & "Opdiagnosis Opdiagnosis,Icdscategory,Icdscodes Where " &
                    "Trim(Opdiagnosis.Dgcat_Code) = Trim(Icdscategory.It_Code(+)) And Trim(Opdiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And " &
                    "Vsc_Slno = ? And Do_Code In (Select Do_Code From Vw_Billsdetails Where Module = ? And " &
                    "Moduleno = ?)"
                ' The three values are added in the order Vsc_Slno, Module, Moduleno, which
                ' matches the order of the placeholders in the text above.
                cmd.Parameters.AddWithValue("VscSlno", If(diaSlno, ""))
                cmd.Parameters.AddWithValue("Module", If(strModule, ""))
                cmd.Parameters.AddWithValue("Moduleno", If(strSlno, ""))
            Else
                ' This branch reads the diagnoses stored on the bill itself. PrimKey is Null
                ' because these rows have no consultation key. The category join goes through
                ' Icdscodes.It_Code with no outer join, so a code without a category row is
                ' dropped. The principal flag comes from Odn_Principal here, not from Primary.
                sSql = "Select Null PrimKey,Trim(Icdscategory.It_Code) It_Code,Itc_Desc,Icc_Desc,Icd_Code, " &
                "Decode(Odn_Principal,1,'Prinicipal','Secondary') Primary, Decode(Odn_Report,2,'Final','Provisional') Odn_Report, " &
                "Odn_Principal PrinCode,Odn_Report FinalCode,'Y' ItemSelect,Icd_Code Orgicd_Code,'' IcdExclude From Opbilldiagnosis,Icdscategory,Icdscodes Where " &
                "Trim(Icdscodes.It_Code) = Trim(Icdscategory.It_Code) And Trim(Opbilldiagnosis.Icd_Code) = Trim(Icdscodes.Ic_Code) And Modules = ? And " &
                "Moduleslno = ?"
                cmd.Parameters.AddWithValue("Modules", If(strModule, ""))
                cmd.Parameters.AddWithValue("Moduleslno", If(strSlno, ""))
            End If
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Ds_Slno values of the discharge summaries recorded for one inpatient number. The
    ''' table is empty when the patient has none, and it can hold more than one row.
    ''' </summary>
    Public Function Getdischargeipc(ByVal diaSlno As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim strClinicaluser As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strClinicaluser = cache.GetClinicalUser
            sSql = "Select Ds_Slno From " & strClinicaluser & "Dischargesummary Where Ip_No = ?"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("IpNo", If(diaSlno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads a setting value from eclaimsettings by parameter id. In a central-hospital session the
    ''' lookup is limited to the session's hospital code.
    ''' </summary>
    Public Function GetParmval(ByVal Paramid As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim strClinicaluser As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' The session value is compared loosely as Object. A missing value does not equal "Y",
            ' so the query stays unfiltered.
            Dim CentralHospVar As Object = System.Web.HttpContext.Current.Session("CentralHospital")
            sSql = " select  paramvalue  from eclaimsettings where  paramid =? "
            cmd.Parameters.AddWithValue("Paramid", If(Paramid, ""))
            If CentralHospVar = "Y" Then
                ' The base text ends in "? ", so appending gives "... paramid =? AND ESC_mhcode=?
                ' ". Paramid was added first and the hospital code second, which keeps the
                ' positional binding in line. Without central mode, every row for that id is
                ' returned, possibly one per hospital.
                sSql = sSql & "AND ESC_mhcode=? "
                cmd.Parameters.AddWithValue("MhCode", CStr(If(System.Web.HttpContext.Current.Session("hoCode"), "")))
            End If
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Opn_Key of the consultations for one visit serial, limited to doctors linked to
    ''' the given bill module and number in Vw_Billsdetails. These are the same keys that the first
    ''' branch of GetGiagnosisnonIPC returns as PrimKey.
    ''' </summary>
    Public Function Getopnkey(ByVal strModule As String, ByVal strSlno As String, ByVal diaSlno As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim strClinicaluser As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            strClinicaluser = cache.GetClinicalUser
            sSql = "Select Opn_Key From " & strClinicaluser & "Oppatientconsult Where Do_Code In (Select Do_Code From Vw_Billsdetails Where Module = ? And " &
                "Moduleno = ?) And Vsc_Slno = ?"
            cmd.CommandText = sSql
            ' The parameters are added as Module, Moduleno, then VscSlno, because the subquery
            ' placeholders come before the Vsc_Slno placeholder.
            cmd.Parameters.AddWithValue("Module", If(strModule, ""))
            cmd.Parameters.AddWithValue("Moduleno", If(strSlno, ""))
            cmd.Parameters.AddWithValue("VscSlno", If(diaSlno, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the active insurers (Inc_Status 'Y') linked to one third-party administrator through
    ''' Tpadetl, sorted by their title-cased name.
    ''' </summary>
    Public Function GetInsuranceforTPA(ByVal tpacode As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Row_Number over a constant partition numbers every row from 1 in display order. With
            ' three insurers named beta, alpha and gamma, LblSlno gives Alpha 1, Beta 2 and Gamma
            ' 3.
            sSql = "Select row_number () over (partition by 1 Order By Initcap(Inc_Desc))LblSlno,(Insurancemaster.In_Code)In_Code,Initcap(Inc_Desc) Inc_Desc, " &
                   "(insurancemaster.inc_Payerid)inc_payerid From Insurancemaster,Tpadetl " &
                   "Where Insurancemaster.In_Code = Tpadetl.In_Code And Inc_Status = 'Y' And Tp_Code = ? " &
                   "Order By Initcap(Inc_Desc)"

            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("TpCode", If(tpacode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Asks the database function Gen_Inssubmisstionno for a submission reference and returns it as
    ''' the single SubRef column of one row from Dual.
    ''' </summary>
    Public Function GetSubrefno(ByVal hospmulti As String, ByVal Hocode As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' Only the exact, case-sensitive value "Y" passes the hospital code to the function.
            ' Any other value, Nothing included, calls the no-argument form.
            If hospmulti = "Y" Then
                sSql = "Select Gen_Inssubmisstionno(?) SubRef From Dual"
                cmd.Parameters.AddWithValue("HoCode", If(Hocode, ""))
            Else
                sSql = "Select Gen_Inssubmisstionno SubRef From Dual"
            End If

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the ICD category code and title-cased description for the category of one ICD code.
    ''' Only the stored code is trimmed before the match, the argument is not.
    ''' </summary>
    Public Function Getdiagnos(ByVal ICcode As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            sSql = "Select It_Code,Initcap(Itc_Desc) Itc_Desc From Icdscategory Where It_Code In (Select It_Code From Icdscodes Where Trim(Ic_Code) = ?)"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("IcCode", If(ICcode, ""))
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the policies (networks) of one insurer, numbered from 1 in name order. The list is
    ''' limited to the session's hospital only in multi-hospital central mode.
    ''' </summary>
    Public Function Getnetworkforgrid(ByVal InsCopm As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Dim Multihosp As String = ""
        Dim Msql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            ' A missing "Multi" entry in the application settings counts as "N". Both that entry
            ' and GetMultihosp must be exactly "Y" before the hospital filter is applied.
            Dim multiCentral As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(multiCentral) Then
                multiCentral = "N"
            End If
            Multihosp = GetMultihosp()
            Dim hoCodeValue As String = ""
            If Multihosp = "Y" And multiCentral = "Y" Then
                ' Session("HoCode") is read only in the filtered case. If it is missing, ToString
                ' throws, and the method logs and returns Nothing.
                hoCodeValue = System.Web.HttpContext.Current.Session("HoCode").ToString.Trim
                Msql = " AND Policymaster.MH_Code=? "
            Else
                Msql = ""
            End If
            sSql = "Select Row_Number () Over (Partition By 1 Order By Initcap(Poc_Name)) Lblslno,Po_Code,Initcap(Poc_Name)Poc_Name,poc_payerid,in_code From Policymaster Where In_Code=?  "
            sSql = sSql + Msql
            sSql = sSql + " Order By Initcap(Poc_Name)"
            cmd.CommandText = sSql
            cmd.Parameters.AddWithValue("InCode", If(InsCopm, ""))
            ' The hospital code is bound only when the MH_Code clause was appended, so the number
            ' of parameters always matches the number of placeholders. InCode is bound first
            ' because its placeholder comes first.
            If Msql <> "" Then cmd.Parameters.AddWithValue("MhCode", hoCodeValue)
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Runs the code or description search behind an ICD picker. Paramtype must be exactly "Icd" or
    ''' "Diagnosis". A Nothing Paramval throws inside the Try, so the method logs and returns
    ''' Nothing.
    ''' </summary>
    Public Function GetICDValue(ByVal Paramtype As String, ByVal Paramval As String) As DataTable
        Dim cache As AppSettings = New AppSettings
        Dim cn As OleDbConnection = New OleDbConnection
        Dim cmd As OleDbCommand = New OleDbCommand
        Dim dt As DataTable = New DataTable
        Dim sSql As String = ""
        Try
            cn.ConnectionString = cache.GetConnectionString()
            cn.Open()
            cmd.Connection = cn
            If Paramtype = "Icd" Then
                ' At most 50 rows come back, the first 50 by code. The input is upper-cased
                ' and given a trailing "%" for a prefix match, and any "%" or "_" the user types also acts
                ' as a wildcard.
                sSql = "select * from (select  IC_CODE,Initcap(ICC_DESC) ICC_DESC from Icdscodes where IC_CODE like ? order by IC_CODE ) where rownum<=50 "
                cmd.Parameters.AddWithValue("IcCode", Paramval.ToString().ToUpper() & "%")
            ElseIf Paramtype = "Diagnosis" Then
                ' The description search upper-cases both the column and the input, so the match
                ' ignores case. The first 50 hits come back ordered by description. For example,
                ' "chol" becomes "CHOL%".
                sSql = "select * from (select  IC_CODE,Initcap(ICC_DESC) ICC_DESC from Icdscodes where upper(ICC_DESC) like ? order by ICC_DESC ) where rownum<=50 "
                cmd.Parameters.AddWithValue("IccDesc", Paramval.ToString().ToUpper() & "%")
            End If
            ' When Paramtype matches neither branch, sSql stays empty and no parameter is bound.
            ' ExecuteReader then fails, and the method returns Nothing instead of an empty table.
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            cn.Close()
            Return dt
        Catch ex As Exception
            cache.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try
    End Function

End Class
