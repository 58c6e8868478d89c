' Reads insurance data: the highest resubmission number on a claim, a user's group key, a
' patient's policy details, and the session's central-hospital flag. Each query method opens its
' own OLE DB connection from AppSettings, binds positional "?" parameters, loads the reader into a
' DataTable and returns it. On any exception the method logs the message and request URL through
' SaveTextToFile and returns Nothing, so callers must test for Nothing. The command and connection
' are disposed in Finally on every path. Several values come from the ASP.NET session, so these
' methods need a live HttpContext.
Option Explicit On
Option Infer Off

Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports Cylaza.Sysatro.CAS.DataLayer
Imports Cylaza.Sysatro.CAS.Facade
Imports System.Linq


Imports System.Data.OracleClient
Partial Public Class InsuranceDAL

#Region "Variables"
    ''' <summary>
    ''' Set by GetPolicyDetails from AppSettings.GetClinicalUser and kept on the instance between
    ''' calls.
    ''' </summary>
    Private sClinicalUser As String = ""
#End Region

    Public Function GetResubmissionCount(Optional ByVal slno As String = "") As DataTable
        Dim sQuery As String = ""
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oAppSettings As New AppSettings
        Dim oDs As New DataTable

        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn
            ' OLE DB binds "?" placeholders by position, not by name, so INS_MAINSLNO must be
            ' added before MH_CODE. MAX always yields one row, with a NULL cell when no claim
            ' status rows match.
            sQuery = sQuery & "SELECT MAX(INN_Number) FROM INS_CLAIMSTATUS WHERE INS_MAINSLNO= ? and mh_code= ? "
            ' A Nothing slno is bound as an empty string, so the query still runs.
            oCmd.Parameters.AddWithValue("INS_MAINSLNO", If(slno, ""))
            ' If the session has no "HoCode" entry, ToString throws, and the Catch returns
            ' Nothing.
            oCmd.Parameters.AddWithValue("MH_CODE", HttpContext.Current.Session("HoCode").ToString.Trim)

            oCmd.CommandText = sQuery
            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)
            End Using
            Return oDs
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    Public Function GetgroupCodeForUser(ByVal UserCode As String, ByVal MhCode As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim oDs As New DataTable
        Dim sSql As String = ""
        Dim sUser As String = ""
        Try
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            oCmd.Connection = oConn

            ' Under Option Infer Off this is an Object, so the "Y" comparison is late-bound. Any
            ' other value takes the USERS branch.
            Dim CentralHospital = HttpContext.Current.Session("CentralHospital")
            If CentralHospital = "Y" Then
                ' For a central hospital the group key is looked up per user and hospital.
                ' Otherwise it is looked up per user only, and MhCode is not bound.
                sSql = "SELECT GRP_KEY FROM USERCLINICS WHERE US_CODE= ? AND MH_CODE= ?"
                oCmd.Parameters.AddWithValue("US_CODE", If(UserCode, ""))
                oCmd.Parameters.AddWithValue("MH_CODE", If(MhCode, ""))
            Else
                sSql = "SELECT GRP_KEY FROM USERS WHERE US_CODE= ?"
                oCmd.Parameters.AddWithValue("US_CODE", If(UserCode, ""))
            End If
            oCmd.CommandText = sSql
            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                oDs.Load(oDr)
            End Using

            oConn.Close()
            Return oDs
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Writes the failing SQL text as a second log entry after the exception message.
            Call oAppSettings.SaveTextToFile(sSql, Nothing, "", "")
            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

    Public Function GetHospitalHOC() As String
        Try
            ' A missing session key yields Nothing, not "Y". Only an exception, such as when there
            ' is no current HttpContext, leads to the "Y" default below.
            Dim sCentralHospital As String = HttpContext.Current.Session("CentralHospital")
            Return sCentralHospital
        Catch ex As Exception
            Return "Y"
        Finally
        End Try
    End Function

    Public Function GetPolicyDetails(Optional ByVal PatientNo As String = "", Optional ByVal InsSlno As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim oConn As New OleDbConnection
        Dim oCmd As New OleDbCommand
        Dim odt As New DataTable
        Dim sSql As String = ""

        Try
            Dim sMu As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(sMu) Then
                sMu = "N"
            End If
            oConn.ConnectionString = oAppSettings.GetConnectionString
            oConn.Open()
            ' Stores the clinical user in the class-level field, so it persists after this call.
            sClinicalUser = oAppSettings.GetClinicalUser
            oCmd.Connection = oConn

            sSql = " SELECT  "
            sSql = sSql & "       PATINSURANCE.INS_POLICYNO,PATINSURANCE.PO_CODE,POLICYMASTER.POC_NAME POLICYNAME"
            ' The join needs both IN_CODE and PO_CODE to match. Patient insurance rows with no
            ' matching policy master row are left out of the result.
            sSql = sSql & "        FROM PATINSURANCE, POLICYMASTER WHERE  PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND PATINSURANCE.PO_CODE   = POLICYMASTER.PO_CODE"
            sSql = sSql & " AND  PATINSURANCE.PT_NO = ? "
            oCmd.Parameters.AddWithValue("PT_NO", If(PatientNo, ""))
            ' In VB, Nothing compares equal to "". So an empty or omitted InsSlno skips this
            ' filter and returns all of the patient's policies.
            If InsSlno <> "" Then
                ' This is appended after the PT_NO placeholder, so its parameter is added second
                ' to keep the positional order.
                sSql = sSql & " AND PATINSURANCE.INS_SLNO = ? "
                oCmd.Parameters.AddWithValue("INS_SLNO", InsSlno)
            End If


            oCmd.CommandText = sSql
            Using oDr As OleDbDataReader = oCmd.ExecuteReader
                odt.Load(oDr)
            End Using

            oConn.Close()
            Return odt

        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            oCmd.Dispose()
            oConn.Dispose()
        End Try
    End Function

End Class
