' Reads user permission flags and insurer lists from an OLE DB database for use by a web page
' class. Each function opens its own connection from the AppSettings connection string, binds
' positional parameters, loads a reader into a DataTable and returns it. On any exception it logs
' the failure through SaveTextToFile and returns Nothing, so callers must check for Nothing as
' well as for an empty table. The Finally blocks dispose the command and connection, and no state
' is shared between calls.
Imports System.Web.HttpContext
Imports Microsoft.VisualBasic
Imports System
Imports System.Data.OleDb
Imports System.Linq
Imports System.Web
Imports System.Web.UI
Imports System.Web.UI.WebControls

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

#Region "Get User Rights"
    Public Function GetUserRights(ByVal sModule As String, ByVal Submenu As String, ByVal Groupkey As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim oDbConnection As New OleDbConnection
        Dim oDbCommand As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSql As String = ""
        Dim objException As Exception

        Try

            oDbConnection.ConnectionString = objAppSettings.GetConnectionString()
            oDbConnection.Open()
            oDbCommand.Connection = oDbConnection

            ' Nvl turns missing flags into 0, so a matching row never carries null rights. When no
            ' row matches, the result is an empty table, not Nothing. Trim lets a stored submenu
            ' id with padding still match.
            sSql = "Select Nvl(Nadd,0) Nadd,Nvl(Nedit,0) Nedit, Nvl(Ndelete,0) Ndelete, Nvl(Npdf,0) Npdf From Webrights Where Cmodule = ? And Trim(Nsubmenu_id) = ? And Grp_key = ?"
            oDbCommand.CommandText = sSql
            ' OLE DB binds "?" by position, so these three calls must stay in placeholder order. A
            ' Nothing argument is sent as an empty string, not as a null.
            oDbCommand.Parameters.AddWithValue("?", If(sModule, String.Empty))
            oDbCommand.Parameters.AddWithValue("?", If(Submenu, String.Empty))
            oDbCommand.Parameters.AddWithValue("?", If(Groupkey, String.Empty))
            Using othedre As OleDbDataReader = oDbCommand.ExecuteReader()
                oDataTable.Load(othedre)

            End Using

            oDbConnection.Close()
            Return oDataTable
        Catch ex As Exception
            objException = ex
            ' The log line joins the class name, method name, exception message and the request's
            ' raw URL.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & objException.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, objException, "", "")
            Return Nothing
        Finally
            oDbCommand.Dispose()
            oDbConnection.Dispose()
        End Try

    End Function
#End Region

#Region "Getting Specific insurencedetails"
    Public Function GetInsurancedetails(ByVal Tpacode As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim ODbconnection As New OleDbConnection
        Dim ODbcommand As New OleDbCommand
        Dim ODatatable As New DataTable
        Dim ssql As String = ""
        Try

            ODbconnection.ConnectionString = objAppSettings.GetConnectionString()
            ODbconnection.Open()
            ODbcommand.Connection = ODbconnection

            ' row_number over a constant partition numbers every row from 1 to n in order of the
            ' capitalised name. For example, beta, alpha and gamma come out as 1 Alpha, 2 Beta, 3
            ' Gamma. Only active ('Y') insurers linked to the given TPA code through Tpadetl are
            ' returned.
            ssql = "Select row_number () over (partition by 1 Order By Initcap(Inc_Desc))LblSlno,(Insurancemaster.In_Code)In_Code,Initcap(Inc_Desc) Inc_Desc, (insurancemaster.inc_Payerid)inc_payerid From Insurancemaster,Tpadetl Where Insurancemaster.In_Code = Tpadetl.In_Code And Inc_Status = 'Y' And Tp_Code = ?"
            ODbcommand.CommandText = ssql
            ' A Nothing TPA code is sent as an empty string.
            ODbcommand.Parameters.AddWithValue("?", If(Tpacode, String.Empty))
            Using othedre As OleDbDataReader = ODbcommand.ExecuteReader()
                ODatatable.Load(othedre)

            End Using

            ODbconnection.Close()
            Return ODatatable
        Catch ex As Exception
            Dim Exception As Exception = ex
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Exception.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exception, "", "")
            Return Nothing
        Finally
            ODbcommand.Dispose()
            ODbconnection.Dispose()
        End Try
    End Function
#End Region


End Class
