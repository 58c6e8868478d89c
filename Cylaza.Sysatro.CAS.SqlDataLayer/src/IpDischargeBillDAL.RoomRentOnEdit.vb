' Two read-only queries load room rent data for one discharge key (dmcSlno). The first returns one
' row per non-cancelled room stay, with bed, room type, dates, rent, days, and tax and discount
' totals summed from the per-category rent detail table. The second returns those per-category
' detail rows themselves. Each method opens its own OleDb connection from AppSettings, binds the
' key as the single positional parameter, loads the reader into a new DataTable and disposes the
' command and connection in Finally. On any exception it logs through SaveTextToFile and returns
' Nothing, so callers must tell Nothing apart from an empty table.
Imports System.Data.OleDb
Imports System.Web

Partial Public Class IpDischargeBillDAL

#Region "Function to get the Room Rent Details"

    ''' <summary>
    ''' Totalnet is rent times days, for example 1500 over 3 days gives 4500. NVL turns a missing
    ''' rent or day count into 0, so the product is 0 rather than NULL.
    ''' </summary>
    Public Function GetRoomRentDetailsOnEdit(ByVal dmcSlno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtDischargeRent As DataTable
        Dim oleDbCommand As OleDb.OleDbCommand
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim strSQL As String

        oleDbCommand = New OleDb.OleDbCommand
        dtDischargeRent = New DataTable
        strSQL = ""

        Try
            oleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            strSQL = strSQL & "SELECT Bed.Bdc_No, "
            strSQL = strSQL & "  Roomtype.Rtc_Desc, "
            strSQL = strSQL & "  Disroomdetl.Rm_Slno, "
            strSQL = strSQL & "  Disroomdetl.Rt_Code, "
            strSQL = strSQL & "  Disroomdetl.Drn_Slno, "
            ' Dates come back as text with a 12-hour clock and an AM/PM marker, so callers must
            ' parse them with the same day/month/year pattern.
            strSQL = strSQL & "  To_Char(Disroomdetl.Drd_Stdate,'dd/MM/yyyy hh:mi:ss AM') Rmd_Occupdate, "
            strSQL = strSQL & "  To_Char(Disroomdetl.Drd_Endate,'dd/MM/yyyy hh:mi:ss AM') Rmd_Relesedate, "
            ' DECODE yields NULL for any code other than 'P' or 'B'. The raw code is also returned
            ' as Occupby for matching against detail rows.
            strSQL = strSQL & "  Decode(Disroomdetl.Dmc_Occupby,'P','Patient','B','By Stander') Patienttype, "
            strSQL = strSQL & "  Disroomdetl.Dmc_Occupby Occupby, "
            strSQL = strSQL & "  NVL(Disroomdetl.Drn_Rent,0) Rent, "
            strSQL = strSQL & "  NVL(Disroomdetl.Drn_Days,0) Days, "
            strSQL = strSQL & "  NVL(Disroomdetl.Drn_Rent,0) * NVL(Disroomdetl.Drn_Days,0) Totalnet, "
            ' This correlated subquery sums tax over the detail rows with the same discharge, room
            ' type, occupant code and Rm_Slno. The outer NVL gives 0 when nothing matches, because
            ' SUM over no rows is NULL.
            strSQL = strSQL & " (Select nvl(Sum(Nvl(Rdn_Tottax,0)),0) Tax From Disrmrentdetl "
            strSQL = strSQL & " Where Rt_Code = Disroomdetl.Rt_Code "
            strSQL = strSQL & " And Rmc_Occupby = Disroomdetl.Dmc_Occupby And Rm_Slno = Disroomdetl.Rm_Slno"
            strSQL = strSQL & " And Disrmrentdetl.Dmc_Slno = Disroomdetl.Dmc_Slno) TotalTax, "
            ' Matches detail rows exactly as the tax subquery does, but sums discount amounts
            ' instead.
            strSQL = strSQL & " (Select nvl(Sum(Nvl(RDN_DISAMT,0)),0) Tax From Disrmrentdetl "
            strSQL = strSQL & " Where Rt_Code = Disroomdetl.Rt_Code "
            strSQL = strSQL & " And Rmc_Occupby = Disroomdetl.Dmc_Occupby And Rm_Slno = Disroomdetl.Rm_Slno"
            strSQL = strSQL & " And Disrmrentdetl.Dmc_Slno = Disroomdetl.Dmc_Slno) Discount,Drs_Pkcode Pk_Code  "
            strSQL = strSQL & "FROM Disroomdetl, "
            strSQL = strSQL & "  Bed, "
            strSQL = strSQL & "  Roomtype "
            strSQL = strSQL & "WHERE Disroomdetl.Bd_Code   = Bed.Bd_Code "
            strSQL = strSQL & "AND Disroomdetl.Rt_Code     = Roomtype.Rt_Code "
            ' Rows with any value in Dmc_Cancel are left out.
            strSQL = strSQL & "AND Disroomdetl.Dmc_Cancel IS NULL "
            ' OleDb binds parameters by position, so this single "?" takes the one parameter added
            ' below.
            strSQL = strSQL & "AND Dmc_Slno                = ?"

            oleDbCommand.CommandText = strSQL
            ' A Nothing key is replaced by an empty string, so AddWithValue always receives a
            ' String value.
            oleDbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))

            Using drRetData As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                ' Load reads the whole result before Using closes the reader. The connection is
                ' still open at that point.
                dtDischargeRent.Load(drRetData)
            End Using

            oleDbConnection.Close()

            Return dtDischargeRent
        Catch ex As Exception
            ' The log entry carries the class name, method name, exception message and the raw URL
            ' of the current HTTP request.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of rethrowing lets callers tell a failure apart from a
            ' discharge with no rows.
            Return Nothing
        Finally
            ' This runs on success and failure alike, so the connection is released even when Open
            ' or the query throws.
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "Function to get the Room Rent Details"

    ''' <summary>
    ''' No cancellation filter is applied here. Grossamnt is amount times days and Netamnt subtracts
    ''' the stored discount, for example 1000 × 2 − 200 gives 1800.
    ''' </summary>
    Public Function GetRmRentDetailsOnEdit(ByVal dmcSlno As String) As DataTable
        Dim objAppSettings As New AppSettings
        Dim dtDischargeRent As DataTable
        Dim oleDbCommand As OleDb.OleDbCommand
        Dim oleDbConnection As New OleDb.OleDbConnection
        Dim strSQL As String

        oleDbCommand = New OleDb.OleDbCommand
        dtDischargeRent = New DataTable
        strSQL = ""

        Try
            oleDbConnection.ConnectionString = objAppSettings.GetConnectionString
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            strSQL = strSQL & "SELECT Procategory.Pcc_Desc Category, "
            strSQL = strSQL & "  Disrmrentdetl.Pc_Code Categorycode, "
            strSQL = strSQL & "  Disrmrentdetl.Rt_Code, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Amount Rentamt, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Days Days, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Amount * Disrmrentdetl.Rdn_Days Grossamnt, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Disper Discountperc, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Disamt Discount, "
            ' Unlike the summary query, nothing here is wrapped in NVL, so a NULL amount, day
            ' count or discount makes the computed column NULL.
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Amount * Disrmrentdetl.Rdn_Days - Disrmrentdetl.Rdn_Disamt Netamnt, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Coper Coperc, "
            strSQL = strSQL & "  Disrmrentdetl.Rdn_Copayamt Copercamt, "
            strSQL = strSQL & "  Disrmrentdetl.Rpc_Scheme Insured, "
            ' Together with Rt_Code, these columns are the ones the summary query's subqueries
            ' match on. Callers can use them to group these rows under a room stay.
            strSQL = strSQL & "  Disrmrentdetl.Rm_Slno, "
            strSQL = strSQL & "  Disrmrentdetl.Rmc_Occupby "
            strSQL = strSQL & "FROM Disrmrentdetl, "
            strSQL = strSQL & "  Procategory "
            strSQL = strSQL & "WHERE Disrmrentdetl.Pc_Code = Procategory.Pc_Code "
            strSQL = strSQL & "AND Dmc_Slno                = ?"

            oleDbCommand.CommandText = strSQL
            ' As in the summary query, a Nothing key is replaced by an empty string before
            ' binding.
            oleDbCommand.Parameters.AddWithValue("?", If(dmcSlno, ""))

            Using drRetData As OleDb.OleDbDataReader = oleDbCommand.ExecuteReader
                dtDischargeRent.Load(drRetData)
            End Using

            oleDbConnection.Close()

            Return dtDischargeRent
        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The caller receives Nothing after the failure has been logged.
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

End Class
