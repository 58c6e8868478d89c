' Reads surgery charges, insurance-coverage checks and hospital-wide settings for outpatient
' billing, using Oracle-style SQL (Nvl, Decode, Sysdate, (+) outer joins) through OleDb. Each
' public method builds its own connection from AppSettings.GetConnectionString, runs one or more
' queries with positional "?" markers, and disposes its command and connection in Finally, so no
' state is kept between calls. Failures are logged through SaveTextToFile. After logging, most
' methods return Nothing, DueAlertParameter rethrows, and ValidationBeforeSave returns a
' dictionary holding only a failure message. GetSurgeryDetails depends on
' AddSurgerySlnoListParameters to turn a comma-separated serial list into one bound value per
' item.
Imports System.Data.OleDb
Imports System.Web


Partial Public Class OPBillDAL

#Region "Surgery"

    ''' <summary>
    ''' Returns one row per doctor resource booked against a surgery serial, with gross, discount,
    ''' net and co-pay amounts forced to 0 when null, sorted by the first selected column (the
    ''' doctor name); returns Nothing after logging any failure.
    ''' </summary>
    Public Function GetSurgeryDoctorDetails(srSlno As String) As DataTable

        Dim cpAppSttings As New AppSettings
        Dim cmmd As New OleDbCommand
        Dim mOraConnection As New OleDbConnection
        Dim ds As DataTable = Nothing
        Dim query As String = ""
        Dim dt As New DataTable

        Try
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()

            cmmd.Connection = mOraConnection

            ' Sr_Slno is bound as a single value, so "In (?)" compares against the whole srSlno
            ' string; a comma list is not expanded here as it is in GetSurgeryDetails.
            query = "Select Initcap(Doc_Name) Doc_Name," & _
                    "Nvl(Srn_Gross,0) Gross, " & _
                    "Nvl(Srn_Discount,0) Discount," & _
                    "Nvl(Srn_Netamount,0) Net," & _
                    "Src_Insured, " & _
                    "Nvl(Srn_Copayper,0) Copayper," & _
                    "Nvl(Srn_Copayamt,0) Copay " & _
                    "From Patsurgeryresourcesdetl,Doctor " & _
                    "Where Patsurgeryresourcesdetl.Do_Code = Doctor.Do_Code " & _
                    "And Sr_Slno In (?) Order By 1"

            cmmd.CommandText = query
            ' A Nothing argument is replaced by an empty string, so AddWithValue always receives a
            ' String value.
            cmmd.Parameters.AddWithValue("@SrSlno", If(srSlno, ""))
            Using reader As OleDbDataReader = cmmd.ExecuteReader
                dt.Load(reader)
            End Using
            ds = dt
            Return ds

        Catch ex As Exception
            ' The log text reads HttpContext.Current.Request.RawUrl, so these methods expect to
            ' run inside a web request; the same pattern repeats in every Catch below.
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after the Return in Try as well as after Catch, so the command and
            ' connection are released on every path.
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns procedure-category lines for one or more surgery serials, skipping cancelled lines
    ''' (Src_Cancel defaulting to 'N') and lines whose amount is null, zero or negative. Amount is
    ''' gross minus discount, e.g. Srn_Amount 1000 with Srn_Discount 150 gives Gross 1000, Discount
    ''' 150, Amount 850. Scheme defaults to 'N' and all tax and tax-split columns default to 0.
    ''' </summary>
    Public Function GetSurgeryDetails(srSlno As String) As DataTable

        Dim cpAppSttings As New AppSettings
        Dim cmmd As New OleDbCommand
        Dim mOraConnection As New OleDbConnection
        Dim ds As DataTable = Nothing
        Dim query As String = ""
        Dim dt As New DataTable

        Try
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()

            cmmd.Connection = mOraConnection

            ' AddSurgerySlnoListParameters runs while this string is built, adding its parameters
            ' to cmmd before CommandText is set; it is the only parameter source for this command,
            ' so marker order and parameter order stay aligned.
            query = "Select Sr_Slno,Procategory.Pc_Code,Initcap(Procategory.Pcc_Desc) Pcc_Desc," & _
                    "Nvl(Srn_Amount,0) Gross, " & _
                    "(Nvl(Srn_Amount,0) - Nvl(Srn_Discount,0)) Amount,Nvl(Srn_Discount,0) Discount, " & _
                    "Nvl(Rpn_Copaymentper,0) Copayper, Nvl(Rpn_Copayment,0) Copayment," & _
                    "Nvl(Rpc_Scheme,'N') Scheme, " & _
                    "Nvl(Psn_Tottaxch,0) Taxch,Nvl(Psn_Tottaxcr,0) Taxcr, " & _
                    "Nvl(Patsurdetl.Psn_Tottaxsplit1,0) Taxsplit1,Nvl(Patsurdetl.Psn_Tottaxsplit2,0) Taxsplit2, " & _
                    "Nvl(Patsurdetl.Psn_Taxsplit1ch,0) Taxsplit1ch,Nvl(Patsurdetl.Psn_Taxsplit2ch,0) Taxsplit2ch, " & _
                    "Nvl(Patsurdetl.Psn_Taxsplit1cr,0) Taxsplit1cr,Nvl(Patsurdetl.Psn_Taxsplit2cr,0) Taxsplit2cr " & _
                    "From Patsurdetl,Procategory Where Patsurdetl.Pc_Code = Procategory.Pc_Code" & _
                    " And Nvl(Patsurdetl.Src_Cancel,'N') = 'N' " & _
                    "And Patsurdetl.Sr_Slno In (" & AddSurgerySlnoListParameters(cmmd, srSlno) & ") " & _
                    "And Nvl(Srn_Amount,0) > 0 Order By Pcc_Desc"

            cmmd.CommandText = query
            ' A Nothing srSlno makes Split throw inside the helper, which lands in the Catch below
            ' and yields Nothing.
            Using reader As OleDbDataReader = cmmd.ExecuteReader
                dt.Load(reader)
            End Using
            ds = dt
            Return ds

        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Splits a comma list, trims each item, strips one pair of enclosing single quotes, binds each
    ''' item as its own parameter and returns matching markers. Example: "'A1', 'B2',C3" binds A1,
    ''' B2 and C3 and returns "?,?,?". An empty string still yields one item, so one empty parameter
    ''' and a single "?" are produced.
    ''' </summary>
    Private Shared Function AddSurgerySlnoListParameters(cmd As OleDbCommand, values As String) As String
        Dim placeholders As New List(Of String)
        Dim index As Integer = 0
        For Each item As String In values.Split(","c)
            Dim value As String = item.Trim()
            ' The length check keeps a lone "'" from being treated as quoted; it both starts and
            ' ends with a quote, and Substring(1, -1) would throw.
            If value.Length >= 2 AndAlso value.StartsWith("'") AndAlso value.EndsWith("'") Then
                value = value.Substring(1, value.Length - 2)
            End If
            ' OleDb binds "?" markers by position, so the numbered names only keep the labels
            ' distinct; the call order is what matches each value to its marker.
            cmd.Parameters.AddWithValue("@SrSlno" & index.ToString(), value)
            placeholders.Add("?")
            index += 1
        Next
        Return String.Join(",", placeholders)
    End Function

#End Region

#Region "Pre-Auth Validations"

    ''' <summary>
    ''' Checks a visit's insurance before a bill is saved and returns keys msg, limit, incclaim and
    ''' appvalid. The first insurance row linked to the visit and patient drives two coverage
    ''' checks, one for the primary serial and one for the top-up serial. Each check counts matching
    ''' active, in-date policies. The message starts as "success", and each later failing check
    ''' overwrites it, so if both policies fail, msg reports the top-up failure. In edit mode a
    ''' non-empty consolidation status overrides both.
    ''' </summary>
    Public Function ValidationBeforeSave(vscSlno As String, ptNo As String, opcslno As String, editmode As String) As Dictionary(Of String, String)
        Dim Qry As String = ""
        Dim cpAppSttings As New AppSettings
        Dim cmmd As New OleDbCommand
        Dim mOraConnection As New OleDbConnection
        Dim count As Integer
        Dim quotestatus, anlstatus As String
        Dim dt As New DataTable
        Dim tokenno As String
        Dim status As String = "success"

        ' Stays 0 when no insurance row exists or Ind_Maxlimit is null, and that 0 is what "limit"
        ' returns.
        Dim prelimit As Double
        Dim resultValues As New Dictionary(Of String, String)

        Try

            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()
            cmmd.Connection = mOraConnection

            ' Only dt.Rows(0) is read below; any further insurance rows for the visit are ignored.
            Qry = "Select Ins_Slno,Ptc_Copayded_Insslno,Ind_Maxlimit,In_Code From Patinsurance Where Ins_Slno In (Select Ins_Slno From Visitkey Where Vsc_Slno = ? And Pt_No = ?)"

            cmmd.CommandText = Qry
            ' The same command object is reused for every query in this method, so parameters are
            ' cleared before each new statement.
            cmmd.Parameters.Clear()
            cmmd.Parameters.AddWithValue("@VscSlno", If(vscSlno, ""))
            cmmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))
            Using reader As OleDbDataReader = cmmd.ExecuteReader()
                dt.Load(reader)
            End Using

            ' Read before the row check, so "appvalid" is filled even when the visit has no
            ' insurance row.
            Qry = "Select Nvl(Hoc_Insapprovalcodedoublevalid,'N') Valid From Hospital "
            cmmd.Parameters.Clear()
            cmmd.CommandText = Qry
            quotestatus = cmmd.ExecuteScalar

            If dt.Rows.Count > 0 Then

                ' The insurer's claim flag feeds "incclaim"; when Ins_Slno is null this lookup is
                ' skipped and tokenno stays Nothing.
                If IsDBNull(dt.Rows(0).Item("Ins_Slno")) = False Then
                    Qry = "Select Nvl(Inc_Claim,'N') Inc_Claim From Insurancemaster Where In_Code = ?"
                    cmmd.Parameters.Clear()
                    cmmd.Parameters.AddWithValue("@InCode", dt.Rows(0).Item("In_Code").ToString)
                    cmmd.CommandText = Qry
                    tokenno = cmmd.ExecuteScalar
                End If

                If IsDBNull(dt.Rows(0).Item("Ind_Maxlimit")) = False Then
                    prelimit = Convert.ToDouble(dt.Rows(0).Item("Ind_Maxlimit"))
                End If

                If IsDBNull(dt.Rows(0).Item("Ins_Slno")) = False Then
                    ' A missing "Multi" setting counts as "N". The test below is case-sensitive,
                    ' so any other value, even "n", takes the union branch.
                    Dim multipleInsAllow As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
                    If (IsNothing(multipleInsAllow)) Then
                        multipleInsAllow = "N"
                    End If

                    ' Central-hospital status only matters in the single-query branch, where a "Y"
                    ' adds hospital-code filters.
                    Qry = "Select Hoc_Centralhospital From Hospital"
                    cmmd.Parameters.Clear()
                    cmmd.CommandText = Qry
                    Dim isCentralHospital = Convert.ToString(cmmd.ExecuteScalar())

                    If (multipleInsAllow = "N") Then

                        ' Counts active-insurer policies for this serial and patient whose
                        ' Ind_Pfdate to Ind_Pto range covers Sysdate; the (+) join keeps policies
                        ' that have no TPA.
                        Qry = "Select Count(*) From Patinsurance,Insurancemaster,Policymaster, Tpamaster " & _
                "Where Patinsurance.In_Code = Insurancemaster.In_Code And Patinsurance.In_Code = Policymaster.In_Code " & _
                "And Patinsurance.Po_Code = Policymaster.Po_Code And Patinsurance.Tp_Code = Tpamaster.Tp_Code(+) " & _
                "And Nvl(Insurancemaster.Inc_Status,'N')='Y' And Patinsurance.Ins_Slno  = ? " & _
                "And Pt_No = ? And Sysdate Between Ind_Pfdate And Ind_Pto "
                        ' These two values fill the serial and patient markers in text order; the
                        ' optional hospital markers are appended after them, in both text and
                        ' parameters.
                        cmmd.Parameters.AddWithValue("@InsSlno", dt.Rows(0).Item("Ins_Slno").ToString)
                        cmmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))

                        If (Convert.ToString(isCentralHospital) = "Y") Then
                            Qry += " And Policymaster.Mh_Code = ? "
                            ' The session's HoCode fills both hospital filters; a missing session
                            ' value binds an empty string.
                            cmmd.Parameters.AddWithValue("@MhCode", If(HttpContext.Current.Session("HoCode"), ""))
                            Qry += " And Patinsurance.Ptc_Mhcode = ? "
                            cmmd.Parameters.AddWithValue("@PtcMhcode", If(HttpContext.Current.Session("HoCode"), ""))
                        End If

                    Else

                        ' Sums two counts: policies through an active TPA (Tp_Code not null), and
                        ' direct insurer policies with no TPA and an active insurer. Both counts
                        ' are limited to the session hospital and to a date range covering
                        ' Sysdate.
                        Qry = "SELECT SUM(COUNT) " + _
"FROM " + _
"  (SELECT COUNT(*) COUNT " + _
"  FROM Patinsurance, " + _
"    Policymaster, " + _
"    Tpamaster " + _
"  WHERE Patinsurance.Tp_Code       = Policymaster.Tp_Code " + _
"  AND Patinsurance.Po_Code         = Policymaster.Po_Code " + _
"  AND Patinsurance.Tp_Code         = Tpamaster.Tp_Code " + _
            "  AND Policymaster.Mh_Code         = Patinsurance.Ptc_Mhcode " + _
"  AND NVL(Tpamaster.Tpa_Status,'N')= 'Y' " + _
"  AND Patinsurance.Tp_Code        IS NOT NULL "

                        ' Each marker is appended in the same step as its parameter, which keeps
                        ' positional binding correct as the text grows.
                        Qry += "  AND Patinsurance.Ins_Slno        = ?"
                        cmmd.Parameters.AddWithValue("@InsSlno", dt.Rows(0).Item("Ins_Slno").ToString)
                        Qry += "  AND Pt_No                        = ? "
                        cmmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))

                        Qry += "  AND Policymaster.Mh_Code = ? "
                        cmmd.Parameters.AddWithValue("@MhCode", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Patinsurance.Ptc_Mhcode = ? "
                        cmmd.Parameters.AddWithValue("@PtcMhcode", If(HttpContext.Current.Session("HoCode"), ""))

                        Qry += "  AND Sysdate BETWEEN Ind_Pfdate AND Ind_Pto " + _
"  UNION ALL " + _
"  SELECT COUNT(*) COUNT " + _
"  FROM Patinsurance, " + _
"    Insurancemaster, " + _
"    Policymaster " + _
"  WHERE Patinsurance.In_Code             = Insurancemaster.In_Code " + _
"  AND Patinsurance.In_Code               = Policymaster.In_Code " + _
"  AND Patinsurance.Po_Code               = Policymaster.Po_Code " + _
"  AND NVL(Insurancemaster.Inc_Status,'N')= 'Y' " + _
            "  AND Patinsurance.Tp_Code              IS NULL " + _
            "  AND Policymaster.Mh_Code               = Patinsurance.Ptc_Mhcode "

                        ' In the second union branch the hospital markers come before serial and
                        ' patient, so the parameters are added in that order; swapping either side
                        ' would bind values to the wrong markers.
                        Qry += "  AND Policymaster.Mh_Code = ? "
                        cmmd.Parameters.AddWithValue("@MhCode2", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Patinsurance.Ptc_Mhcode = ? "
                        cmmd.Parameters.AddWithValue("@PtcMhcode2", If(HttpContext.Current.Session("HoCode"), ""))

                        Qry += "  AND Patinsurance.Ins_Slno              = ? "
                        cmmd.Parameters.AddWithValue("@InsSlno2", dt.Rows(0).Item("Ins_Slno").ToString)
                        Qry += "  AND Pt_No                              = ? "
                        cmmd.Parameters.AddWithValue("@PtNo2", If(ptNo, ""))

                        Qry += "  AND Sysdate BETWEEN Ind_Pfdate AND Ind_Pto   )"
                    End If

                    cmmd.CommandText = Qry
                    ' The scalar is converted to Integer; zero matching policies in every counted
                    ' branch marks the primary policy as not covered.
                    count = cmmd.ExecuteScalar
                    If count = 0 Then
                        status = "Insurance policy is not covered"
                    End If


                End If

                ' Repeats the coverage check for the top-up serial held in Ptc_Copayded_Insslno,
                ' with the same branch rules and parameter ordering; a failure here replaces any
                ' primary-policy message.
                If IsDBNull(dt.Rows(0).Item("Ptc_Copayded_Insslno")) = False Then

                    Dim multipleInsAllow As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
                    If (IsNothing(multipleInsAllow)) Then
                        multipleInsAllow = "N"
                    End If

                    Qry = "Select Hoc_Centralhospital From Hospital"
                    ' Clearing is required because the previous check left four to eight
                    ' parameters on the command.
                    cmmd.Parameters.Clear()
                    cmmd.CommandText = Qry
                    Dim isCentralHospital = Convert.ToString(cmmd.ExecuteScalar())

                    If (multipleInsAllow = "N") Then

                        Qry = "Select Count(*) From Patinsurance,Insurancemaster,Policymaster, Tpamaster " & _
                    "Where Patinsurance.In_Code = Insurancemaster.In_Code And Patinsurance.In_Code = Policymaster.In_Code " & _
                    "And Patinsurance.Po_Code = Policymaster.Po_Code And Patinsurance.Tp_Code = Tpamaster.Tp_Code(+) " & _
                    "And Nvl(Insurancemaster.Inc_Status,'N')='Y' And Patinsurance.Ins_Slno  = ? " & _
                    "And Pt_No = ? And Sysdate Between Ind_Pfdate And Ind_Pto "
                        cmmd.Parameters.AddWithValue("@InsSlno", dt.Rows(0).Item("Ptc_Copayded_Insslno").ToString)
                        cmmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))

                        If (Convert.ToString(isCentralHospital) = "Y") Then
                            Qry += " And Policymaster.Mh_Code = ? "
                            cmmd.Parameters.AddWithValue("@MhCode", If(HttpContext.Current.Session("HoCode"), ""))
                            Qry += " And Patinsurance.Ptc_Mhcode = ? "
                            cmmd.Parameters.AddWithValue("@PtcMhcode", If(HttpContext.Current.Session("HoCode"), ""))
                        End If

                    Else

                        Qry = "SELECT SUM(COUNT) " + _
"FROM " + _
"  (SELECT COUNT(*) COUNT " + _
"  FROM Patinsurance, " + _
"    Policymaster, " + _
"    Tpamaster " + _
"  WHERE Patinsurance.Tp_Code       = Policymaster.Tp_Code " + _
"  AND Patinsurance.Po_Code         = Policymaster.Po_Code " + _
"  AND Patinsurance.Tp_Code         = Tpamaster.Tp_Code " + _
            "  AND Policymaster.Mh_Code         = Patinsurance.Ptc_Mhcode " + _
"  AND NVL(Tpamaster.Tpa_Status,'N')= 'Y' " + _
"  AND Patinsurance.Tp_Code        IS NOT NULL "

                        Qry += "  AND Patinsurance.Ins_Slno        = ?"
                        cmmd.Parameters.AddWithValue("@InsSlno", dt.Rows(0).Item("Ptc_Copayded_Insslno").ToString)
                        Qry += "  AND Pt_No                        = ? "
                        cmmd.Parameters.AddWithValue("@PtNo", If(ptNo, ""))
                        Qry += "  AND Policymaster.Mh_Code = ? "
                        cmmd.Parameters.AddWithValue("@MhCode", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Patinsurance.Ptc_Mhcode = ? "
                        cmmd.Parameters.AddWithValue("@PtcMhcode", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Sysdate BETWEEN Ind_Pfdate AND Ind_Pto " + _
                "  UNION ALL " + _
                "  SELECT COUNT(*) COUNT " + _
                        "  FROM Patinsurance, " + _
                        "    Insurancemaster, " + _
                        "    Policymaster " + _
                        "  WHERE Patinsurance.In_Code             = Insurancemaster.In_Code " + _
                        "  AND Patinsurance.In_Code               = Policymaster.In_Code " + _
                        "  AND Patinsurance.Po_Code               = Policymaster.Po_Code " + _
                        "  AND NVL(Insurancemaster.Inc_Status,'N')= 'Y' " + _
                        "  AND Patinsurance.Tp_Code              IS NULL " + _
                        "  AND Policymaster.Mh_Code               = Patinsurance.Ptc_Mhcode "

                        Qry += "  AND Policymaster.Mh_Code = ? "
                        cmmd.Parameters.AddWithValue("@MhCode2", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Patinsurance.Ptc_Mhcode = ? "
                        cmmd.Parameters.AddWithValue("@PtcMhcode2", If(HttpContext.Current.Session("HoCode"), ""))
                        Qry += "  AND Patinsurance.Ins_Slno              = ? "
                        cmmd.Parameters.AddWithValue("@InsSlno2", dt.Rows(0).Item("Ptc_Copayded_Insslno").ToString)
                        Qry += "  AND Pt_No                              = ? "
                        cmmd.Parameters.AddWithValue("@PtNo2", If(ptNo, ""))
                        Qry += "  AND Sysdate BETWEEN Ind_Pfdate AND Ind_Pto   )"

                    End If

                    cmmd.CommandText = Qry
                    count = cmmd.ExecuteScalar
                    If count = 0 Then
                        status = "Topup Insurance policy is not covered"
                    End If

                End If

            End If


            ' Only edit mode "E" consults CheckConsolidateStatus; any non-empty answer becomes the
            ' final message, taking precedence over the insurance results.
            If editmode = "E" Then

                anlstatus = CheckConsolidateStatus(opcslno, "C")
                If (anlstatus <> "") Then
                    status = anlstatus
                End If

            End If

            ' The values are stored as strings: prelimit 50000 becomes "50000", and incclaim or
            ' appvalid may hold Nothing.
            resultValues.Add("msg", status)
            resultValues.Add("limit", prelimit)
            resultValues.Add("incclaim", tokenno)
            resultValues.Add("appvalid", quotestatus)

            Return resultValues

        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' After a failure only "msg" is present, so callers must not assume the other three
            ' keys exist.
            resultValues.Add("msg", "Failed to fetch data")

            Return resultValues
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function


#End Region

#Region "Due Alertを取得する項目"

    ''' <summary>
    ''' Returns the hospital's due-alert flag, with null read as 'N'. Unlike the other readers here,
    ''' it rethrows a wrapped exception after logging instead of returning Nothing.
    ''' </summary>
    Public Function DueAlertParameter() As String
        Dim cpAppSttings As New AppSettings
        Dim mOraConnection As New OleDbConnection
        Dim cmmd As New OleDbCommand
        Dim query As String = ""
        Dim DueAlert, result As String

        Try
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()

            cmmd.Connection = mOraConnection

            query = "Select Nvl(Hoc_Due,'N') Hoc_Due From Hospital "
            cmmd.CommandText = query
            DueAlert = cmmd.ExecuteScalar
            mOraConnection.Close()

            result = DueAlert
            Return result
        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function

#End Region


#Region "Get Currency"
    ''' <summary>
    ''' Returns the Hospital table's currency and coin-notation columns as a DataTable, or Nothing
    ''' after logging a failure.
    ''' </summary>
    Public Function GetCurrencyAsDt() As DataTable

        Dim Qry As String = ""
        Dim cpAppSttings As New AppSettings
        Dim cmmd As OleDbCommand
        Dim mOraConnection As OleDbConnection
        Dim ds As DataTable = Nothing

        Try
            ' The connection, command and table are created inside Try, so a failure here is
            ' logged through the same Catch as a query failure.
            mOraConnection = New OleDbConnection
            cmmd = New OleDbCommand
            ds = New DataTable
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString
            mOraConnection.Open()
            cmmd.Connection = mOraConnection

            Qry = " SELECT HOSPITAL.CURRANCY,HOSPITAL.COINNOTATION FROM HOSPITAL"

            cmmd.CommandText = Qry

            Using dr As OleDbDataReader = cmmd.ExecuteReader
                ds.Load(dr)
            End Using
            Return ds
        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Currencynotation value from the first Hospital row via ExecuteScalar, or Nothing
    ''' after logging a failure.
    ''' </summary>
    Public Function GetCurrencyNotation() As String
        Dim Qry As String = ""
        Dim cpAppSttings As New AppSettings
        Dim mOraConnection As New OleDbConnection
        Dim cmmd As New OleDbCommand
        Dim result, currencynotation As String

        Try
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()

            cmmd.Connection = mOraConnection

            Qry = "Select Nvl(Currencynotation,'') Currencynotation From Hospital"
            cmmd.CommandText = Qry
            currencynotation = cmmd.ExecuteScalar

            result = currencynotation
            Return result
        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function


#End Region

    ''' <summary>
    ''' Lists the non-cancelled bills for one visit, oldest date first and then by bill number.
    ''' Decode turns Opc_Cacr 'R', 'C' and 'M' into Credit, Cash and Complimentary; any other code
    ''' gives a null Billtype.
    ''' </summary>
    Public Function GetConsolidateBillAgVisit(vscSlno As String) As DataTable

        Dim cpAppSttings As New AppSettings
        Dim cmmd As New OleDbCommand
        Dim mOraConnection As New OleDbConnection
        Dim ds As DataTable = Nothing
        Dim query As String = ""
        Dim dt As New DataTable

        Try
            mOraConnection.ConnectionString = cpAppSttings.GetConnectionString()
            mOraConnection.Open()

            cmmd.Connection = mOraConnection

            query = "Select Opc_Slno,Op_No,Opd_Date,Decode(Opc_Cacr,'R','Credit','C','Cash','M','Complimentary') Billtype From Opbillmast Where Op_Vistno = ? And Nvl(Opn_Cancel,'N') = 'N' order by Opd_Date ,Op_No "

            cmmd.CommandText = query
            ' A Nothing visit serial is bound as an empty string, so the command still receives a
            ' String value.
            cmmd.Parameters.AddWithValue("@VscSlno", If(vscSlno, ""))
            Using reader As OleDbDataReader = cmmd.ExecuteReader
                dt.Load(reader)
            End Using
            ds = dt
            Return ds

        Catch ex As Exception
            cpAppSttings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl + " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmmd.Dispose()
            mOraConnection.Dispose()
        End Try
    End Function

End Class
