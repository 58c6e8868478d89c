' Five lookup queries are added to the RegistrationDAL class, written in Oracle SQL (Nvl, Trunc,
' Sysdate, To_Date). They fetch mandatory registration fields, a path setting, procedure tax
' details, the clinic session for a time, and the next visit serial number. Each method opens and
' disposes its own OleDb connection from AppSettings, so calls share no state other than the
' hospital code read from the web session. OleDb binds "?" placeholders by position and ignores
' parameter names, so every AddWithValue order must match placeholder order. Failures are logged
' through SaveTextToFile and rethrown wrapped, except in GetSerialNo, which returns a number
' instead.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization

Partial Public Class RegistrationDAL

#Region "For Advocate&NBV captures fields "

    ''' <summary>
    ''' Returns one row per field flagged as required for module 'OP' on the given screen and the
    ''' session's hospital. Nvl turns a null Mdc_Req into 'N', so only rows explicitly set to 'Y'
    ''' are returned, and Initcap title-cases the description into the Fielddesc column.
    ''' </summary>
    Public Function GetMandatoryFieldList(screen As String) As DataTable
        Dim appSetting = New AppSettings
        Dim SQL As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            SQL.ConnectionString = appSetting.GetConnectionString()
            SQL.Open()
            objCmd.Connection = SQL
            strSql = "Select Mdc_Field,Initcap(Mdc_Fielddesc) Fielddesc,MDC_SCREEN From Mandatoryfields " & _
                     "Where Nvl(Mdc_Req,'N') = 'Y' And Mdc_Module = 'OP' And MDC_SCREEN = ? And  MDC_MHCODE=? "
            objCmd.CommandText = strSql
            ' The screen value must be added before HoCode because the placeholders are bound by
            ' position. A null screen is replaced so AddWithValue always receives a string.
            objCmd.Parameters.AddWithValue("Screen", If(screen, ""))
            ' Convert.ToString returns an empty string rather than throwing when the session has
            ' no HoCode entry.
            objCmd.Parameters.AddWithValue("HoCode", Convert.ToString(HttpContext.Current.Session("HoCode")))
            Using objDR As OleDbDataReader = objCmd.ExecuteReader
                dt.Load(objDR)
            End Using
            ' Close runs only on success; the Finally block still disposes the connection and
            ' command when the query throws.
            SQL.Close()
            Return dt
        Catch ex As Exception
            ' Logs the class name, the method name, the message and the requesting URL. This needs
            ' HttpContext.Current to be present, as do the session reads above.
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers receive a generic "Failed" exception; the database error is available only
            ' through InnerException.
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            SQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads Hoc_Hmsspath from Hospital with no filter, so when there are several rows,
    ''' ExecuteScalar returns the first column of whichever row comes first.
    ''' </summary>
    Public Function GetHmsPath() As String
        Dim appSetting = New AppSettings
        Dim SQL As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim strSql As String = ""
        Dim result As String
        Try
            SQL.ConnectionString = appSetting.GetConnectionString()
            SQL.Open()
            objCmd.Connection = SQL
            strSql = "Select Hoc_Hmsspath From Hospital"
            objCmd.CommandText = strSql
            ' With no rows, ExecuteScalar gives Nothing, and concatenating with "" turns that into
            ' an empty string rather than a null result.
            result = objCmd.ExecuteScalar & ""
            SQL.Close()
            Return result
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            SQL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the VW_OPPARAM row for the session hospital. For each of its five procedure codes
    ''' (Advcode, Splcode, Regcode, Mlccode, Rencode), it adds four columns: tax code, tax
    ''' description, sale percent and tax split percent. Each value is looked up by a correlated
    ''' scalar subquery against Vw_Prodescription, joined to Tax on Pdc_Taxcode = Tx_Code for the
    ''' description and percent.
    ''' </summary>
    Public Function GetprocedureTaxDetails() As DataTable
        Dim appSetting = New AppSettings
        Dim SQL As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""

        Try
            SQL.ConnectionString = appSetting.GetConnectionString()
            SQL.Open()
            objCmd.Connection = SQL
            ' Nvl defaults each missing value: most tax codes become '', while Mlc_Taxcode and
            ' every name and percent column become '0'. The Mlc description comes back under the
            ' alias Reg_Mlcname. There are 20 subqueries, each with one Mh_Code placeholder, plus
            ' the outer MH_CODE filter, giving 21 placeholders.
            strSql = "Select Nvl((Select Vw_Prodescription.Pdc_Taxcode From Vw_Prodescription Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Advcode And Vw_Prodescription.Mh_Code = ?),'') Adv_Taxcode, " & _
                    "Nvl((Select Txc_Desc From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Advcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Adv_Taxname, " & _
                    "Nvl((Select Txn_Salper From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Advcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Adv_Taxper, " & _
                    "Nvl((Select Pdn_Taxsplitper From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Advcode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Adv_Taxsplitper, " & _
                        "Nvl((Select Vw_Prodescription.Pdc_Taxcode From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Splcode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'') Spl_Taxcode, " & _
                    "Nvl((Select Txc_Desc From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Splcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Spl_Taxname, " & _
                    "Nvl((Select Txn_Salper From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Splcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Spl_Taxper, " & _
                    "Nvl((Select Pdn_Taxsplitper From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Splcode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Spl_Taxsplitper, " & _
                        "Nvl((Select Vw_Prodescription.Pdc_Taxcode From Vw_Prodescription " & _
                "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Regcode " & _
                "And Vw_Prodescription.Mh_Code = ?),'') Reg_Taxcode, " & _
                    "Nvl((Select Txc_Desc From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Regcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Reg_Taxname, " & _
                    "Nvl((Select Txn_Salper From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Regcode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Reg_Taxper, " & _
                    "Nvl((Select Pdn_Taxsplitper From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Regcode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Reg_Taxsplitper, " & _
                         "Nvl((Select Vw_Prodescription.Pdc_Taxcode From Vw_Prodescription " & _
                        "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Mlccode " & _
                        "And Vw_Prodescription.Mh_Code = ?),'0') Mlc_Taxcode, " & _
                         "Nvl((Select Txc_Desc From Tax,Vw_Prodescription " & _
                        "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Mlccode " & _
                        "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                        "And Vw_Prodescription.Mh_Code = ?),'0') Reg_Mlcname, " & _
                        "Nvl((Select Txn_Salper From Tax,Vw_Prodescription " & _
                        "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Mlccode " & _
                        "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                        "And Vw_Prodescription.Mh_Code = ?),'0') Mlc_Taxper, " & _
                        "Nvl((Select Pdn_Taxsplitper From Vw_Prodescription " & _
                        "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Mlccode " & _
                        "And Vw_Prodescription.Mh_Code = ?),'0') Mlc_Taxsplitper, " & _
                        "Nvl((Select Vw_Prodescription.Pdc_Taxcode From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Rencode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'') Regren_Taxcode, " & _
                    "Nvl((Select Txc_Desc From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Rencode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Regren_Taxname, " & _
                    "Nvl((Select Txn_Salper From Tax,Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Rencode " & _
                    "And Vw_Prodescription.Pdc_Taxcode = Tax.Tx_Code " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Regren_Taxper , " & _
                    "Nvl((Select Pdn_Taxsplitper From Vw_Prodescription " & _
                    "Where Vw_Prodescription.Pd_Code = VW_OPPARAM.Opc_Rencode " & _
                    "And Vw_Prodescription.Mh_Code = ?),'0') Regren_Taxsplitper " & _
                    "From VW_OPPARAM where MH_CODE=?"

            objCmd.CommandText = strSql
            Dim hoCode As String = Convert.ToString(HttpContext.Current.Session("HoCode"))
            ' The loop count must equal the number of "?" in the query above (20 subqueries plus
            ' one outer filter). Adding or removing a subquery means changing 21, or binding
            ' fails. Every placeholder receives the same hospital code.
            For paramIndex As Integer = 1 To 21
                objCmd.Parameters.AddWithValue("HoCode" & paramIndex, hoCode)
            Next
            Using objDR As OleDbDataReader = objCmd.ExecuteReader
                dt.Load(objDR)
            End Using
            SQL.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            SQL.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Without a session code, this finds the Csession rows whose start and end time window
    ''' contains the given time of day. With a code, it simply looks that session up by Cs_Code.
    ''' </summary>
    Public Function GetSessionForAppointment(time As String, Optional csCode As String = "") As DataTable
        Dim appSetting = New AppSettings
        Dim SQL As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim dt As New DataTable
        Dim strSql As String = ""
        Try
            SQL.ConnectionString = appSetting.GetConnectionString()
            SQL.Open()
            objCmd.Connection = SQL

            strSql = "Select Cs_Code,Csc_Desc From Csession "

            ' In VB, a Nothing csCode also compares equal to "", so it takes the time-based branch
            ' as well.
            If csCode = "" Then
                ' The time string is appended to today's date and parsed as hh24:mi:ss, so it must
                ' look like "09:15:00". Csn_Stime and Csn_Etime keep only their time of day,
                ' re-based onto today. Example: "09:15:00" against a 09:00:00 to 13:00:00 session
                ' matches, and Between is inclusive, so 13:00:00 also matches. A window whose end
                ' is earlier than its start, such as 22:00:00 to 02:00:00, gives an empty range.
                strSql = strSql & "Where To_Date(To_Char(Trunc(Sysdate), 'dd/mm/yyyy') || ' ' || ?, 'dd/MM/yyyy hh24:mi:ss') Between " & _
                    "To_Date(To_Char(Trunc(Sysdate), 'dd/mm/yyyy') || ' ' || To_Char(Csn_Stime,'HH24:MI:SS'), 'dd/MM/yyyy hh24:mi:ss') And " & _
              "To_Date(To_Char(Trunc(Sysdate), 'dd/mm/yyyy') || ' ' || To_Char(Csn_Etime,'HH24:MI:SS'), 'dd/MM/yyyy hh24:mi:ss')"
                objCmd.Parameters.AddWithValue("Time", If(time, ""))
            Else
                strSql = strSql & "Where Cs_Code = ?"
                objCmd.Parameters.AddWithValue("CsCode", csCode)
            End If

            objCmd.CommandText = strSql
            Using objDR As OleDbDataReader = objCmd.ExecuteReader
                dt.Load(objDR)
            End Using
            SQL.Close()
            Return dt
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                     " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            objCmd.Dispose()
            SQL.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Computes the next serial number for a doctor on a date. It takes the larger of two values:
    ''' the highest serial already recorded in Visitdetl that day, and the total appointment slots
    ''' scheduled for that doctor, hospital and OPD. It then adds one.
    ''' </summary>
    Public Function GetSerialNo(do_date As Date, doc_mhcode As String, opdccode As String, docode As String) As Integer
        Dim appSetting = New AppSettings
        Dim SQL As System.Data.OleDb.OleDbConnection = New System.Data.OleDb.OleDbConnection()
        Dim objCmd As System.Data.OleDb.OleDbCommand = New System.Data.OleDb.OleDbCommand()
        Dim dt As New List(Of UserGroupDto)
        Dim result As Integer = 0
        Dim serialno As Integer = 0
        Dim strSql As String = ""
        Try


            SQL.ConnectionString = appSetting.GetConnectionString()
            SQL.Open()
            objCmd.Connection = SQL
            ' The date is formatted with the invariant culture into a dd/MM/yyyy literal, so the
            ' server's culture cannot change it. Trunc drops the time part of Vsd_Date. This query
            ' filters on doctor and date only, not on hospital.
            strSql = "Select Nvl(Max(Vsn_Serialno),0) From Visitdetl Where Do_Code = ? And Trunc(Vsd_Date) = to_date('" & do_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy') "
            objCmd.CommandText = strSql
            objCmd.Parameters.AddWithValue("DoCode", If(docode, ""))
            ' Nvl makes a day with no visits return 0 instead of null.
            serialno = objCmd.ExecuteScalar


            ' Slots per schedule are worked out as follows. Oracle date differences are in days,
            ' so multiplying by 24 gives hours and then by 60 gives minutes. Minutes minus the
            ' break, divided by the slot duration, plus one, gives the count. Example: consulting
            ' 09:00 to 13:00 (4 h), break 11:00 to 11:30 (0.5 h), duration 15 gives 3.5*60/15+1 =
            ' 15. A null duration counts as 1 minute. All matching schedules are summed.
            strSql = "Select Nvl(Sum(((((24 * (Dod_Con_To - Dod_Con_From)) - (24 *  (Dod_Break_To-Dod_Break_From))) * 60 ) / Nvl(Don_Duration,1)) + 1),0) Breakhrs From Docappschedulemast Where Doc_Slno In "
            strSql = strSql & "(SELECT docappschedulemast.doc_slno "
            strSql = strSql & "FROM docappschedulemast, docappscheduledetl, Opdmaster WHERE docappschedulemast.doc_slno = DOCAPPSCHEDULEDETL.DOC_SLNO "
            strSql = strSql & "And Docappschedulemast.Opdc_Code = Opdmaster.Opdc_Code "
            ' Only schedule details with DOC_CANCEL = 'N' count. The day runs from 00:00:00 to
            ' 23:59:59 of do_date.
            strSql = strSql & "AND DOCAPPSCHEDULEDETL.DOC_CANCEL      = 'N' AND DOCAPPSCHEDULEMAST.MH_CODE         = ? And Opdmaster.Opdc_Code = ? And dod_date between TO_DATE ('" & do_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', " & _
                            " 'dd/MM/yyyy hh24:mi:ss') " & _
                            " And TO_DATE ('" & do_date.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', " & _
                            " 'dd/MM/yyyy hh24:mi:ss') " & _
                            " AND DOCAPPSCHEDULEDETL.DO_CODE = ?) "
            objCmd.CommandText = strSql
            ' The command is reused, so the old DoCode parameter must be cleared. Otherwise it
            ' would bind to the first placeholder (MhCode) and shift every value along by one.
            objCmd.Parameters.Clear()
            objCmd.Parameters.AddWithValue("MhCode", If(doc_mhcode, ""))
            objCmd.Parameters.AddWithValue("OpdcCode", If(opdccode, ""))
            objCmd.Parameters.AddWithValue("DoCode", If(docode, ""))
            ' Assigning the Object result to Integer converts it, so a fractional slot sum is
            ' rounded.
            result = objCmd.ExecuteScalar
            ' Example: visits up to serial 7 and 15 slots returns 16, while visits up to 20 with
            ' 15 slots returns 21.
            If serialno > result Then
                result = serialno
            End If
            SQL.Close()
            Return result + 1
        Catch ex As Exception
            appSetting.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & _
                                      " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The error is logged and not rethrown. Callers get 0 when either query fails, with no
            ' exception.
            Return result
        Finally
            objCmd.Dispose()
            SQL.Dispose()
        End Try
    End Function

#End Region

End Class
