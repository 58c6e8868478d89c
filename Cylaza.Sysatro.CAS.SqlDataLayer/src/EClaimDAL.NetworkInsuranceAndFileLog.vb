' Reads and writes Oracle data through OleDb for e-claim screens: TPA, insurer and payer lists,
' license and claim-split settings, submission file names and record-lock rows. Every method opens
' its own connection from AppSettings.GetConnectionString and disposes the command and connection
' in Finally. Values bind to positional ? markers in the order they are added, so that order must
' follow the SQL text. Read methods log failures through AppSettings.SaveTextToFile and return
' Nothing, while write methods run one statement in a transaction and return True or False.
' InsertTransblklog, GetLockCount and deletetransblcklog share one Transblcklog key: module WM,
' screen 'S' plus the trimmed module text, and the serial number.
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports FentaVo.Sysatro.CAS.Core
Imports System.IO
Imports System.Web.UI
Imports System.Web


Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Functions"

    ''' <summary>
    ''' Returns the active payer policies reachable from one TPA, numbered by policy name, or
    ''' Nothing on any error. The query shape depends on two flags that must both be "Y".
    ''' </summary>
    Public Function GetNetworkDetails(ByVal Tpacode As String) As DataTable
        Dim appset As New AppSettings
        Dim oDt As DataTable
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        oDt = New DataTable
        Dim sIpSql As String = ""
        Dim sMulti As String = ""
        Dim scondn As String = ""
        Dim sHoCode As String = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' A missing "Multi" app setting is treated as "N", which forces the non-multi query
            ' whatever GetMultihosp returns.
            Dim sNmulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")

            If IsNothing(sNmulti) Then
                sNmulti = "N"
            End If
            sMulti = GetMultihosp()
            ' HoCode is read from the session only when both flags are on. If that session key is
            ' absent, ToString throws, the catch logs it and the caller gets Nothing.
            If sMulti = "Y" And sNmulti = "Y" Then
                sHoCode = System.Web.HttpContext.Current.Session("HoCode").ToString().Trim
                scondn = " AND Policymaster.MH_Code=? "
            Else
                scondn = ""
            End If
            If sNmulti = "Y" And sMulti = "Y" Then
                ' PARTITION BY 1 puts all rows in one partition, so LblSlno runs 1, 2, 3 and so on
                ' over the whole result. IN_Code and Inc_desc are returned blank so both branches
                ' expose the same column names.
                sIpSql = "SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY INITCAP (Poc_name))" & _
         "           LblSlno," & _
         "           (policymaster.po_Code) po_Code," & _
         "           INITCAP (Poc_name) poc_name,(policymaster.poc_payerid)poc_payerid,'' IN_Code,'' Inc_desc" & _
         "     FROM policymaster, Tpamaster" & _
         "     WHERE policymaster.Tp_code = Tpamaster.Tp_code" & _
         "           AND Tpamaster.Tp_Code = ? AND nvl(Poc_Status,'N')='Y' "
                ' OleDb matches parameters by position, not by name: Tp_Code is added first
                ' because its ? comes before the MH_Code one. A Nothing TPA code is sent as an
                ' empty string.
                oOleDbCommand.Parameters.AddWithValue("Tp_Code", If(Tpacode, ""))
                sIpSql = sIpSql & scondn
                ' scondn is always non-empty in this branch, so this second parameter always has
                ' its own ? marker.
                oOleDbCommand.Parameters.AddWithValue("MH_Code", sHoCode)
                sIpSql = sIpSql & " ORDER BY  INITCAP (Poc_name)"
            Else
                ' Only insurers linked to the TPA through tpadetl and marked active are used, and
                ' only active policies are kept. Nvl makes a null status count as inactive.
                sIpSql = " SELECT ROW_NUMBER () OVER (PARTITION BY 1 ORDER BY INITCAP (Poc_name))" _
                 & "           LblSlno," _
                 & "           (policymaster.po_Code) po_Code," _
                 & "           (insurancemaster.in_code) in_code," _
                 & "           INITCAP (Inc_desc) inc_desc," _
                 & "           INITCAP (Poc_name) poc_name,(policymaster.poc_payerid)poc_payerid" _
                 & "     FROM policymaster, insurancemaster" _
                 & "     WHERE policymaster.in_code = insurancemaster.in_code" _
                 & "           AND policymaster.in_code IN" _
                 & "           (SELECT insurancemaster.in_code" _
                 & "     FROM insurancemaster, tpadetl" _
                 & "     WHERE Insurancemaster.In_Code = Tpadetl.In_Code" _
                 & "           AND nvl(Inc_Status,'N') = 'Y'" _
                 & "           AND Tp_Code = ?) AND nvl(Poc_Status,'N')='Y' ORDER BY INITCAP (Inc_desc), INITCAP (Poc_name)"
                oOleDbCommand.Parameters.AddWithValue("Tp_Code", If(Tpacode, ""))
            End If
            oOleDbCommand.CommandText = sIpSql
            ' Load reads every row before the reader is closed, so oDt is complete when the
            ' connection is closed below.
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDt.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists active TPAs by code and display name, sorted by name. It returns Nothing on error.
    ''' </summary>
    Public Function FillTPA() As DataTable
        Dim appset As New AppSettings
        Dim oDt As DataTable
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        oDt = New DataTable
        Dim sSql As String = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' Nvl(Tpa_Status,'N') drops rows whose status is null as well as those not set to 'Y'.
            sSql = "Select Tp_Code,Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Nvl(Tpa_Status,'N') = 'Y' Order By Initcap(Tpa_Name)"

            oOleDbCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDt.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    Public Function FillInsurance() As DataTable
        Dim appset As New AppSettings
        Dim oDt As DataTable
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        oDt = New DataTable
        Dim sSql As String = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' A null Inc_Billmode is read as 'I', so insurers with no bill mode are included. A
            ' null Inc_Status is read as 'N', so those insurers are excluded.
            sSql = "Select In_Code,Initcap(Inc_Desc) Inc_Desc From Insurancemaster Where Nvl(Inc_Billmode,'I') In ('I','B') And Nvl(Inc_Status,'N') = 'Y' Order By Initcap(Inc_Desc)"

            oOleDbCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDt.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns every policy of one insurer with a running serial, shaped like the multi-hospital
    ''' rows of GetNetworkDetails.
    ''' </summary>
    Public Function GetInsuranceNetwork(ByVal InsCode As String) As DataTable
        Dim appset As New AppSettings
        Dim oDt As DataTable
        Dim oOleDbCommand As OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        oOleDbCommand = New OleDbCommand
        oDt = New DataTable
        Dim sSql As String = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' Unlike GetNetworkDetails there is no Poc_Status filter, so inactive policies are
            ' listed too. The blank In_Code column keeps the column set aligned with the other
            ' network queries.
            sSql = "Select Row_Number() Over (Partition By 1 Order By Initcap(Poc_Name)) Lblslno, " & _
                   "Po_Code,Initcap(Poc_Name) Poc_Name,Poc_Payerid,''In_Code " & _
                   "From Policymaster Where In_Code = ? Order By Initcap(Poc_Name)"
            oOleDbCommand.Parameters.AddWithValue("In_Code", If(InsCode, ""))

            oOleDbCommand.CommandText = sSql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDt.Load(oReader)
            End Using

            oOleDbConnection.Close()
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Builds a key string by joining the hospital code and sender id in SQL. It returns Nothing
    ''' when no row matches or on error.
    ''' </summary>
    Public Function GetLicenceval(ByVal hospmulti As String, Optional ByVal MHcode As String = "") As String
        Dim appset As New AppSettings
        Dim ssql As String = ""
        Dim oOleDbCommand As OleDbCommand = New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ' Only an exact "N" reads the hospital table. Any other value, including "n" or an
            ' empty string, queries multihospital for MHcode.
            If hospmulti = "N" Then
                ' There is no WHERE clause, so ExecuteScalar returns the first column of whichever
                ' row the database returns first.
                ssql = "select  HO_CODE||HOC_SENDERID   from  hospital   "
            Else
                ssql = "select  MH_Code||HOC_SENDERID   from  multihospital where MH_Code=?  "
                oOleDbCommand.Parameters.AddWithValue("MH_Code", If(MHcode, ""))
            End If
            oOleDbCommand.CommandText = ssql
            Dim Licensekey As String
            Licensekey = oOleDbCommand.ExecuteScalar()
            Return Licensekey
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the lock rows that InsertTransblklog writes for one record on one screen. The result
    ''' is a one-row table with a LockCount column.
    ''' </summary>
    Public Function GetLockCount(ByVal Slno As String, ByVal Smodule As String) As DataTable

        Dim appset As New AppSettings
        Dim ssql As String
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        ssql = ""
        Dim oDt As New DataTable
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection

            ' COUNT(*) without GROUP BY always yields exactly one row and is never null, so
            ' LockCount is 0 when no lock exists. For example, Smodule " 12 " is matched against
            ' screen 'S12'.
            ssql = "Select Nvl(Count(*),0) LockCount From Transblcklog Where Trc_Pkslno = ? And Trc_Screen = 'S'||? And Trc_Module = 'WM'"
            oOleDbCommand.Parameters.AddWithValue("Trc_Pkslno", If(Slno, ""))
            ' A Nothing Smodule makes Trim throw, and the method then returns Nothing instead of a
            ' table.
            oOleDbCommand.Parameters.AddWithValue("Trc_Screen", Smodule.Trim)

            oOleDbCommand.CommandText = ssql
            Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                oDt.Load(oReader)
            End Using
            Return oDt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the claim-split flag from the hospital table, giving 'N' when the column is null. If
    ''' the table has several rows, only the first one returned is used.
    ''' </summary>
    Public Function GetCheckforSplit() As String

        Dim appset As New AppSettings
        Dim ssql As String
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        ssql = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            ssql = "Select Nvl(Hoc_Claimsplit,'N') Hoc_Claimsplit From Hospital"
            oOleDbCommand.CommandText = ssql
            Dim hospsplit As String
            hospsplit = oOleDbCommand.ExecuteScalar()
            Return hospsplit
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Builds the web path of a submission's stored document from the hospital image path, the
    ''' folder name and the saved file name. It returns an empty string when the submission number
    ''' or image path is empty.
    ''' </summary>
    Public Function Getfilename(ByVal sSubno As String) As String
        Dim appset As New AppSettings
        Dim ssql As String
        Dim oOleDbCommand As New OleDbCommand
        Dim oOleDbConnection As New OleDbConnection
        Dim sFileName As String
        ' This folder name sits between the image path and the file name in the returned path.
        Dim sEReqFldName As String = "EclaimSubDocs"
        Dim spath As String = ""
        Dim sMULTI As String = ""
        ssql = ""
        Dim oDt As New DataTable
        Dim scondn As String = ""
        Dim sHoCode As String = ""
        Try
            oOleDbConnection.ConnectionString = appset.GetConnectionString()
            oOleDbConnection.Open()
            oOleDbCommand.Connection = oOleDbConnection
            sMULTI = GetMultihosp()
            ' Multi-hospital mode limits the lookup to the session's hospital code; a missing
            ' HoCode session key ends in the catch and returns Nothing.
            If sMULTI = "Y" Then
                sHoCode = System.Web.HttpContext.Current.Session("HoCode").ToString().Trim
                scondn = " And Ins_eclaimsub.MH_CODE=?"
            Else
                scondn = ""
            End If

            ' VB string equality treats Nothing as "", so a Nothing submission number also skips
            ' the lookups and returns "".
            If Not sSubno = "" Then
                ' This scalar query runs before any parameter is added to the shared command.
                ' Adding the parameters earlier would send unused values with it.
                ssql = "select HOC_WEB_IMAGEPATH from hospital"
                oOleDbCommand.CommandText = ssql

                Dim sWebImagePath As String = oOleDbCommand.ExecuteScalar()


                ssql = "select INC_FILENAME  from Ins_eclaimsub where INN_SUBNO=?" & scondn
                ' INN_SUBNO is added before MH_CODE to match the order of the ? markers in ssql.
                oOleDbCommand.Parameters.AddWithValue("INN_SUBNO", sSubno)
                If scondn <> "" Then
                    oOleDbCommand.Parameters.AddWithValue("MH_CODE", sHoCode)
                End If

                oOleDbCommand.CommandText = ssql
                Using oReader As OleDbDataReader = oOleDbCommand.ExecuteReader
                    oDt.Load(oReader)
                End Using

                ' When no submission row exists the file name is empty, so the path ends in
                ' "/EclaimSubDocs/".
                If oDt.Rows.Count > 0 Then
                    sFileName = IIf(IsDBNull(oDt.Rows(0).Item("INC_FILENAME")), "", oDt.Rows(0).Item("INC_FILENAME"))
                Else
                    sFileName = ""
                End If

                If Not sWebImagePath Is Nothing Then
                    If Not sWebImagePath = "" Then
                        ' For example, image path "D:/Img" and file name " a.pdf " give
                        ' "D:/Img/EclaimSubDocs/a.pdf".
                        spath = sWebImagePath & "/" & sEReqFldName & "/" & sFileName.Trim

                    End If
                End If

            End If

            Return spath
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region

