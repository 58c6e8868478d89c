' Records and reads the attachment filename stored on a bill, saves coding changes for an
' inpatient claim, and reads claim submission dates, each method opening its own OleDb connection
' from AppSettings. The attachment methods map a bill type code (OPC, OPR, BIL, PBL, IPC) to one
' master table and its slno key column, and a non-empty topup value switches to that table's
' top-up filename column. Every query uses positional ? markers, so values are added in the same
' order as the markers, and the optional hospital filter on the session hoCode is always appended
' and bound last. Failures inside each Try are logged through SaveTextToFile and reported as 0,
' Nothing or False.
Imports System.Web.UI
Imports System.IO
Imports System.Data
Imports System.Web.UI.WebControls
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.SqlClient
Imports System.Configuration
Imports System.Net.Mail
Imports System.Web
Imports System.Enum
Imports System.Data.OleDb
Imports System.Security.Cryptography
Imports System.Math
Imports System.Reflection
Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Writes filename into the plain or top-up filename column of the bill row whose slno equals
    ''' bilno. For example, biltype "BIL" with topup "" builds "update billmast set BMC_FILENAME=?
    ''' where BMC_slno=?", binding filename first and bilno second.
    ''' </summary>
    Public Function SaveAttachment(ByVal filename As String, ByVal bilno As String, ByVal topup As String, ByVal biltype As String) As Integer
        Dim oAppSettings As New AppSettings
        Dim oSqlCommand As OleDbCommand
        Dim Oconn As New OleDbConnection
        oSqlCommand = New OleDbCommand

        Dim Hosp As String = GetMultihosp()
        Dim Query As String = ""
        Oconn.ConnectionString = oAppSettings.GetConnectionString()
        Oconn.Open()
        oSqlCommand.Connection = Oconn
        Try
            If biltype = "OPC" Then
                ' Only an empty topup selects the plain column; any other text, even a single
                ' space, selects the top-up column.
                If topup = "" Then
                    Query = "update opbillmast set OPC_FILENAME=? where opc_slno=? "
                Else
                    Query = "update opbillmast set OPC_TPUPFILENAME =? where opc_slno=? "
                End If
            ElseIf biltype = "OPR" Then
                If topup = "" Then
                    Query = "update RECEIPTMAST  set RPC_FILENAME =? where rpc_slno=? "
                Else
                    Query = "update RECEIPTMAST set RPC_TPUPFILENAME  =? where rpc_slno=? "
                End If
            ElseIf biltype = "BIL" Then
                If topup = "" Then
                    Query = "update billmast set BMC_FILENAME  =? where BMC_slno=? "
                Else
                    Query = "update billmast set BMC_TPUPFILENAME   =? where BMC_slno=? "
                End If

            ElseIf biltype = "PBL" Then
                If topup = "" Then
                    Query = "update pbillmast set BMC_FILENAME =? where BMC_slno=? "
                Else
                    Query = "update pbillmast set BMC_TPUPFILENAME  =? where BMC_slno=? "
                End If

            ElseIf biltype = "IPC" Then


                If topup = "" Then
                    Query = "update Disbillmast set DMC_FILENAME   =? where DMC_slno=? "
                Else
                    Query = "update Disbillmast set DMC_TPUPFILENAME    =? where DMC_slno=? "
                End If
            End If
            ' An unrecognised biltype leaves Query empty, so no values are bound and the later
            ' execute throws, which ends in the Catch and a return of 0. Null arguments are bound
            ' as empty strings.
            If Query <> "" Then
                oSqlCommand.Parameters.AddWithValue("?", If(filename, ""))
                oSqlCommand.Parameters.AddWithValue("?", If(bilno, ""))
            End If
            ' The hospital condition is appended after the WHERE clause so that its marker is the
            ' third one, matching the third parameter added here.
            If Hosp = "Y" Then
                Query = Query + " AND mh_code=?"
                oSqlCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            oSqlCommand.CommandText = Query
            oSqlCommand.ExecuteNonQuery()
            Oconn.Close()
            ' The count of affected rows is not checked, so 1 is returned even when no row has
            ' that bill number.
            Return 1
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            oSqlCommand.Dispose()
            Oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the plain or top-up filename for one bill, using the same biltype-to-table mapping and
    ''' topup rule as SaveAttachment. The result has one column and holds no rows when nothing
    ''' matches.
    ''' </summary>
    Public Function GetAttachment(ByVal bilno As String, ByVal topup As String, ByVal biltype As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim oSqlCommand As OleDbCommand
        Dim Oconn As New OleDbConnection
        oSqlCommand = New OleDbCommand
        Dim dt As New DataTable

        Dim Hosp As String = GetMultihosp()
        Dim Query As String = ""
        Oconn.ConnectionString = oAppSettings.GetConnectionString()
        Oconn.Open()
        oSqlCommand.Connection = Oconn
        Try
            If biltype = "OPC" Then
                If topup = "" Then
                    Query = "select OPC_FILENAME from  opbillmast  where opc_slno=? "
                Else
                    Query = "select OPC_TPUPFILENAME from  opbillmast  where opc_slno=? "
                End If
            ElseIf biltype = "OPR" Then
                If topup = "" Then
                    Query = "select RPC_FILENAME from  RECEIPTMAST  where rpc_slno=? "
                Else
                    Query = "select RPC_TPUPFILENAME from  RECEIPTMAST  where rpc_slno=? "
                End If
            ElseIf biltype = "BIL" Then
                If topup = "" Then
                    Query = "select BMC_FILENAME from  billmast  where BMC_slno=? "
                Else
                    Query = "select BMC_TPUPFILENAME from  billmast  where BMC_slno=? "
                End If

            ElseIf biltype = "PBL" Then
                If topup = "" Then
                    Query = "select BMC_FILENAME from  pbillmast  where BMC_slno=? "
                Else
                    Query = "select BMC_TPUPFILENAME from  pbillmast  where BMC_slno=? "
                End If

            ElseIf biltype = "IPC" Then
                If topup = "" Then
                    Query = "select DMC_FILENAME from  Disbillmast  where DMC_slno=? "
                Else
                    Query = "select DMC_TPUPFILENAME from  Disbillmast  where DMC_slno=? "
                End If
            End If
            If Query <> "" Then
                oSqlCommand.Parameters.AddWithValue("?", If(bilno, ""))
            End If
            If Hosp = "Y" Then
                Query = Query + " AND mh_code=?"
                oSqlCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            oSqlCommand.CommandText = Query
            ' The reader is loaded into the DataTable and closed before the connection closes, so
            ' the caller gets detached data.
            Using dataReader As OleDb.OleDbDataReader = oSqlCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            Oconn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing marks a failure, while an empty table means the query ran but found no
            ' matching bill.
            Return Nothing
        Finally
            oSqlCommand.Dispose()
            Oconn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Applies the edited CPT codes, room code and encounter code for one admission inside a single
    ''' transaction, so the changes are committed only if every statement succeeds. Returns True
    ''' after the commit and False after any logged failure.
    ''' </summary>
    Public Function SaveDrgcode(ByRef _dto As EclaimResubmissionDto, ByVal Romcode As String, ByVal IpNo As String, ByVal encounter As String) As Boolean
        Dim oAppSettings As New AppSettings
        Dim oCmd As OleDbCommand
        Dim oTrans As OleDbTransaction
        Dim Cn As New OleDbConnection
        oCmd = New OleDbCommand
        Dim StrSql, Str2, hos, cenHos, Multihosp As String
        Dim Dbfunctions As New ClassDbFunctions
        StrSql = ""
        Str2 = ""
        hos = ""
        Multihosp = GetMultihosp()
        cenHos = ConfigurationManager.AppSettings("Multi")
        If IsNothing(cenHos) Then
            cenHos = "N"
        End If
        Try
            Cn.ConnectionString = oAppSettings.GetConnectionString()
            Cn.Open()
            oCmd.Connection = Cn
            ' The hospital filter in this method depends on the CentralHospital session value, not
            ' on GetMultihosp. A missing session value compares as empty, so no filter is added.
            hos = System.Web.HttpContext.Current.Session("CentralHospital")
            oTrans = Cn.BeginTransaction
            oCmd.Transaction = oTrans
            ' Only entries whose ModType is "SVR" and whose cptCode is non-empty cause an update.
            ' For example, a list holding one SVR entry with a code, one SVR entry without a code
            ' and one entry of another type runs one UPDATE on Patservice.
            For Each drg As Core.Diganocis In _dto.DiganocisList
                If drg.ModType = "SVR" Then
                    If drg.cptCode <> "" Then
                        ' A service without a CPT code is left as it is. The clear must come
                        ' before the code is added so that it binds to the SET marker ahead of
                        ' the WHERE markers.
                        StrSql = " UPDATE Patservice SET SVC_CPTCODE=? "
                        oCmd.Parameters.Clear()
                        oCmd.Parameters.AddWithValue("?", drg.cptCode)
                        StrSql = StrSql & " WHERE Sv_Slno = ? AND SVC_ACTIVITYID = ?  "
                        oCmd.Parameters.AddWithValue("?", If(drg.billSlno, ""))
                        oCmd.Parameters.AddWithValue("?", If(drg.IPActivity, ""))
                        If hos = "Y" Then
                            StrSql = StrSql & "AND SVC_MHCODE = ? "
                            oCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                        End If
                        oCmd.CommandText = StrSql
                        oCmd.ExecuteNonQuery()
                    End If
                End If
            Next
            ' A room code that is empty or Nothing skips this update, so the current IPN_RMCODE is
            ' kept.
            If Romcode <> "" Then
                StrSql = "Update Ipadmiss Set IPN_RMCODE  = ? "
                StrSql = StrSql & "  Where Ip_No = ?  "
                ' The same command object is reused for every statement, so parameters from the
                ' previous statement must be removed before binding. Otherwise they would shift
                ' onto these markers.
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", Romcode)
                oCmd.Parameters.AddWithValue("?", If(IpNo, ""))
                If hos = "Y" Then
                    StrSql = StrSql & " AND IPC_MHCODE = ? "
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                End If
                oCmd.CommandText = StrSql
                oCmd.ExecuteNonQuery()
            End If
            ' Encounter is written by a separate statement, so a caller can change the room code,
            ' the encounter code or both. When both are empty, only the CPT updates run.
            If Not encounter = "" Then
                StrSql = "Update Ipadmiss Set IPC_ECCODE  = ? "
                StrSql = StrSql & "  Where Ip_No = ?  "
                oCmd.Parameters.Clear()
                oCmd.Parameters.AddWithValue("?", encounter)
                oCmd.Parameters.AddWithValue("?", If(IpNo, ""))
                If hos = "Y" Then
                    StrSql = StrSql & " AND IPC_MHCODE = ? "
                    oCmd.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
                End If
                oCmd.CommandText = StrSql
                oCmd.ExecuteNonQuery()
            End If

            ' The commit is reached only after the loop and both optional updates have finished
            ' without an exception.
            oTrans.Commit()
            Cn.Close()
            Return True
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            oCmd.Dispose()
            Cn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the Ins_Date and EDITDATE of the claim status rows marked 'S' for a bill number and
    ''' module code. The hospital filter is controlled by the hosmulti argument rather than by
    ''' GetMultihosp.
    ''' </summary>
    Public Function GetEclaimSubDate(ByVal bilno As String, ByVal topup As Boolean, ByVal biltype As String, Optional ByVal hosmulti As String = "") As DataTable

        Dim oAppSettings As New AppSettings
        Dim oSqlCommand As OleDbCommand
        Dim Oconn As New OleDbConnection
        oSqlCommand = New OleDbCommand
        Dim Query As String = ""
        Dim dt As New DataTable
        Oconn.ConnectionString = oAppSettings.GetConnectionString()
        Oconn.Open()
        oSqlCommand.Connection = Oconn
        Try
            Query = "select Ins_Date,EDITDATE from Ins_Claimstatus where Ins_Mainslno=? and INS_MODULE=? and INS_STATUS='S' "
            oSqlCommand.Parameters.AddWithValue("?", If(bilno, ""))
            oSqlCommand.Parameters.AddWithValue("?", If(biltype, ""))
            ' The top-up condition is a literal with no marker, so the parameter order is
            ' unchanged. When topup is False, rows are not filtered on INC_TOPBILL, so both top-up
            ' and plain rows can be returned.
            If topup = True Then
                Query = Query & " and INC_TOPBILL='Y' "
            End If
            ' For example, bilno "B1", biltype "BIL", topup True and hosmulti "Y" give four
            ' conditions and three parameters, bound in the order bilno, biltype, hoCode.
            If hosmulti = "Y" Then
                Query = Query + " AND mh_code=?"
                oSqlCommand.Parameters.AddWithValue("?", Convert.ToString(System.Web.HttpContext.Current.Session("hoCode")))
            End If
            oSqlCommand.CommandText = Query
            Using dataReader As OleDb.OleDbDataReader = oSqlCommand.ExecuteReader
                dt.Load(dataReader)
            End Using
            Oconn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl() & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oSqlCommand.Dispose()
            Oconn.Dispose()
        End Try
    End Function
End Class
