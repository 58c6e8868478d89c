' Data-access routines for pharmacy bills and day-close checks, run against an Oracle schema
' through OleDb. Each method opens its own connection from AppSettings and builds SQL with
' positional ? placeholders. Each one binds parameters in the same order the placeholders appear,
' and disposes its command and connection in Finally. No state is shared between the methods, so
' they can be called in any order. On any exception the error is logged through SaveTextToFile,
' and the method returns Nothing or 0 instead of throwing.
Imports FentaVo.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Globalization
Imports System.Reflection
Imports System.Web
Partial Public Class PharmacyDAL


    ''' <summary>
    ''' Returns the non-cancelled bill lines of one patient at one hospital code, within a look-back
    ''' window of days that runs up to the current moment.
    ''' </summary>
    Public Function GetPreviousBillDetls(ByVal ptNo As String, ByVal mhCode As String, ByVal ouCode As String) As DataTable

        Dim appSet As New AppSettings
        Dim con As New Data.OleDb.OleDbCommand
        Dim conn As New Data.OleDb.OleDbConnection
        Dim cls As New ClassDbFunctions
        Dim sCmd As String = ""
        Dim tempDays As Integer
        Dim dtTemp As New DataTable
        Try
            With conn
                .ConnectionString = appSet.GetConnectionString
                .Open()
            End With
            With con
                .Connection = conn
                sCmd = "Select 15 Phn_Prvblviewdays From Phaparam Where Ou_Code = ?"
                .CommandText = sCmd
                .Parameters.AddWithValue("?", If(ouCode, ""))
                ' The scalar from the Phaparam query becomes the number of days to look back. If
                ' no row matches, ExecuteScalar gives Nothing, which VB turns into 0, so the
                ' window shrinks to today only.
                tempDays = .ExecuteScalar()
            End With

            Dim fromdate As String
            Dim todate As String

            ' With tempDays = 7, fromdate is midnight seven days before today and todate is the
            ' current date and time. Both are built as dd/MM/yyyy strings to match the To_Date
            ' masks in the query.
            todate = cls.GetDateString(System.DateTime.Now, "dd/MM/yyyy HH:mm:ss")
            fromdate = cls.GetDateString(System.DateTime.Now.Date.AddDays(-tempDays), "dd/MM/yyyy") & " 00:00:00"


            With con
                sCmd = "Select Pbillmast.Bmc_Cacr , "
                sCmd = sCmd & "  Pbilldetl.Bm_No , "
                sCmd = sCmd & "  To_Char( Pbilldetl.Bmd_Date,'dd/MM/yyyy') Bmd_Date, "
                sCmd = sCmd & "  Nvl(Doctor.Doc_Name,'') Doc_Name, "
                sCmd = sCmd & "  Nvl(Meddesc.Itc_Desc,'') Itc_Desc,  "
                sCmd = sCmd & "  Nvl(Pbilldetl.Bdn_Qty,'0') Bdn_Qty, "
                sCmd = sCmd & "  Nvl(Pbilldetl.Bdn_Loose,'0') Bdn_Loose , "
                sCmd = sCmd & "  Nvl(Pbilldetl.Bdn_Amount,'0.00') Bdn_Amount, "
                sCmd = sCmd & "  Nvl(Users.Usc_Name,'') Usc_Name, "
                sCmd = sCmd & "  Nvl(Pbillmast.Pt_No,'') Pt_No, "
                sCmd = sCmd & "  Pbilldetl.Bmc_Slno, "
                sCmd = sCmd & "  Pbilldetl.It_Code, "
                sCmd = sCmd & "  Nvl(Pbilldetl.Bdn_Retqty,'0') Bdn_Retqty , "
                sCmd = sCmd & "  Nvl(Pbilldetl.Bdn_Retlos,'0') Bdn_Retlos , "
                sCmd = sCmd & "  Pbillmast.Bmc_Cancel "
                sCmd = sCmd & "From Pbillmast, "
                sCmd = sCmd & "  Pbilldetl , "
                sCmd = sCmd & "  Meddesc, "
                sCmd = sCmd & "  Doctor, "
                sCmd = sCmd & "  Users "
                ' The (+) outer joins keep bills that have no doctor or user, and Nvl turns their
                ' names into empty strings. Meddesc is an inner join, so a line whose item code is
                ' missing from Meddesc is dropped.
                sCmd = sCmd & "Where Pbillmast.Bmc_Slno = Pbilldetl.Bmc_Slno "
                sCmd = sCmd & "And Pbillmast.Do_Code = Doctor.Do_Code(+) "
                sCmd = sCmd & "And Pbillmast.Us_Code =Users.Us_Code(+)"
                sCmd = sCmd & "And Pbilldetl.It_Code =Meddesc.It_Code "
                sCmd = sCmd & "And Pbillmast.Pt_No = ? "
                sCmd = sCmd & "And Pbillmast.Mh_Code = ? "
                sCmd = sCmd & "And Pbilldetl.Bmd_Date >= To_Date(?,'dd/MM/yyyy hh24:mi:ss')"
                sCmd = sCmd & "And Pbilldetl.Bmd_Date <= To_Date(?,'dd/MM/yyyy hh24:mi:ss')"
                ' A null cancel flag counts as 'N', so only bills explicitly marked 'Y' are
                ' excluded. Sorting by Bmc_Slno descending puts the highest bill serial first.
                sCmd = sCmd & "And Nvl(Pbillmast.Bmc_Cancel,'N') <> 'Y' "
                sCmd = sCmd & "Order By Pbilldetl.Bmc_Slno Desc"
                .CommandText = sCmd
                ' The same command object still holds the ouCode parameter from the first query.
                ' With positional placeholders, a leftover parameter would shift every value by
                ' one.
                .Parameters.Clear()
                .Parameters.AddWithValue("?", If(ptNo, ""))
                .Parameters.AddWithValue("?", If(mhCode, ""))
                .Parameters.AddWithValue("?", If(fromdate, ""))
                .Parameters.AddWithValue("?", If(todate, ""))
                Using reader As OleDbDataReader = .ExecuteReader()
                    dtTemp.Load(reader)
                End Using

            End With
            Return dtTemp
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must check for it
            ' before reading rows.
            Return Nothing
        Finally
            con.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns bill number, BMC_CACR and the formatted discharge date for bills linked to one
    ''' discharge bill. Optionally the result is narrowed to one bill serial.
    ''' </summary>
    Public Function GetDischargeBilldetlsForAccountPost(ByVal oucode As String, ByVal mhcode As String, ByVal dmcslno As String, Optional ByVal bmcslno As String = "") As DataTable

        Dim conn As New Data.OleDb.OleDbConnection
        Dim cmd As New Data.OleDb.OleDbCommand
        Dim appSetg As New AppSettings
        Dim dtTemp As New DataTable
        Dim sCmdtext As String = ""

        Try

            conn.ConnectionString = appSetg.GetConnectionString()

            conn.Open()
            cmd.Connection = conn
            sCmdtext = "SELECT PBILLMAST.BM_NO, "
            sCmdtext = sCmdtext & "  BMC_CACR, "
            sCmdtext = sCmdtext & "  TO_CHAR(DISBILLMAST.DMD_DATE,'DD/MM/YYYY')DMD_DATE "
            sCmdtext = sCmdtext & "FROM PBILLMAST, "
            sCmdtext = sCmdtext & "  DISBILLMAST "
            sCmdtext = sCmdtext & "WHERE PBILLMAST.DMC_SLNO=DISBILLMAST.DMC_SLNO "
            ' Each placeholder is appended together with its parameter, so the binding order
            ' always follows the text order: dmcslno, mhcode, then bmcslno when it is given.
            sCmdtext = sCmdtext & "AND DISBILLMAST.DMC_SLNO  =? "
            cmd.Parameters.AddWithValue("?", If(dmcslno, ""))
            sCmdtext = sCmdtext & "AND DISBILLMAST.MH_CODE=? "
            cmd.Parameters.AddWithValue("?", If(mhcode, ""))
            ' With the default empty bmcslno, no serial filter is added and every linked bill of
            ' that discharge bill is returned.
            If (bmcslno <> "") Then
                sCmdtext = sCmdtext & "AND PBILLMAST.BMC_SLNO  =? "
                cmd.Parameters.AddWithValue("?", bmcslno)
            End If
            ' Both tables must also share the patient number, and only PBILLMAST rows whose
            ' BMC_CACR is 'I' are kept.
            sCmdtext = sCmdtext & "AND PBILLMAST.PT_NO=DISBILLMAST.PT_NO AND PBILLMAST.BMC_CACR  ='I'  "


            cmd.CommandText = sCmdtext
            Using rdr As OleDbDataReader = cmd.ExecuteReader()
                dtTemp.Load(rdr)
            End Using

            conn.Close()
            Return dtTemp

        Catch ex As Exception
            appSetg.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Counts PHDAYCLOSE rows for the counter and unit whose bill range DAC_FROM_BL to DAC_TO_BL
    ''' contains rfcslno. A result above zero means the serial lies inside at least one recorded
    ''' range.
    ''' </summary>
    Public Function GetPharmacyDayclose(ByVal rfcslno As String, ByVal cncode As String, ByVal oucode As String) As Integer
        Dim appSet As New AppSettings
        Dim conn As New Data.OleDb.OleDbConnection
        Dim oCmd As New Data.OleDb.OleDbCommand
        Dim sCmd As String = ""
        Dim count As Integer = 0
        Try
            conn.ConnectionString = appSet.GetConnectionString()
            conn.Open()
            oCmd.Connection = conn
            sCmd = " select count (*)counts  from PHDAYCLOSE where ? between PHDAYCLOSE.DAC_FROM_BL  "
            sCmd &= "and PHDAYCLOSE.DAC_TO_BL AND PHDAYCLOSE.PC_CNTRCODE =? and ou_code =?  "
            oCmd.CommandText = sCmd
            oCmd.Parameters.AddWithValue("?", If(rfcslno, ""))
            oCmd.Parameters.AddWithValue("?", If(cncode, ""))
            oCmd.Parameters.AddWithValue("?", If(oucode, ""))
            count = oCmd.ExecuteScalar
            Return count
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' An error yields 0, the same value as when no range matches.
            Return 0
        Finally
            oCmd.Dispose()
            conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts the close records that cover a bill or refund serial. The hospital's setting decides
    ''' whether cash-close records for the user are checked or pharmacy day-close ranges for the
    ''' counter are checked.
    ''' </summary>
    Public Function GetUserWiseDayclose(ByVal bmcslno As String, ByVal uscode As String, ByVal cnCode As String, _
                  ByVal ouCode As String, ByVal billdate As Date, Optional ByVal sFrom As String = "") As Integer
        Dim appSet As New AppSettings
        Dim con As New Data.OleDb.OleDbCommand
        Dim conn As New Data.OleDb.OleDbConnection
        Dim sCmd As String = ""
        Dim tempcount As Integer = 0
        Dim dtTemp As New DataTable
        Dim cls As New ClassDbFunctions
        Try
            With conn
                .ConnectionString = appSet.GetConnectionString
                .Open()
            End With

            With con
                .Connection = conn
                sCmd = "Select Nvl(Mhc_Userwisecashclose,'N') Hoc_Userwisecashclose " & _
                       "From Multihospital " & _
                       "Where Mh_Code = ? "
                .CommandText = sCmd
                ' The hospital code comes from the web session, not from a parameter, so this
                ' method needs a live HttpContext with HoCode set.
                .Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))
                ' Nvl makes a missing flag read as 'N'. If no Multihospital row exists, closetype
                ' is Nothing, which is not "Y", so the day-close branch runs.
                Dim closetype As String = .ExecuteScalar
                .Parameters.Clear()
                ' In this branch only uscode, billdate, bmcslno and sFrom are used; cnCode and
                ' ouCode are ignored.
                If closetype = "Y" Then
                    sCmd = "Select Count(*) "
                    sCmd &= "From Cashclosemast,Cashclosedetl "
                    sCmd &= "Where Cashclosemast.Cmc_Slno    = Cashclosedetl.Cmc_Slno "
                    sCmd &= "And Cashclosemast.Us_Code       = ? "
                    ' Only cash-close masters dated on or after the bill date count. sFrom "B" or
                    ' "R" narrows the match to one transaction type, and any other value checks
                    ' all types.
                    sCmd &= "And Cashclosemast.Cmd_Date     >=   To_Date(?, 'dd/mm/yyyy') "
                    If sFrom = "B" Then
                        sCmd &= "And Cashclosedetl.Cdc_Transtype = 'Pharmacy Billing' "
                    ElseIf sFrom = "R" Then
                        sCmd &= "And Cashclosedetl.Cdc_Transtype = 'Pharmacy Refund' "
                    End If
                    sCmd &= "And ? Between Cashclosedetl.Cdc_From_Sl And Cashclosedetl.Cdc_To_Sl"
                    con.CommandText = sCmd
                    con.Parameters.AddWithValue("?", If(uscode, ""))
                    ' The invariant culture keeps the dd/MM/yyyy text stable regardless of the
                    ' server's regional settings, so To_Date can parse it.
                    con.Parameters.AddWithValue("?", billdate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
                    con.Parameters.AddWithValue("?", If(bmcslno, ""))
                    tempcount = con.ExecuteScalar
                Else
                    ' Here uscode and billdate are unused. "B" checks the bill range, "R" checks
                    ' the Dac_From_Mr to Dac_To_Mr range, and any other value matches when the
                    ' serial lies in either range.
                    sCmd = "Select Count(*) From Phdayclose Where (? "
                    If sFrom = "B" Then
                        sCmd &= "Between Phdayclose.Dac_From_Bl And Phdayclose.Dac_To_Bl) "
                    ElseIf sFrom = "R" Then
                        sCmd &= "Between Phdayclose.Dac_From_Mr And Phdayclose.Dac_To_Mr) "
                    Else
                        sCmd &= "Between Phdayclose.Dac_From_Bl And Phdayclose.Dac_To_Bl Or ? Between Phdayclose.Dac_From_Mr And Phdayclose.Dac_To_Mr) "
                    End If
                    sCmd &= "And Phdayclose.Pc_Cntrcode =? And Phdayclose.Ou_Code = ? "
                    con.CommandText = sCmd
                    con.Parameters.AddWithValue("?", If(bmcslno, ""))
                    ' When sFrom is neither "B" nor "R", the query has four placeholders. The
                    ' serial is then bound twice, once for each range, before cnCode and ouCode.
                    If sFrom <> "B" AndAlso sFrom <> "R" Then
                        con.Parameters.AddWithValue("?", If(bmcslno, ""))
                    End If
                    con.Parameters.AddWithValue("?", If(cnCode, ""))
                    con.Parameters.AddWithValue("?", If(ouCode, ""))
                    tempcount = con.ExecuteScalar
                End If
            End With

            Return tempcount
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' As in the other count methods, an error returns 0, the same value as when nothing
            ' covers the serial.
            Return 0
        Finally
            con.Dispose()
            conn.Dispose()
        End Try
    End Function

End Class
