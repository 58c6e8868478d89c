' Reads and numbers petty-cash bill records through OLE DB, using Oracle SQL functions such as
' Nvl, Decode, To_Char and the Dual table. Every public method creates its own AppSettings, opens
' a fresh connection from GetConnectionString, runs one or two commands and disposes the command
' and connection in Finally, so calls share no state and can come in any order. Values are bound
' to positional "?" markers through AddParameter, so each AddParameter call must follow the order
' in which its marker appears in the SQL text. On any exception a method logs the error with the
' current request URL and returns Nothing, so callers must test for Nothing.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.CoreLogic
Public Class BillPettyCashDAL
    ''' <summary>
    ''' OLE DB binds parameters by position rather than by name, so every parameter is named "?". A
    ''' Nothing argument is turned into DBNull.Value so that it is sent to the database as SQL NULL.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        If value Is Nothing Then value = DBNull.Value
        command.Parameters.AddWithValue("?", value)
    End Sub
    ''' <summary>
    ''' Returns the work date of the counter identified by ouCode and mhCode as dd/MM/yyyy text.
    ''' When the counter has no date, it returns the database server's current date in the same
    ''' format.
    ''' </summary>
    Public Function GetWorkDate(ByVal ouCode As String, ByVal mhCode As String) As String
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sql As String = ""
        Dim result As String = ""
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sql = "Select To_Char(Bcd_Date,'dd/MM/yyyy') Bcd_Date From Billcounter Where Ou_Code = ? And Mh_Code = ?"
            command.CommandText = sql
            AddParameter(command, ouCode)
            AddParameter(command, mhCode)
            Dim workDate As Object = command.ExecuteScalar
            ' ExecuteScalar gives Nothing when no Billcounter row matches and DBNull when the
            ' row's Bcd_Date is null. Either case falls through to the Sysdate query.
            If workDate IsNot Nothing AndAlso IsDBNull(workDate) = False Then
                result = workDate
            Else
                ' The same command is reused for the Sysdate query, which has no markers, so the
                ' two values bound above are removed first.
                command.Parameters.Clear()
                sql = "Select To_Char(Sysdate,'dd/MM/yyyy') Phd_Wdate From Dual"
                command.CommandText = sql
                result = command.ExecuteScalar
            End If
            Return result
        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside a web request.
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' The next number comes from the database function Gen_Billpcno for the given ouCode. This
    ''' method only returns that value as a string.
    ''' </summary>
    Public Function GetBillPettyCashNo(ByVal ouCode As String) As String
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sql As String = ""
        Dim result As String = ""
        Dim returnValue As String
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sql = "Select Gen_Billpcno(?) from dual"
            command.CommandText = sql
            AddParameter(command, ouCode)
            result = command.ExecuteScalar
            returnValue = result
            Return returnValue
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Builds the search query with a fixed join to Users and appends the caller's sql text
    ''' directly after "And". The argument must therefore be a complete condition fragment. An empty
    ''' string leaves the statement ending in "And", so it fails and the method returns Nothing.
    ''' </summary>
    Public Function SearchBillPettyCash(ByVal sql As String) As DataTable
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim Dt As New DataTable
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sqlQuery = "Select Pc_No,To_Char (Pcd_Date, 'dd/MM/yyyy') Pcd_Date, "
            ' Pcc_Type 'R' is shown as the literal 'Reciept'. Every other code, including null, is
            ' shown as 'Payment'.
            sqlQuery = sqlQuery & "Pcc_Slno,Decode (Pcc_Type, 'R', 'Reciept', 'Payment') Pcc_Type, "
            sqlQuery = sqlQuery & "Pcc_Desc,Pcn_Amount,Billpettycash.Us_Code, "
            ' Pcc_Cancel is shown as 'True' only for 'C'. A null value becomes 'N' through Nvl, so
            ' it shows as 'False'.
            sqlQuery = sqlQuery & "Decode (Nvl(Pcc_Cancel,'N'), 'C', 'True', 'False') Pcc_Cancel,Cn_Code,  "
            sqlQuery = sqlQuery & "Initcap(Users.Usc_Name) Usc_Name "
            sqlQuery = sqlQuery & "From Billpettycash, Users "
            ' This is an inner join, so a petty-cash row whose Us_Code has no matching Users row
            ' is left out of the results.
            sqlQuery = sqlQuery & "Where Billpettycash.Us_Code = Users.Us_Code And "
            sqlQuery = sqlQuery & sql
            sqlQuery = sqlQuery & " Order By Billpettycash.Pcd_Date Desc,Billpettycash.Pc_No Asc"
            command.CommandText = sqlQuery
            ' DataTable.Load copies all rows before the reader closes, so the table stays usable
            ' after the connection is disposed in Finally.
            Using dataReader As OleDbDataReader = command.ExecuteReader
                Dt.Load(dataReader)
            End Using
            Return Dt
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Fetches one petty-cash row by serial number for editing. Unlike the search, it returns the
    ''' raw Pcc_Type code. A null amount becomes 0, a null cancel flag becomes 'N', and a constant
    ''' Currfield column of 0 is added.
    ''' </summary>
    Public Function BillPettyCashDetails(ByVal pccSlno As String) As DataTable
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim Dt As New DataTable
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sqlQuery = "Select Billpettycash.Pcc_Type,Nvl(Billpettycash.Pcn_Amount,0) Pcn_Amount,Billpettycash.Pc_No,"
            sqlQuery = sqlQuery & "Billpettycash.Pcc_Desc,Billpettycash.Pcc_Slno,Nvl(Billpettycash.Pcc_Cancel,'N') Pcc_Cancel,"
            sqlQuery = sqlQuery & "To_Char(Billpettycash.Pcd_Date,'dd/MM/yyyy') Pcd_Date, "
            sqlQuery = sqlQuery & "Billpettycash.Us_Code,Billpettycash.Cn_Code,Billpettycash.Pcc_Mhcode,0 Currfield "
            sqlQuery = sqlQuery & "From Billpettycash Where "
            sqlQuery = sqlQuery & "Billpettycash.Pcc_Slno = ?"
            command.CommandText = sqlQuery
            AddParameter(command, pccSlno)
            Using dataReader As OleDbDataReader = command.ExecuteReader
                Dt.Load(dataReader)
            End Using
            Return Dt
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns, as text, the count of closing records whose serial range covers pccSlno. A nonzero
    ''' count means the entry falls in an already closed range. The Multihospital flag for the
    ''' session's HoCode chooses which closing table is checked. Only the user-wise branch uses
    ''' usCode and dBilldate, and only the day-close branch uses ouCode and cnCode.
    ''' </summary>
    Public Function GetBillDayClose(ByVal pccSlno As String, ByVal cnCode As String, ByVal ouCode As String, ByVal usCode As String, ByVal dBilldate As DateTime) As String
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sql As String = ""
        Dim result As String = ""
        Dim returnValue As String
        Dim isCash As Object
        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "
            command.CommandText = sql
            ' The hospital code comes from Session("HoCode"), not from an argument. If the session
            ' value is missing, the query binds NULL and finds no row.
            AddParameter(command, System.Web.HttpContext.Current.Session("HoCode"))
            isCash = command.ExecuteScalar
            command.Parameters.Clear()
            ' Nvl makes a null flag read 'N'. Any value other than 'Y', including Nothing from a
            ' missing row, takes the Bldayclose branch.
            If isCash = "Y" Then
                sql = "Select Count(*) From Cashclosemast, Cashclosedetl "
                sql = sql & "Where Cashclosemast.Cmc_Slno = Cashclosedetl.Cmc_Slno "
                sql = sql & "And Cashclosemast.Us_Code = ? "
                ' The usCode value is bound before pccSlno, which matches the order of the two
                ' markers in the user-wise query.
                AddParameter(command, usCode)
                ' The bill date is written into the SQL text as dd/MM/yyyy with the invariant
                ' culture, so the digits match the To_Date mask whatever the server's culture is.
                sql = sql & "And Cashclosemast.Cmd_Date >= To_Date('" & dBilldate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy') "
                sql = sql & "And Cashclosedetl.Cdc_Transtype In ('Billpetycashpaid','BillpetycashRecv') "
                ' Between is inclusive. For example, serial 120 is counted by a detail row whose
                ' range is 100 to 150, and also by a range that starts or ends at 120.
                sql = sql & "And (? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl) "
                AddParameter(command, pccSlno)
            Else
                sql = "Select Count(*) From Bldayclose "
                sql = sql & "Where ? Between "
                ' The values are bound in marker order: pccSlno, then ouCode, then cnCode. Because
                ' each AddParameter call sits next to the text that holds its marker, that order
                ' is kept.
                AddParameter(command, pccSlno)
                sql = sql & "Dac_From_Petty And Dac_To_Petty "
                sql = sql & "And Ou_Code = ? "
                AddParameter(command, ouCode)
                sql = sql & "And Cn_Code = ? "
                AddParameter(command, cnCode)
            End If
            command.CommandText = sql
            ' Count(*) always returns one row, so result is a number converted to text, such as
            ' "0" when no range covers the serial.
            result = command.ExecuteScalar
            returnValue = result
            Return returnValue
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' The new serial number is generated by the database function Gen_Billpettyslno. The finyear
    ''' and HoCode values are bound in the order of that function's arguments.
    ''' </summary>
    Public Function GenerateBillPettySlno(ByVal finyear As String, ByVal HoCode As String) As String
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sql As String = ""
        Dim result As String = ""
        Dim returnValue As String

        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sql = "Select Gen_Billpettyslno(?,?) From Dual"
            command.CommandText = sql
            AddParameter(command, finyear)
            AddParameter(command, HoCode)
            result = command.ExecuteScalar()
            returnValue = result
            Return returnValue
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the rows used to print one petty-cash entry. Decode maps only 'P' and 'R', so any
    ''' other type code prints a null cashtype. Pcd_Date is returned as a raw date, not formatted
    ''' text.
    ''' </summary>
    Public Function BillPettyCashPrint(ByVal pccslno As String) As DataTable
        Dim app As New AppSettings
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim sqlQuery As String = ""
        Dim Dt As New DataTable

        Try
            connection.ConnectionString = app.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sqlQuery = "  select decode(pcc_type,'P','Payment','R','Receipt') cashtype,Billpettycash.PCC_SLNO, Billpettycash.PCD_DATE, Billpettycash.PC_NO,   "
            sqlQuery = sqlQuery & " nvl(Billpettycash.PCN_AMOUNT,0) totamt,Billpettycash.pcc_desc, Billpettycash.PCC_CANCEL,Billcounter.Bcc_Desc "
            sqlQuery = sqlQuery & "from Billpettycash ,Billcounter "
            sqlQuery = sqlQuery & "where Billpettycash.pcc_SLNO = ?  "
            AddParameter(command, pccslno)
            ' Billcounter is joined on OU_CODE alone. If a unit has several counters, the entry
            ' appears once per counter, each row with that counter's Bcc_Desc.
            sqlQuery = sqlQuery & "and Billcounter.OU_CODE=Billpettycash.OU_CODE "

            command.CommandText = sqlQuery
            Using dataReader As OleDbDataReader = command.ExecuteReader()
                Dt.Load(dataReader)
            End Using
            Return Dt
        Catch ex As Exception
            app.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
  
End Class
