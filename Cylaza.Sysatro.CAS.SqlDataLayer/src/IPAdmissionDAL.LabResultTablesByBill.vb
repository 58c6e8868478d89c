' Reads rows from ten tables by one BMC_SLNO value and returns each table's key columns as a
' DataTable. Every public function follows the same steps: it opens a fresh OleDb connection from
' AppSettings, binds the caller's value to a single positional parameter, loads the reader into a
' new DataTable, and closes the connection. No state is shared between the functions, so they can
' be called in any order. On any exception a function logs through AppSettings.SaveTextToFile and
' returns Nothing instead of throwing, so callers must tell a failed read (Nothing) from a read
' with no matches (an empty table).
Option Explicit On
Option Strict On

Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class IPAdmissionDAL

    ''' <summary>
    ''' Returns BMC_SLNO, RPC_SLNO and old_bmcslno from reportdef for the rows whose BMC_SLNO
    ''' matches BmcSlNo. For example, "1001" yields one row per matching reportdef row, each with
    ''' BMC_SLNO and old_bmcslno both equal to "1001". Returns an empty table when nothing matches
    ''' and Nothing when any step throws.
    ''' </summary>
    Public Function GetreportdefData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            ' The connection string must be set before Open. It is read from a fresh AppSettings
            ' instance on every call, so each function uses its own connection.
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            ' The command has to be bound to the open connection before ExecuteReader, or the
            ' reader cannot run.
            cmdToExecute.Connection = OleDbConnection



            ' The alias copies bmc_slno into a second column named old_bmcslno, so each loaded row
            ' holds the same value twice. The single placeholder takes one bound value, so IN (?)
            ' matches exactly that value, and a string such as "1,2" is compared as one whole
            ' text.
            SqlStmt = " SELECT BMC_SLNO , RPC_SLNO   ,  bmc_slno old_bmcslno " & _
                      "FROM reportdef " & _
                      "WHERE BMC_SLNO in (?) "
            ' OleDb binds parameters by position, not by name. The "?" name is therefore only a
            ' label, and this parameter fills the one placeholder in the statement.
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            ' Load reads every row and builds the columns from the reader's schema. Using disposes
            ' the reader before the connection is closed below.
            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            ' Close is reached only on success. The Finally block still disposes the connection
            ' when an exception skips this line.
            OleDbConnection.Close()

            Return objData
            
        Catch ex As Exception


            ' The log text includes the class name, the method name, the exception message and the
            ' raw URL of the current request. Reading HttpContext.Current.Request means this
            ' handler expects to run inside a web request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing rather than an empty table is how callers learn that the query
            ' failed.
            Return Nothing
        Finally
            ' Finally runs after both the Return in Try and the one in Catch. The command and
            ' connection are released on every path out of the function.
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns BMC_SLNO, smn_SLNO and old_bmcslno from semenanalysis for the rows matching BmcSlNo.
    ''' It uses the same connection, binding, logging and Nothing-on-failure pattern as
    ''' GetreportdefData.
    ''' </summary>
    Public Function GetsemenanalysisData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            ' The leading space on the FROM fragment keeps the concatenated statement valid. Each
            ' joined piece needs a space on one side of the join.
            SqlStmt = " SELECT BMC_SLNO , smn_SLNO  ,  bmc_slno old_bmcslno " & _
                      " FROM semenanalysis " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt


            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bmc_slno, pd_code, tg_pdcode and old_bmcslno from send_testresult for the rows
    ''' matching BmcSlNo. This is the only query here that returns two columns besides the bill
    ''' columns. A failure is logged and yields Nothing.
    ''' </summary>
    Public Function GetsendtestresultData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            ' The result has four columns, so a caller that indexes columns by position must allow
            ' for pd_code and tg_pdcode sitting at positions one and two.
            SqlStmt = " SELECT bmc_slno , pd_code,tg_pdcode ,  bmc_slno old_bmcslno " & _
                      " FROM send_testresult " & _
                      "WHERE BMC_SLNO IN (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)
           

            cmdToExecute.CommandText = SqlStmt


             Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bmc_slno, DCC_SLNO and old_bmcslno from DCRESULT for the rows matching BmcSlNo. It
    ''' returns an empty table when nothing matches and Nothing on any exception.
    ''' </summary>
    Public Function GetDCRESULTData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            SqlStmt = " SELECT bmc_slno , DCC_SLNO ,  bmc_slno old_bmcslno " & _
                      " FROM DCRESULT " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bmc_slno, ln_key and old_bmcslno from labresultinterface for the rows matching
    ''' BmcSlNo. It uses the same open, bind, load and close sequence as the other functions, and
    ''' Nothing signals failure.
    ''' </summary>
    Public Function GetlabresultinterfaceData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            SqlStmt = " SELECT bmc_slno , ln_key ,  bmc_slno old_bmcslno " & _
                      " FROM labresultinterface " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns SMC_SLNO, SMC_TSCPDCODE, BMC_SLNO and old_bmcslno from samplecollection for the rows
    ''' matching BmcSlNo. Unlike most queries here, the bill column comes third rather than first.
    ''' </summary>
    Public Function GetsamplecollectionData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            ' The column list is identical to the one in GetSAMPLECOLLECTIONLOGData. Tables loaded
            ' from samplecollection and SAMPLECOLLECTIONLOG therefore share the same schema and
            ' can be compared or merged column by column.
            SqlStmt = " SELECT SMC_SLNO, SMC_TSCPDCODE, BMC_SLNO  ,  bmc_slno old_bmcslno " & _
                      "FROM samplecollection " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the same four columns as GetsamplecollectionData, but from SAMPLECOLLECTIONLOG, for
    ''' the rows matching BmcSlNo. Failures are logged and yield Nothing.
    ''' </summary>
    Public Function GetSAMPLECOLLECTIONLOGData(ByVal BmcSlNo As String) As DataTable
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        ' AppSettings is constructed after the other locals but still before Try. It is therefore
        ' available both to build the connection and to write the log in Catch.
        Dim objAppSettings As New AppSettings
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            SqlStmt = " SELECT SMC_SLNO, SMC_TSCPDCODE, BMC_SLNO ,  bmc_slno old_bmcslno  " & _
                      " FROM SAMPLECOLLECTIONLOG " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns bmc_slno, SCAN_NO and old_bmcslno from SCANRESULT for the rows matching BmcSlNo. It
    ''' returns an empty table when no rows match and Nothing when any step throws.
    ''' </summary>
    Public Function GetSCANRESULTData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            SqlStmt = " SELECT bmc_slno , SCAN_NO  ,  bmc_slno old_bmcslno " & _
                      " FROM SCANRESULT " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bmc_slno, SRC_SLNO and old_bmcslno from STOOLR for the rows matching BmcSlNo. It
    ''' follows the same connection, parameter and error-handling steps as the other functions.
    ''' </summary>
    Public Function GetSTOOLRData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            ' This first fragment ends without a trailing space, so the next fragment's leading
            ' space is what separates old_bmcslno from FROM.
            SqlStmt = " SELECT bmc_slno , SRC_SLNO  ,  bmc_slno old_bmcslno" & _
                      " FROM STOOLR " & _
                      " WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bmc_slno, urc_slno and old_bmcslno from URINEMICRO for the rows matching BmcSlNo. An
    ''' empty table means no matching rows, and Nothing means the read or the connection failed.
    ''' </summary>
    Public Function GetURINEMICROData(ByVal BmcSlNo As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim cmdToExecute As OleDbCommand = New OleDbCommand
        Dim OleDbConnection As OleDbConnection = New OleDbConnection
        Dim SqlStmt As String = ""
        Dim objData As Datatable = New DataTable
        Try
            OleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            OleDbConnection.Open()
            cmdToExecute.Connection = OleDbConnection

            SqlStmt = " SELECT bmc_slno , urc_slno ,  bmc_slno old_bmcslno " & _
                      " FROM URINEMICRO " & _
                      "WHERE BMC_SLNO in (?) "
            cmdToExecute.Parameters.AddWithValue("?", BmcSlNo)

            cmdToExecute.CommandText = SqlStmt

            Using drData As OleDbDataReader = cmdToExecute.ExecuteReader()
                objData.Load(drData)
            End Using

            ' The connection is closed only after Using has disposed the reader. Closing it first
            ' would cut off the reader while Load was still in use.
            OleDbConnection.Close()
            Return objData

        Catch ex As Exception


            ' The message is built the same way as in every other function here. Only the method
            ' name taken from reflection changes, and that name is what identifies which table's
            ' read failed in the log.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdToExecute.Dispose()
            OleDbConnection.Dispose()
        End Try
    End Function

End Class
