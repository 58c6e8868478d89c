' Reads the distinct summary display types from SUMMARYDISPORDER and saves a list of display-order
' entries back to it, one row at a time. Each method opens its own OleDb connection from the
' AppSettings connection string and disposes it in Finally. Each also writes any exception to the
' AppSettings log and returns a failure value instead of throwing. SaveSummaryOrder reuses one
' command for all its statements and clears its parameters before each one.
Imports System.IO
Imports System.Data.OleDb

Imports Cylaza.Sysatro.CAS.Core

Partial Public Class SettingsDAL

#Region "Query Menu Function"

    ''' <summary>
    ''' Returns the distinct SDC_TYPE values, highest first, or Nothing if anything fails.
    ''' </summary>
    Public Function GetSummaryOrderType() As DataTable
        Dim objAppSettings As New AppSettings()
        Dim OleAdp As OleDbConnection
        Dim OleCmd As OleDbCommand
        OleAdp = New OleDbConnection()
        OleCmd = New OleDbCommand()
        Dim dt As New DataTable()
        Dim strsql As String = ""
        Try
            OleAdp.ConnectionString = objAppSettings.GetConnectionString()
            OleAdp.Open()
            OleCmd.Connection = OleAdp
            strsql = "Select distinct SDC_TYPE from SUMMARYDISPORDER "
            strsql = strsql & " order by SDC_TYPE desc"
            OleCmd.CommandText = strsql
            Using dr As OleDbDataReader = OleCmd.ExecuteReader()
                dt.Load(dr)
            End Using

            ' Load builds the SDC_TYPE column from the reader even when no rows come back, so the
            ' fallback row can be set by column name. Callers then get at least one type on
            ' success.
            If dt.Rows.Count = 0 Then
                Dim dr As DataRow = dt.NewRow()
                dr("SDC_TYPE") = "TREATMENT SUMMARY"
                dt.Rows.Add(dr)
            End If
            OleAdp.Close()
            Return dt
        Catch ex As Exception

            ' The log text reads the current HTTP request's RawUrl, so this path expects to run
            ' inside a web request.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Close only runs on success; these Dispose calls release the command and connection
            ' on both paths.
            OleCmd.Dispose()
            OleAdp.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' For each DTO, a count decides between insert and update. Returns True only if every row is
    ''' written. The first failure ends the loop and returns False, but no transaction is used, so
    ''' rows already written stay written.
    ''' </summary>
    Public Function SaveSummaryOrder(ByVal _OrderList As List(Of SummaryOrderDisplaydto)) As Boolean
        Dim objAppSettings As New AppSettings()
        Dim OleAdp As New OleDbConnection()
        Dim OleCmd As New OleDbCommand()

        Dim strSql As String = ""
        Dim StrQuery As String = ""
        Dim str As String = ""
        Dim cnt As Integer = 0
        Try
            sClinicalUser = objAppSettings.GetClinicalUser
            OleAdp.ConnectionString = objAppSettings.GetConnectionString()
            OleAdp.Open()
            OleCmd.Connection = OleAdp
            For Each row As SummaryOrderDisplaydto In _OrderList
                ' OleDb binds each ? by position, not by the @ names, so the AddWithValue order
                ' must match the placeholder order. Nothing strings are sent as "".
                str = "select count(sdn_slno) cnt from SUMMARYDISPORDER where CMENU_UNIQUEID=? and DP_CODE=? and SDC_TYPE=? "

                OleCmd.CommandText = str
                OleCmd.Parameters.Clear()
                OleCmd.Parameters.AddWithValue("@UniqueID", If(row.UniqueID, ""))
                OleCmd.Parameters.AddWithValue("@DpCode", If(row.DpCode, ""))
                OleCmd.Parameters.AddWithValue("@TranStype", If(row.TranStype, ""))
                cnt = CInt(OleCmd.ExecuteScalar())
                If cnt = 0 Then
                    Dim id As Double = 0
                    ' The serial is computed per DP_CODE as the highest existing SDN_SLNO plus
                    ' one, and nvl gives 1 when there are none; existing 1, 2, 5 gives 6. It is
                    ' read again for each row, so earlier inserts in this loop are counted.
                    strSql = "Select nvl(max(SDN_SLNO),0)+1 from SUMMARYDISPORDER "
                    strSql = strSql & " where DP_CODE=?"
                    OleCmd.CommandText = strSql
                    OleCmd.Parameters.Clear()
                    OleCmd.Parameters.AddWithValue("@DpCode", If(row.DpCode, ""))
                    id = CDbl(OleCmd.ExecuteScalar())
                    strSql = "Insert into SUMMARYDISPORDER(SDN_SLNO, SDC_MENUNAME, CMODULE, SDC_TYPE, SDN_ORDER, SDD_EDTDATE, SDC_DISPSTATUS, SDC_PRINTSTATUS,SDC_TransactionName,"
                    strSql = strSql & "DP_CODE,CMENU_UNIQUEID,EDN_TYPE) values("
                    ' CMODULE is fixed to 'WE' and SDD_EDTDATE comes from the database's sysdate,
                    ' which leaves ten placeholders for the ten parameters below.
                    strSql = strSql & "?,?,'WE',?,?,sysdate,?,"
                    strSql = strSql & "?,?,?,?,?)"

                    OleCmd.CommandText = strSql
                    OleCmd.Parameters.Clear()
                    OleCmd.Parameters.AddWithValue("@SlNo", id)
                    OleCmd.Parameters.AddWithValue("@MenuName", If(row.MenuName, ""))
                    OleCmd.Parameters.AddWithValue("@TranStype", If(row.TranStype, ""))
                    OleCmd.Parameters.AddWithValue("@SortOrder", If(row.SortOrder, ""))
                    OleCmd.Parameters.AddWithValue("@DisplayStatus", If(row.DisplayStatus, ""))
                    OleCmd.Parameters.AddWithValue("@PrintStatus", If(row.PrintStatus, ""))
                    OleCmd.Parameters.AddWithValue("@TransactionName", If(row.TransactionName, ""))
                    OleCmd.Parameters.AddWithValue("@DpCode", If(row.DpCode, ""))
                    OleCmd.Parameters.AddWithValue("@UniqueID", If(row.UniqueID, ""))
                    ' Val takes the leading number of EdnType and gives 0 when there is none; "3a"
                    ' gives 3.
                    OleCmd.Parameters.AddWithValue("@EdnType", Val(row.EdnType))
                    OleCmd.ExecuteNonQuery()


                Else
                    ' The update matches on the DTO's slno and DP_CODE, not on the three columns
                    ' the count tested, so the DTO must carry the serial of the existing row.
                    StrQuery = "update SUMMARYDISPORDER set SDC_DISPSTATUS=?,SDC_PRINTSTATUS=?,"
                    StrQuery = StrQuery & " SDN_ORDER=?,CMENU_UNIQUEID=?,SDN_WEIGHTAGE=? "
                    StrQuery = StrQuery & " where SDN_SLNO=? and DP_CODE=?"

                    OleCmd.CommandText = StrQuery
                    OleCmd.Parameters.Clear()
                    OleCmd.Parameters.AddWithValue("@DisplayStatus", If(row.DisplayStatus, ""))
                    OleCmd.Parameters.AddWithValue("@PrintStatus", If(row.PrintStatus, ""))
                    OleCmd.Parameters.AddWithValue("@SortOrder", If(row.SortOrder, ""))
                    OleCmd.Parameters.AddWithValue("@UniqueID", If(row.UniqueID, ""))
                    OleCmd.Parameters.AddWithValue("@Weightage", row.Weightage)
                    OleCmd.Parameters.AddWithValue("@SlNo", row.slno)
                    OleCmd.Parameters.AddWithValue("@DpCode", If(row.DpCode, ""))
                    OleCmd.ExecuteNonQuery()
                End If

            Next
            OleAdp.Close()
            Return True
        Catch ex As Exception


            ' Logging here also reads the current request's RawUrl, so it expects to run inside a
            ' web request.
            objAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " + System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            OleCmd.Dispose()
            OleAdp.Dispose()
        End Try
    End Function

#End Region
End Class
