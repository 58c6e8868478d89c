' Reads collection-day settings and receipt collection amounts, balances and next serial numbers
' from the database for the claims pages. Each method opens its own OleDb connection from the
' AppSettings connection string, runs one query with positional "?" parameters, loads the result
' into a DataTable and disposes the command and connection in Finally. When GetMultihosp returns
' "Y", the receipt queries are also filtered by the session's HoCode value. On any exception, a
' message with the class, method, error text and request URL goes to SaveTextToFile, and the
' method returns Nothing instead of throwing.
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Reflection
Imports System
Imports System.Web.UI.WebControls

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page


    ''' <summary>
    ''' Returns every row of Hospital with no filter, each row carrying Day1 and Day2 columns, so a
    ''' caller that wants one hospital reads the row it needs.
    ''' </summary>
    Public Function GetCollDay() As DataTable
        Dim objAppSett As New AppSettings
        Dim dt As DataTable
        Dim dbconn As New OleDbConnection
        Dim dbcomm As New OleDbCommand
        dt = New DataTable()
        Dim str As String = ""
        Try

            dbconn.ConnectionString = objAppSett.GetConnectionString()
            dbconn.Open()
            dbcomm.Connection = dbconn

            ' Nvl turns a null collection day into 0, so callers get a number in both columns and
            ' never DBNull.
            str = "Select Nvl(Hon_Coll_Day1,0) Day1," & _
                  "Nvl(Hon_Coll_Day2,0) Day2 From Hospital"
            dbcomm.CommandText = str
            Using dbrdr = dbcomm.ExecuteReader()
                dt.Load(dbrdr)
            End Using
            dbconn.Close()
            ' Assigning to the function name and then leaving with Exit Function returns dt, the
            ' same as Return dt.
            GetCollDay = dt
            Exit Function
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & _
                                MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                ex.Message() & " Exception Path : " & _
                                HttpContext.Current.Request.RawUrl & _
                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally still runs after the Return statements in Try and Catch, so the command and
            ' connection are released on every path.
            dbcomm.Dispose()
            dbconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns Rcn_Amount as text for the receipt row that matches both rccslno and BatchNo, or
    ''' Nothing on failure.
    ''' </summary>
    Public Function GetRcnAmt(rccslno As String, BatchNo As String) As String

        Dim objAppSett As New AppSettings
        Dim dt As DataTable
        Dim dbconn As New OleDbConnection

        Dim dbcomm As New OleDbCommand

        dt = New DataTable()
        Dim str As String = ""

        ' GetMultihosp is called before Try, so an exception it raises reaches the caller and is
        ' not logged here.
        Dim mulhosp = GetMultihosp()

        Try

            dbconn.ConnectionString = objAppSett.GetConnectionString()
            dbconn.Open()
            dbcomm.Connection = dbconn

            str = "Select Nvl(Rcn_Amount,0) Rcn_Amount From Recpcollectionmast" & _
                  " Where Rcc_Slno = ? and Rc_No = ?"
            ' OleDb binds "?" markers by position, not by name, so parameters must be added in the
            ' same order as their markers appear in the SQL.
            dbcomm.Parameters.AddWithValue("Rcc_Slno", rccslno)
            dbcomm.Parameters.AddWithValue("Rc_No", BatchNo)
            ' The mh_code condition is appended after the other markers, so its parameter is added
            ' last to keep positions aligned.
            If mulhosp = "Y" Then
                str += " AND Recpcollectionmast.mh_code = ? "
                dbcomm.Parameters.AddWithValue("mh_code", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            dbcomm.CommandText = str
            Using dbrdr = dbcomm.ExecuteReader()
                dt.Load(dbrdr)
            End Using
            dbconn.Close()
            ' When no row matches, Rows(0) throws, the Catch logs it, and the method returns
            ' Nothing. A matching row with a null amount gives "0" because of Nvl.
            Return dt.Rows(0)(0).ToString
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & _
                                MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                ex.Message() & " Exception Path : " & _
                                HttpContext.Current.Request.RawUrl & _
                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcomm.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Returns the remaining balance for a receipt as text. BatchNo is optional, and when it is
    ''' left empty only Rcc_Slno filters the rows.
    ''' </summary>
    Public Function GetRcnBalAmt(rccslno As String, Optional BatchNo As String = "") As String

        Dim objAppSett As New AppSettings
        Dim dt As DataTable
        Dim dbconn As New OleDbConnection

        Dim dbcomm As New OleDbCommand

        dt = New DataTable()
        Dim str As String = ""

        Dim mulhosp = GetMultihosp()

        Try

            dbconn.ConnectionString = objAppSett.GetConnectionString()
            dbconn.Open()
            dbcomm.Connection = dbconn
            ' Each branch adds exactly the parameters its SQL marks, so the optional mh_code
            ' marker added below is always the last one.
            If BatchNo = "" Then
                str = "Select Nvl(Rcn_Balamt,0) Balance From Recpcollectionmast" & _
                "" & _
                  " Where Rcc_Slno = ?"
                dbcomm.Parameters.AddWithValue("Rcc_Slno", rccslno)
            Else
                str = "Select Nvl(Rcn_Balamt,0) Balance From Recpcollectionmast" & _
                   " Where Rcc_Slno = ? and Rc_No = ?"
                dbcomm.Parameters.AddWithValue("Rcc_Slno", rccslno)
                dbcomm.Parameters.AddWithValue("Rc_No", BatchNo)
            End If

            If mulhosp = "Y" Then
                str += " AND Recpcollectionmast.mh_code = ? "
                dbcomm.Parameters.AddWithValue("mh_code", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If

            dbcomm.CommandText = str
            Using dbrdr = dbcomm.ExecuteReader()
                dt.Load(dbrdr)
            End Using
            dbconn.Close()
            ' When several rows match the filters, only the first loaded row's balance is
            ' returned.
            Return dt.Rows(0)(0).ToString
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & _
                                MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                ex.Message() & " Exception Path : " & _
                                HttpContext.Current.Request.RawUrl & _
                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcomm.Dispose()
            dbconn.Dispose()

        End Try

    End Function

    ''' <summary>
    ''' Computes the next Rcn_Sl for the detail rows under one RCC_SLNO and returns it as text.
    ''' </summary>
    Public Function GetRcnSl(BatchNo As String) As String

        Dim objAppSett As New AppSettings
        Dim dt As DataTable
        Dim dbconn As New OleDbConnection

        Dim dbcomm As New OleDbCommand

        dt = New DataTable()
        Dim str As String = ""
        Dim returnstr As String = ""
        Dim mulhosp = GetMultihosp()

        Try

            dbconn.ConnectionString = objAppSett.GetConnectionString()
            dbconn.Open()
            dbcomm.Connection = dbconn

            ' Example: if the highest Rcn_Sl is 4, this returns "5". If no rows match, Max is
            ' null, Nvl makes it 0, and the result is "1".
            str = "Select Nvl(Max(Rcn_Sl),0)+1 Rcn_Sl From Recpcollectiondetl Where RCC_SLNO = ? "
            ' The BatchNo argument is bound to RCC_SLNO.
            dbcomm.Parameters.AddWithValue("RCC_SLNO", BatchNo)
            If mulhosp = "Y" Then
                str += " AND Recpcollectiondetl.mh_code = ? "
                dbcomm.Parameters.AddWithValue("mh_code", HttpContext.Current.Session("HoCode").ToString().Trim())
            End If
            dbcomm.CommandText = str
            Using dbrdr = dbcomm.ExecuteReader()
                dt.Load(dbrdr)
            End Using
            dbconn.Close()
            If IsNothing(dt) Then
                returnstr = CStr(1)
            Else
                ' An aggregate query with no GROUP BY returns one row, so Rows(0) holds the
                ' computed serial.
                returnstr = dt.Rows(0)(0).ToString
            End If
            Return returnstr
        Catch ex As Exception
            objAppSett.SaveTextToFile("Method : " & _
                                MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & _
                                MethodInfo.GetCurrentMethod().Name & " , Exception: " & _
                                ex.Message() & " Exception Path : " & _
                                HttpContext.Current.Request.RawUrl & _
                                " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            dbcomm.Dispose()
            dbconn.Dispose()

        End Try

    End Function
End Class
