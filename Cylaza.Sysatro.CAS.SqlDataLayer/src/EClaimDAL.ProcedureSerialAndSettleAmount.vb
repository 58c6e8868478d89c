' Reads two things from the claim tables: the next Rpn_Sl for a given Rcc_Slno, and the actual and
' settled amounts from ECLAIMDENIALMAST. Each method builds its own AppSettings and opens a fresh
' OleDb connection from its connection string. It then runs one query with positional "?"
' parameters, loads the reader into a DataTable and closes the connection. The methods share no
' state with each other or between calls. On any exception a method logs its name, the message and
' the current request URL through SaveTextToFile and returns Nothing. Its Finally block disposes
' the command and connection in every case.
#Region "Imports"
Imports System.Web
Imports System.Data.SqlClient
Imports System.Reflection
Imports System.Web.UI
Imports System
Imports System.Web.UI.Page

Imports System.IO
Imports System.Web.UI.WebControls
Imports System.Data
Imports System.Data.OleDb
Imports System.Data.OracleClient

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.FrontOffice
Imports Cylaza.Sysatro.FrontOffice.DataSettings.Provider.SqlServer.Framework.Constants
#End Region
Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Get methods"


    ''' <summary>
    ''' The next serial comes from one aggregate row. If Rcc_Slno "R1" has Rpn_Sl values 1, 2 and 5,
    ''' Max is 5 and the result is "6". With no rows, Max is null, Nvl turns it into 0 and the
    ''' result is "1".
    ''' </summary>
    Public Function GetRpnSl(ByVal rccslno As String) As String
        Dim objAppsettings As AppSettings = New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim dt As DataTable
        objOleDbCommand = New OleDbCommand

        dt = New DataTable
        Dim strsql As String = ""
        Dim strrpnSl As String
        strrpnSl = ""


        Dim Check_Multihosp As String

        Check_Multihosp = GetMultihosp()

        Try
            objOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection


            strsql = "Select Nvl(Max(Rpn_Sl),0)+1 Rpn_Sl From Recpcollectionprocdetls Where Rcc_Slno = ? "

            objOleDbCommand.CommandText = strsql
            objOleDbCommand.Parameters.AddWithValue("?", rccslno)

            ' An aggregate query without GROUP BY returns exactly one row, so Rows(0) below exists
            ' whenever the query succeeds.
            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using


            objOleDbConnection.Close()

            If IsNothing(dt) Then
                strrpnSl = 1
            Else
                strrpnSl = dt.Rows(0).Item(0).ToString
            End If

            Return strrpnSl

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' On failure callers get Nothing, not an empty string, and must check for it before
            ' using the serial.
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Returns the ACTUAL_AMOUNT and SETTLED_AMOUNT columns of the matching ECLAIMDENIALMAST rows.
    ''' No match gives an empty table, and an error gives Nothing.
    ''' </summary>
    Public Function GetActualsettleamt(ByVal strpaydate As String, ByVal BillNo As String, ByVal rmno As String) As DataTable
        Dim objAppsettings As AppSettings = New AppSettings
        Dim objOleDbCommand As OleDbCommand
        Dim objOleDbConnection As New OleDbConnection
        Dim dt As DataTable
        objOleDbCommand = New OleDbCommand

        dt = New DataTable
        Dim strsql As String = ""

        Dim Check_Multihosp As String

        Check_Multihosp = ""
        Try
            objOleDbConnection.ConnectionString = objAppsettings.GetConnectionString
            objOleDbConnection.Open()
            objOleDbCommand.Connection = objOleDbConnection

            strsql = "Select ACTUAL_AMOUNT,SETTLED_AMOUNT " & _
                     " From ECLAIMDENIALMAST Where PAYDATE = " & strpaydate & "  " & _
                     "AND BILLNO = ? AND REM_NO=?"
            objOleDbCommand.CommandText = strsql
            ' The pay date is SQL text (a To_Date(...) or NULL) put into the query as it comes,
            ' as the updates of SavePayment use it. These must be added in the same order as
            ' BILLNO and REM_NO appear in the query.
            objOleDbCommand.Parameters.AddWithValue("?", BillNo)
            objOleDbCommand.Parameters.AddWithValue("?", rmno)

            Using dr As OleDbDataReader = objOleDbCommand.ExecuteReader
                dt.Load(dr)
            End Using


            ' Closing here frees the connection before returning, and the Finally block still
            ' disposes the command and connection after the Return.
            objOleDbConnection.Close()

            Return dt

        Catch ex As Exception
            objAppsettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objOleDbCommand.Dispose()
            objOleDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