#Region "Transactions"

    ''' <summary>
    ''' Writes one lock row for a record on a screen, stamped with the user and time. It returns
    ''' True after commit, or False after logging and rolling back.
    ''' </summary>
    Public Function InsertTransblklog(ByVal smodule As String, ByVal Slno As String, ByVal UserID As String, ByVal Insdate As DateTime) As Boolean
        Dim appset As New AppSettings
        Dim oOleDbTran As OleDbTransaction
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        ' The connection and transaction are opened before Try. A failure there goes to the caller
        ' as an exception and never returns False.
        oOleDbConnection.ConnectionString = appset.GetConnectionString()
        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection
        oOleDbTran = oOleDbConnection.BeginTransaction
        oOleDbCommand.Transaction = oOleDbTran

        Try
            ' The screen value is stored as 'S' plus the module text, the same form GetLockCount
            ' and deletetransblcklog compare against.
            sSql = "Insert Into Transblcklog (Trc_Module,Trc_Screen,Trc_Pkslno,Trc_Eduscode,Trd_Date) " _
                 & "Values('WM','S'||?,?,?, " _
                 & "To_Date(?,'dd/MM/yyyy hh:mi:ss AM'))"
            ' The trimmed value is stored. deletetransblcklog trims the screen code the same way,
            ' so the delete finds this row.
            oOleDbCommand.Parameters.AddWithValue("Trc_Screen", smodule.Trim)
            oOleDbCommand.Parameters.AddWithValue("Trc_Pkslno", If(Slno, ""))
            oOleDbCommand.Parameters.AddWithValue("Trc_Eduscode", If(UserID, ""))
            ' The invariant culture gives "/" separators and AM or PM for "tt", which the Oracle
            ' mask parses.
            oOleDbCommand.Parameters.AddWithValue("Trd_Date", Insdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture))
            oOleDbCommand.CommandText = sSql
            ' Only one statement runs, so the transaction commits or rolls back that single
            ' insert.
            oOleDbCommand.ExecuteNonQuery()
            sSql = ""
            oOleDbTran.Commit()
            oOleDbConnection.Close()

            Return True
        Catch Exp As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            oOleDbTran.Rollback()
            Return False
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Removes every lock row for the record and screen under module WM. It returns True even when
    ''' no row matched.
    ''' </summary>
    Public Function deletetransblcklog(ByVal smodule As String, ByVal Slno As String) As Boolean
        Dim appset As New AppSettings
        Dim oOleDbTran As OleDbTransaction
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim sSql As String = ""
        oOleDbConnection.ConnectionString = appset.GetConnectionString()
        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection
        oOleDbTran = oOleDbConnection.BeginTransaction
        oOleDbCommand.Transaction = oOleDbTran

        Try
            sSql = "Delete From Transblcklog Where Trc_Module = 'WM' " _
                 & "And Trc_Screen = 'S'||? And Trc_Pkslno = ?"
            ' Unlike the insert, a Nothing module is turned into "" before Trim, so it deletes
            ' rows whose screen is just 'S'.
            oOleDbCommand.Parameters.AddWithValue("Trc_Screen", If(smodule, "").Trim)
            oOleDbCommand.Parameters.AddWithValue("Trc_Pkslno", If(Slno, ""))
            oOleDbCommand.CommandText = sSql
            oOleDbCommand.ExecuteNonQuery()
            sSql = ""
            oOleDbTran.Commit()
            oOleDbConnection.Close()

            Return True
        Catch Exp As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            oOleDbTran.Rollback()
            Return False
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Stores the document file name on a submission row and returns True after commit, or False
    ''' after logging and rolling back.
    ''' </summary>
    Public Function savefilename(ByVal sFilename As String, ByVal sSubno As String) As Boolean
        Dim appset As New AppSettings
        Dim oOleDbTran As OleDbTransaction
        Dim oOleDbConnection As New OleDbConnection
        Dim oOleDbCommand As New OleDbCommand
        Dim ssql As String = ""
        Dim sMULTI As String
        Dim scondn As String = ""
        Dim sHoCode As String = ""
        sMULTI = ""
        oOleDbConnection.ConnectionString = appset.GetConnectionString()
        oOleDbConnection.Open()
        oOleDbCommand.Connection = oOleDbConnection
        oOleDbTran = oOleDbConnection.BeginTransaction
        oOleDbCommand.Transaction = oOleDbTran
        Try
            sMULTI = GetMultihosp()
            ' In multi-hospital mode the update is limited to the session's hospital code, so rows
            ' of other hospitals with the same submission number are left alone.
            If sMULTI = "Y" Then
                sHoCode = System.Web.HttpContext.Current.Session("HoCode").ToString().Trim
                scondn = " And Ins_eclaimsub.MH_CODE=?"
            Else
                scondn = ""
            End If
            ssql = "Update Ins_eclaimsub set INC_FILENAME=? where INN_SUBNO=?" & scondn
            ' The parameters are added in the order of the ? markers: file name, then submission
            ' number, then the optional hospital code.
            oOleDbCommand.Parameters.AddWithValue("INC_FILENAME", If(sFilename, ""))
            oOleDbCommand.Parameters.AddWithValue("INN_SUBNO", If(sSubno, ""))
            If scondn <> "" Then
                oOleDbCommand.Parameters.AddWithValue("MH_CODE", sHoCode)
            End If
            oOleDbCommand.CommandText = ssql
            ' The affected-row count is ignored, so a submission number that matches nothing still
            ' commits and returns True.
            oOleDbCommand.ExecuteNonQuery()
            ssql = ""
            oOleDbTran.Commit()
            oOleDbConnection.Close()
            Return True
        Catch Exp As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exp.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            oOleDbTran.Rollback()
            Return False
        Finally
            oOleDbCommand.Dispose()
            oOleDbConnection.Dispose()
        End Try
    End Function
#End Region
End Class
