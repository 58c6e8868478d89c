' Runs petty-cash queries for a pharmacy against an Oracle database through OleDb. It covers the
' working date, values returned by database functions, a filtered entry list, one entry's details,
' print rows, and a check of whether an entry already falls inside a close. Every method opens its
' own connection from AppSettings.GetConnectionString and disposes the command and connection in
' Finally, so no state or call order is shared between methods. On any exception each method logs
' through SaveTextToFile and returns Nothing, so callers must treat Nothing as failure.
Imports Cylaza.Sysatro.CAS.BusinessLayer
Imports System.Web
Imports System.Data.OleDb
Public Class PhPettyCashDAL
    ''' <summary>
    ''' Returns the pharmacy's working date as dd/MM/yyyy text, or the database server's current
    ''' date when the pharmacy has none.
    ''' </summary>
    Public Function GetWorkDate(ByVal ouCode As String, ByVal mhCode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim sWorkDate, sReturnValue As String
        sWorkDate = ""
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB

            sSql = "Select To_Char(Phd_Wdate,'dd/MM/yyyy') Phd_Wdate From Pharmacy Where Ou_Code = ? And Prc_Mhcode = ?"
            cmdAppDB.CommandText = sSql
            ' If(..., "") turns a Nothing argument into an empty string, so each positional
            ' placeholder always gets a value; Ou_Code is bound first, then Prc_Mhcode, in
            ' AddWithValue order.
            cmdAppDB.Parameters.AddWithValue("?", If(ouCode, ""))
            cmdAppDB.Parameters.AddWithValue("?", If(mhCode, ""))
            Dim workDate As Object = cmdAppDB.ExecuteScalar
            ' ExecuteScalar gives Nothing when no pharmacy row matches and DBNull when the row
            ' exists with a null Phd_Wdate; both go to the Sysdate fallback, so an unknown ou code
            ' still yields a date string in the same dd/MM/yyyy shape.
            If workDate IsNot Nothing AndAlso Not IsDBNull(workDate) Then
                sWorkDate = workDate
            Else
                sSql = "Select To_Char(Sysdate,'dd/MM/yyyy') Phd_Wdate From Dual"
                cmdAppDB.CommandText = sSql
                ' The Dual query has no placeholders, so the two parameters left from the first
                ' query are cleared before it runs.
                cmdAppDB.Parameters.Clear()
                sWorkDate = cmdAppDB.ExecuteScalar()
            End If
            sReturnValue = sWorkDate

            Return sReturnValue
        Catch oExce As Exception

            With objAppSettings

                ' The log line joins the reflected type and method name, the exception text and
                ' HttpContext.Current.Request.RawUrl, so logging depends on running inside an HTTP
                ' request.
                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The value comes entirely from the database function Gen_Phpcno; this method only passes
    ''' ouCode, with Nothing turned into an empty string, and returns the scalar as a string.
    ''' </summary>
    Public Function GetPhPettyCashNo(ByVal ouCode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim sPettyNo, sReturnValue As String
        sPettyNo = ""
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB

            sSql = "Select Gen_Phpcno(?) from dual"
            cmdAppDB.CommandText = sSql
            cmdAppDB.Parameters.AddWithValue("?", If(ouCode, ""))
            sPettyNo = cmdAppDB.ExecuteScalar()
            sReturnValue = sPettyNo

            Return sReturnValue
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The sql argument is appended straight after a trailing And, so it must be one complete
    ''' condition with no leading And or Where; for example, "Pcc_Cancel Is Null" gives "... =
    ''' Users.Us_Code And Pcc_Cancel Is Null Order By ...". Rows are ordered newest date first, then
    ''' by higher Pc_No.
    ''' </summary>
    Public Function SearchPettyCashPharmacy(ByVal sql As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim dtTblogDetl As New DataTable

        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB
            sSql = "Select Pc_No,To_Char (Pcd_Date, 'dd/MM/yyyy') Pcd_Date, "
            ' Only 'R' becomes the literal 'Reciept'; every other type, null included, becomes
            ' 'Payment', so callers comparing this column must match these exact strings.
            sSql = sSql & "Pcc_Slno,Decode (Pcc_Type, 'R', 'Reciept', 'Payment') Pcc_Type, "
            sSql = sSql & "Pcc_Desc,Pcn_Amount,Phpettycash.Us_Code, "
            ' The cancel flag comes back as the text 'True' or 'False', not a boolean; only 'C'
            ' gives 'True', and null, first mapped to 'N', gives 'False'.
            sSql = sSql & "Decode (Nvl(Pcc_Cancel,'N'), 'C', 'True', 'False') Pcc_Cancel,Cn_Code,  "
            sSql = sSql & "Initcap(Users.Usc_Name) Usc_Name "
            sSql = sSql & "From Phpettycash, Users "
            ' The comma join with this equality is an inner join, so an entry whose Us_Code has no
            ' Users row is left out of the list.
            sSql = sSql & "Where Phpettycash.Us_Code = Users.Us_Code And "
            sSql = sSql + sql
            sSql = sSql & " Order By Phpettycash.Pcd_Date Desc,Phpettycash.Pc_No Desc "
            cmdAppDB.CommandText = sSql
            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTblogDetl.Load(dataReader1)
            End Using
            Return dtTblogDetl
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads one entry by slno with the raw Pcc_Type and Pcc_Cancel codes, unlike the search list.
    ''' A null amount becomes 0, a null cancel flag becomes 'N', and a constant Currfield of 0 is
    ''' added to each row.
    ''' </summary>
    Public Function PettyCashDetailsPharmacy(ByVal pccSlno As String) As DataTable
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim dtTblogDetl As New DataTable
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB
            sSql = "Select Phpettycash.Pcc_Type,Nvl(Phpettycash.Pcn_Amount,0) Pcn_Amount,Phpettycash.Pc_No,"
            sSql = sSql & "Phpettycash.Pcc_Desc,Phpettycash.Pcc_Slno,Nvl(Phpettycash.Pcc_Cancel,'N') Pcc_Cancel,"
            sSql = sSql & "To_Char(Phpettycash.Pcd_Date,'dd/MM/yyyy') Pcd_Date, "
            sSql = sSql & "Phpettycash.Us_Code,Phpettycash.Cn_Code,Phpettycash.Pcc_Mhcode,0 Currfield "
            sSql = sSql & "From Phpettycash Where "
            sSql = sSql & "Phpettycash.Pcc_Slno = ?"
            cmdAppDB.CommandText = sSql
            cmdAppDB.Parameters.AddWithValue("?", If(pccSlno, ""))

            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTblogDetl.Load(dataReader1)
            End Using
            Return dtTblogDetl
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns, as text, how many close records cover the given slno; which table is checked
    ''' depends on the Multihospital flag for the session's HoCode. The starting "0" comes back
    ''' unchanged when user-wise closing is on but the slno has no Phpettycash row.
    ''' </summary>
    Public Function GetPhDayClose(ByVal pccSlno As String, ByVal cnCode As String, ByVal ouCode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim sPettyNo As String
        Dim dtPcUser As New DataTable
        Dim objDbFun As New ClassDbFunctions()

        sPettyNo = "0"
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB
            sSql = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose From Multihospital Where Mh_Code = ? "

            cmdAppDB.CommandText = sSql
            ' The hospital code is read from the HTTP session, so this call needs a live session;
            ' with no Multihospital row, ExecuteScalar gives Nothing.
            cmdAppDB.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), ""))
            Dim cashclose As String = cmdAppDB.ExecuteScalar()

            ' A Nothing flag compares like an empty string in Visual Basic, so a missing
            ' Multihospital row takes the Phdayclose branch, just as 'N' does.
            If cashclose = "Y" Then
                '-- if User wise cash close daychk hospital yes
                sSql = "Select Us_Code,Trunc(Pcd_Date) Pcd_Date From Phpettycash Where Pcc_Slno = ?"
                ' The user-wise path first finds who made the entry and its date truncated to
                ' midnight, so that only that user's closes from that day onward are counted.
                cmdAppDB.CommandText = sSql
                cmdAppDB.Parameters.Clear()
                cmdAppDB.Parameters.AddWithValue("?", If(pccSlno, ""))

                Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                    dtPcUser.Load(dataReader1)
                End Using
                If dtPcUser.Rows.Count > 0 Then
                    sSql = "Select Count(*) "
                    sSql = sSql & "From Cashclosemast, "
                    sSql = sSql & "  Cashclosedetl "
                    sSql = sSql & "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                    sSql = sSql & "And Cashclosemast.Us_Code       = ? "
                    ' The entry date is written into the text as a literal via GetDateString
                    ' rather than bound, so only two placeholders remain; they are bound next as
                    ' the user code, then the slno, in that order.
                    sSql = sSql & "And Cashclosemast.Cmd_Date     >=  To_Date( '" & objDbFun.GetDateString(dtPcUser.Rows(0)("Pcd_Date"), "dd/MM/yyyy") & "','dd/mm/yyyy hh12:mi:ss AM')"
                    sSql = sSql & "And Cashclosedetl.Cdc_Transtype In ( 'Phpetycashpaid','phpetycashRecv') "
                    ' A close covers the entry when the slno lies inside a detail row's from-to
                    ' range for one of the two listed transaction types; for example, slno 120
                    ' falls within a range of 100 to 150.
                    sSql = sSql & "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                    cmdAppDB.Parameters.Clear()
                    cmdAppDB.Parameters.AddWithValue("?", dtPcUser.Rows(0)("Us_Code").ToString())
                    cmdAppDB.Parameters.AddWithValue("?", If(pccSlno, ""))
                    cmdAppDB.CommandText = sSql
                    ' Count(*) is turned into its text form, so a count of 2 comes back as "2".
                    sPettyNo = cmdAppDB.ExecuteScalar()
                End If
            Else
                ' The day-close path uses ouCode and cnCode, which the user-wise path ignores; the
                ' slno, ouCode and cnCode are bound in that order to match the placeholders.
                sSql = "Select Count(*) From Phdayclose "
                sSql = sSql & "Where ? Between "
                sSql = sSql & "Dac_From_Petty And Dac_To_Petty "
                sSql = sSql & "And Ou_Code = ? "
                sSql = sSql & "And Pc_Cntrcode = ? "
                cmdAppDB.CommandText = sSql
                cmdAppDB.Parameters.Clear()
                cmdAppDB.Parameters.AddWithValue("?", If(pccSlno, ""))
                cmdAppDB.Parameters.AddWithValue("?", If(ouCode, ""))
                cmdAppDB.Parameters.AddWithValue("?", If(cnCode, ""))
                sPettyNo = cmdAppDB.ExecuteScalar()
            End If

            Return sPettyNo
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' The value comes from the database function Gen_Phpettyslno called with finyear and HoCode;
    ''' unlike GetPhDayClose, the hospital code here comes from the caller, not the session.
    ''' </summary>
    Public Function GeneratePhPettySlno(ByVal finyear As String, ByVal HoCode As String) As String
        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim sPettySlNo, sReturnValue As String
        sPettySlNo = ""
        Try
            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB
            sSql = "Select Gen_Phpettyslno(?,?) From Dual"
            cmdAppDB.CommandText = sSql
            cmdAppDB.Parameters.AddWithValue("?", If(finyear, ""))
            cmdAppDB.Parameters.AddWithValue("?", If(HoCode, ""))
            sPettySlNo = cmdAppDB.ExecuteScalar()
            sReturnValue = sPettySlNo
            Return sReturnValue
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function
    Public Function PettyCashPrintPharmacy(ByVal pccslno As String) As DataTable

        Dim objAppSettings As New AppSettings()
        Dim conAppDB As OleDbConnection
        Dim cmdAppDB As New OleDbCommand()
        conAppDB = New OleDbConnection()
        Dim sSql As String = ""
        Dim dtTblogDetl As New DataTable

        Try

            conAppDB.ConnectionString = objAppSettings.GetConnectionString()
            conAppDB.Open()
            cmdAppDB.Connection = conAppDB

            ' Decode has no default value here, so any type other than P or R gives a null
            ' cashtype.
            sSql = "  select decode(pcc_type,'P','Payment','R','Receipt') cashtype,phpettycash.PCC_SLNO, to_char(phpettycash.PCD_DATE,'dd/MM/yyyy')PCD_DATE, phpettycash.PC_NO,   "
            sSql = sSql & " nvl(phpettycash.PCN_AMOUNT,0) totamt,phpettycash.pcc_desc, phpettycash.PCC_CANCEL,PHARMACY.PHC_NAME "
            sSql = sSql & "from phpettycash ,PHARMACY "
            sSql = sSql & "where phpettycash.pcc_SLNO = ?  "
            ' The inner join on OU_CODE returns no rows when the entry's ou has no PHARMACY row,
            ' and returns one row for each PHARMACY row that matches.
            sSql = sSql & "and PHARMACY.OU_CODE=PHPETTYCASH.OU_CODE "

            cmdAppDB.CommandText = sSql
            cmdAppDB.Parameters.AddWithValue("?", If(pccslno, ""))
            Using dataReader1 As OleDbDataReader = cmdAppDB.ExecuteReader()
                dtTblogDetl.Load(dataReader1)
            End Using
            Return dtTblogDetl
        Catch oExce As Exception

            With objAppSettings

                .SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & oExce.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, oExce, "", "")

            End With
            Return Nothing
        Finally
            cmdAppDB.Dispose()
            conAppDB.Dispose()
        End Try
    End Function

End Class
