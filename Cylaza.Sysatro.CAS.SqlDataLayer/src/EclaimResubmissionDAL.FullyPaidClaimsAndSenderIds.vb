' Reads e-claim resubmission lookup data through OLE DB, using SQL in Oracle dialect, and returns
' each result as a DataTable. Every method follows the same steps: create an AppSettings, refresh
' the class-level sClinicalUser field, open a connection from the configured connection string,
' bind positional ? parameters, load a reader into a new table, and dispose the command and
' connection in Finally. Filter values come from the EclaimResubmissionDto and from the ASP.NET
' session, so the methods rely on an active HTTP request. Any exception is logged to a file and
' becomes a Nothing return rather than propagating. GetRemno returns REM_NO values of the kind
' that GetFullyPaid's REM_NO filters are compared against.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Math
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Web
Imports System.Configuration


#Region " Class EclaimResubmissionDAL "
Partial Public Class EclaimResubmissionDAL

    ''' <summary>
    ''' Returns the ECLAIMFORMNOREQUIRED column of insurancemaster for the insurance code in
    ''' _dto.InCode. A code with no matching row gives an empty table, and a failure gives Nothing.
    ''' </summary>
    Public Function ClaimRequired(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand


        Try
            ' sClinicalUser is a class-level field shared by every method in the class, and each
            ' call overwrites it before its query runs.
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch
            strSQL = "select ECLAIMFORMNOREQUIRED from insurancemaster where in_code=?"
            cmdClaimBatch.CommandText = strSQL
            ' OLE DB binds ? placeholders by position, not by name, so "?" is only a label. A null
            ' InCode is replaced by an empty string so that a parameter value is always bound.
            cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.InCode, ""))


            ' DataTable.Load reads the whole result set, and the Using block closes the reader
            ' before the connection is closed below.
            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()
            Return DtSelect1

        Catch ex As Exception

            ' The log line joins the class name, method name, exception message and raw request
            ' URL. Reading HttpContext.Current.Request here means the handler itself depends on an
            ' active web request.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            ' Returning Nothing instead of rethrowing means callers must tell a failed query
            ' (Nothing) apart from a query that matched no rows (an empty table).
            Return Nothing
        Finally
            ' Disposal in Finally runs on both the success and failure paths, so the connection is
            ' released even when Open or ExecuteReader throws before Close is reached.
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Reads Opc_Concode from VW_OPPARAM for the hospital code held in the session. It takes no DTO
    ''' because its only filter comes from session state.
    ''' </summary>
    Public Function GetOpparmConcode() As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand


        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch
            strSQL = "Select Opc_Concode From VW_OPPARAM where MH_CODE=?"
            cmdClaimBatch.CommandText = strSQL
            ' CStr of a missing session entry gives Nothing, which If() turns into an empty string
            ' so that a parameter value is always present.
            cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("HoCode")), ""))


            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()
            Return DtSelect1

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Reads the sender id from Hospital with no WHERE clause, so every Hospital row is returned.
    ''' _dto.pharmacy only chooses which column is read.
    ''' </summary>
    Public Function GetSenderId(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand


        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch
            ' The pharmacy column is aliased to Hoc_Senderid, so callers read the same column name
            ' whichever branch ran.
            If _dto.pharmacy Then
                strSQL = "Select Hoc_Ossenderid As Hoc_Senderid From Hospital"
            Else
                strSQL = "Select Hoc_Senderid From Hospital"

            End If
            ' No parameters are added because neither query text contains a ? placeholder.
            cmdClaimBatch.CommandText = strSQL


            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()
            Return DtSelect1

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Looks up the receiver id for a TPA, or the payer and receiver ids for an insurer. The
    ''' result's shape therefore depends on the branch: one column (Tpc_Receiverid) for a TPA, and
    ''' two (Inc_Payerid, Inc_Receiverid) for insurance.
    ''' </summary>
    Public Function GetReceiverIdAndPayerId(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand


        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch


            ' Tpa is tested first, so when both Tpa and Insurance are true the TPA query runs and
            ' InCode is ignored. When neither is true, strSQL stays empty and no parameter is
            ' bound, so ExecuteReader throws and the catch returns Nothing.
            If _dto.Tpa Then
                strSQL = "Select Tpc_Receiverid From Tpamaster Where Tp_Code = ?"
                cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.TpCode, ""))
            ElseIf _dto.Insurance Then
                strSQL = "Select Inc_Payerid,Inc_Receiverid From Insurancemaster Where In_Code = ?"
                ' Each branch adds exactly one parameter alongside its single placeholder, so the
                ' placeholder and parameter counts stay equal.
                cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.InCode, ""))

            End If

            cmdClaimBatch.CommandText = strSQL


            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()

            Return DtSelect1


        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try


    End Function

    ''' <summary>
    ''' Finds the REM_NO of remittance rows whose stored file name matches _dto.Filename. When the
    ''' session marks a central hospital, the search is narrowed to the session hospital code.
    ''' </summary>
    Public Function GetRemno(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand

        Dim Centralhos As String = ""
        Dim strMulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch
            ' Here the central-hospital switch comes from the session, whereas GetFullyPaid reads
            ' it from _dto.Hosmulti. The comparison with "Y" is case-sensitive, so any other
            ' value, including Nothing, leaves the hospital filter off.
            Centralhos = HttpContext.Current.Session("CentralHospital")

            ' The column side is trimmed and upper-cased, but the parameter is only upper-cased.
            ' So "ra_01.xml" is sent as "RA_01.XML" and matches a stored " ra_01.xml ", while a
            ' parameter with padding of its own would not match.
            strSQL = "Select REM_NO  from  eclaimremitance where upper(trim(eclaimremitance.filename))=?"
            ' A null Filename makes ToUpper throw, which ends in the catch block and a Nothing
            ' return.
            cmdClaimBatch.Parameters.AddWithValue("?", _dto.Filename.ToUpper())
            If Centralhos = "Y" Then
                strSQL = strSQL & " and ECLAIMREMITANCE.mh_code=? "
                ' The mh_code value is added after the file-name value, matching the order of the
                ' two ? placeholders in the final text.
                cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
            End If

            cmdClaimBatch.CommandText = strSQL


            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()


            Return DtSelect1

        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Builds the per-bill resubmission grid for one remittance and one bill-date range. An inner
    ''' query totals eclaimdenial rows per file, module and bill, and the outer query derives Net,
    ''' Copay and Reject. When _dto.FullyPaid is set, a UNION ALL arm inside the same subquery adds
    ''' fully paid bills from eclaimfullypaid, and the combined rows are sorted by Module, then
    ''' Billno.
    ''' </summary>
    Public Function GetFullyPaid(ByVal _dto As EclaimResubmissionDto) As DataTable
        Dim _AppSettings As AppSettings = New AppSettings
        Dim cnClaimBatch As New OleDbConnection
        Dim cmdClaimBatch As OleDbCommand
        Dim DtSelect1 As DataTable
        Dim strSQL As String = ""
        cmdClaimBatch = New OleDbCommand

        ' _tempString holds the main statement. _tempString1 holds the tail appended to it: the
        ' optional UNION arm, the closing parenthesis, the outer GROUP BY and ORDER BY.
        ' _tempValues1 queues the tail's parameter values so they can be bound after the main
        ' statement's values, matching placeholder order in the final text.
        Dim _tempString As String = ""
        Dim _tempString1 As String = ""
        Dim _tempValues1 As New List(Of String)
        Dim Centralhos As String = ""
        Dim strMulti As String = System.Configuration.ConfigurationManager.AppSettings("Multi")
        If IsNothing(strMulti) Then
            strMulti = "N"
        End If

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            DtSelect1 = New DataTable
            cnClaimBatch.ConnectionString = _AppSettings.GetConnectionString
            cnClaimBatch.Open()
            cmdClaimBatch.Connection = cnClaimBatch

            ' Centralhos controls both the mh_code filters and whether an xmlBillno column
            ' appears. The same value applies to both union arms and the outer select, so their
            ' column lists line up.
            Centralhos = _dto.Hosmulti


            ' In the fully paid arm the same net total feeds both netamount and copay, so these
            ' rows come out with Reject at 0. For example, a fully paid bill totalling 120 shows
            ' Net 120, Copay 120, Reject 0. Status and save-status counts are fixed at 0 and the
            ' text columns are empty.
            If _dto.FullyPaid Then
                _tempString1 = "     uNION ALL    select  FILENAME RAFILENAME,Module , Billno,'' eclaimtype,0 status,  0 savestatusy,  0 savestatusn, 0 savestatush,'' filename, "

                If Centralhos = "Y" Then
                    ' xmlBillno sits at the same position as in the denial arm's select list,
                    ' because UNION ALL matches columns by position, not by name.
                    _tempString1 = _tempString1 & "nvl(efc_xmlBillno,'')xmlBillno  ,"
                End If
                ' Dates are formatted dd/MM/yyyy to match the To_Date mask. The lower bound is set
                ' to 00:00:00 and the upper bound to 23:59:59, so a range with Fdate equal to
                ' Tdate covers that whole day.
                _tempString1 = _tempString1 & " sum(nvl(netamount,0)) netamount ,sum(nvl(netamount,0)) copay,0 resubmit,  0 writoff ,'' Resubcomment," & _
               "    '' Denialdesc,    '' categorization,    '' DENIALCODE,    '' resubusername,    null resubdate,0 INSSUBNO    from eclaimfullypaid,eclaimremitance  where " & _
            " Billdate >= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00" & "','dd/MM/yyyy hh24:mi:ss')   And Billdate <= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59" & "','dd/MM/yyyy hh24:mi:ss') "

                ' A null ECC_TOPUPCLAIM counts as 'N', so each call returns either top-up claims
                ' or non-top-up claims, never both.
                If _dto.TopUp Then
                    _tempString1 = _tempString1 & " AND NVL(eclaimfullypaid.ECC_TOPUPCLAIM,'N') = 'Y' "
                Else
                    _tempString1 = _tempString1 & " AND NVL(eclaimfullypaid.ECC_TOPUPCLAIM,'N') = 'N' "
                End If

                ' With NegAmount set, fully paid bills are kept only when their net amount is
                ' above zero, while the denial arm keeps rows whose copay is zero or more.
                If _dto.NegAmount Then
                    _tempString1 = _tempString1 & " AND nvl(netamount,0) > 0 "
                End If
                ' Joining to eclaimremitance supplies the FILENAME that this arm returns as
                ' RAFILENAME.
                _tempString1 = _tempString1 & "AND eclaimremitance.REM_NO                  =eclaimfullypaid.rem_no "
                If Centralhos = "Y" Then
                    _tempString1 = _tempString1 & " and eclaimfullypaid.mh_code=? "
                    ' Values are queued instead of bound now because this text lands after the
                    ' denial arm's placeholders in the final statement.
                    _tempValues1.Add(If(CStr(HttpContext.Current.Session("hoCode")), ""))
                    ' The parenthesis after this arm's GROUP BY closes the inner FROM subquery, so
                    ' the outer GROUP BY that follows spans both union arms together.
                    _tempString1 = _tempString1 & " and eclaimfullypaid.REM_NO =?  GROUP  BY Module , Billno,efc_xmlBillno,FILENAME)"
                    _tempValues1.Add(If(_dto.Remno, ""))
                    _tempString1 = _tempString1 & " group by RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,filename,xmlBillno"
                    _tempString1 = _tempString1 & ",Resubcomment,  Denialdesc,initcap(categorization),  DENIALCODE,  resubusername,  resubdate,INSSUBNO  "
                Else
                    _tempString1 = _tempString1 & " and eclaimfullypaid.REM_NO =?  GROUP  BY Module , Billno,FILENAME) "
                    _tempValues1.Add(If(_dto.Remno, ""))
                    _tempString1 = _tempString1 & " group by RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,filename "
                    _tempString1 = _tempString1 & ",Resubcomment,  Denialdesc,initcap(categorization),  DENIALCODE,  resubusername,  resubdate,INSSUBNO "
                End If

                ' ORDER BY comes after the outer GROUP BY and therefore sorts the combined result.
                _tempString1 = _tempString1 & " ORDER   BY Module, Billno   "

            Else
                ' Without FullyPaid, the tail only closes the subquery and adds the outer GROUP BY
                ' and ORDER BY, so it queues no parameter values.
                If Centralhos = "Y" Then
                    _tempString1 = ") group by RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,filename,xmlBillno,"
                    _tempString1 = _tempString1 & "Resubcomment,  Denialdesc,initcap(categorization),  DENIALCODE,  resubusername,  resubdate,INSSUBNO  "
                Else
                    _tempString1 = ") group by RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,filename,"
                    _tempString1 = _tempString1 & "Resubcomment,  Denialdesc,initcap(categorization),  DENIALCODE,  resubusername,  resubdate,INSSUBNO "
                End If
                _tempString1 = _tempString1 & "  ORDER   BY Module, Billno   "
            End If


            ' Under chkfile, the two branches build the same statement, except that the
            ' non-GenerateBill branch also requires genstatus to be null.
            If _dto.chkfile Then
                If Not _dto.GenerateBill Then
                    ' substr(filename,11) drops the first ten characters of the name for display,
                    ' while fullfilename keeps the whole name. For example, a 15-character name
                    ' shows only its last five characters.
                    _tempString = "sELECT  RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,substr(filename,11) filename,filename fullfilename, "
                    If Centralhos = "Y" Then
                        _tempString = _tempString & " xmlBillno,  "
                    End If
                    ' In the inner query, decode yields 1 on a match and 0 otherwise, so status
                    ' counts rows flagged 'Y' and savestatusy/n/h count rows with save status Y, N
                    ' or H. The inner netamount adds copay back in, and the outer Reject is Net
                    ' minus Copay. For example, two rows with net 100 and 50 and copay 30 and 20
                    ' give Net 200, Copay 50, Reject 150.
                    _tempString = _tempString & " Sum(nvl(netamount,0)) Net,sum(nvl(copay,0)) Copay , (Sum(nvl(netamount,0)) -sum(nvl(copay,0))) Reject,sum(nvl(resubmit,0))resubmit,sum(nvl(writoff,0)) writoff,Resubcomment, " & _
                     " Denialdesc,initcap(categorization) categorization,  DENIALCODE,  resubusername,  resubdate,INSSUBNO " & _
                     "From( select eclaimremitance.FILENAME RAFILENAME,eclaimdenial.Module,eclaimdenial.Billno,eclaimtype,sum(decode(nvl(eclaimdenial.status,'N'),'Y',1,0))status,  sum(decode(nvl(savestatus,''),'Y',1,0))savestatusy, sum(decode(nvl(savestatus,''),'N',1,0))savestatusn,sum(decode(nvl(savestatus,''),'H',1,0))savestatush,initcap(nvl(ECC_FILENAME,''))filename, "
                    If Centralhos = "Y" Then
                        _tempString = _tempString & "nvl(edc_xmlBillno,'') xmlBillno,  "
                    End If
                    _tempString = _tempString & " sum(nvl(netamount,0))+ sum(nvl(copay,0)) netamount ,sum(nvl(copay,0))copay,sum(nvl(CORRECTIONAMT,0))resubmit,sum(nvl(ECLAIMWRITEOFF,0))writoff  ,nvl(ECLAIMCOMMENT,'') Resubcomment," & _
                    "    '' Denialdesc,nvl(CANCELREASON.RSC_DESC,'')categorization,    '' DENIALCODE,    nvl(usc_name, '')resubusername,    nvl(ERC_RESUBDT,'') resubdate,nvl(eclaimdenial.INSSUBNO,0)INSSUBNO from eclaimdenial,ECLAIMDENIALMAST,eclaimdenialcode,    users,    eclaimremitance,CANCELREASON   where  Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00" & "','dd/MM/yyyy hh24:mi:ss')   And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59" & "','dd/MM/yyyy hh24:mi:ss')   And genstatus is null "


                    If _dto.TopUp Then
                        _tempString = _tempString & " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'Y' "
                    Else
                        _tempString = _tempString & " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'N' "
                    End If

                    If _dto.NegAmount Then
                        _tempString = _tempString & " AND nvl(copay,0) >= 0 "
                    End If
                    ' Each denial line is tied to its denial master record by both remittance
                    ' number and bill number.
                    _tempString = _tempString & " AND ECLAIMDENIALMAST.REM_NO=eclaimdenial.REM_NO   AND ECLAIMDENIALMAST.Billno=eclaimdenial.Billno "

                    _tempString = _tempString & "and trim(eclaimdenialcode.DENIAL_CODE)=eclaimdenial.DENIALCODE(+) "
                    ' users is outer-joined with (+), so a remittance with no matching
                    ' resubmission user still yields rows, just with no user name.
                    _tempString = _tempString & "and eclaimremitance.ERC_RESUBUSCODE=users.us_code(+) " & _
                     "AND eclaimdenial.REM_NO                  =eclaimremitance.rem_no "

                    ' CANCELREASON is outer-joined the same way, so rows whose rejection category
                    ' code has no match still appear, with an empty categorization.
                    _tempString = _tempString & " and  Eclaimdenial.edc_rejcatcode = CANCELREASON.RS_CODE(+) "


                    ' Three values are bound here in text order: the hospital code for
                    ' eclaimdenial, the hospital code for ECLAIMDENIALMAST, then Remno. Any fully
                    ' paid values follow later, so a central hospital with FullyPaid ends up with
                    ' five placeholders, and a non-central one with two.
                    If Centralhos = "Y" Then
                        _tempString = _tempString & " and eclaimdenial.mh_code=? "
                        cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                        _tempString = _tempString & " and ECLAIMDENIALMAST.mh_code=? "
                        cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                        ' The inner GROUP BY lists every non-aggregated select expression, so
                        ' edc_xmlBillno appears only in this central-hospital form, where it is
                        ' selected.
                        _tempString = _tempString & " and eclaimdenial.REM_NO = ?  Group  by  eclaimremitance.FILENAME,eclaimdenial.Module , eclaimdenial.Billno,eclaimtype,ECC_FILENAME,edc_xmlBillno,ECLAIMCOMMENT,nvl(usc_name, ''),    nvl(eclaimremitance.ERC_RESUBDT,''),nvl(CANCELREASON.RSC_DESC,''),nvl(eclaimdenial.INSSUBNO,0) " & _tempString1
                        cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                    Else
                        _tempString = _tempString & " and eclaimdenial.REM_NO = ?  Group  by eclaimremitance.FILENAME,eclaimdenial.Module , eclaimdenial.Billno,eclaimtype,ECC_FILENAME,ECLAIMCOMMENT,        nvl(usc_name, ''),    nvl(eclaimremitance.ERC_RESUBDT,''),nvl(CANCELREASON.RSC_DESC,''),nvl(eclaimdenial.INSSUBNO,0) " & _tempString1
                        cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                    End If

                Else
                    ' Same statement as the branch above but without the genstatus condition, so
                    ' denial rows are included whatever their genstatus.
                    _tempString = "sELECT  RAFILENAME,Module, Billno,eclaimtype,status,  savestatusy,  savestatusn,savestatush,substr(filename,11) filename,filename fullfilename,"
                    If Centralhos = "Y" Then
                        _tempString = _tempString & "xmlBillno,  "
                    End If
                    _tempString = _tempString & "Sum(nvl(netamount,0)) Net,sum(nvl(copay,0)) Copay , (Sum(nvl(netamount,0)) -sum(nvl(copay,0))) Reject,sum(nvl(resubmit,0))resubmit,sum(nvl(writoff,0)) writoff,Resubcomment, " & _
                    " Denialdesc,initcap(categorization) categorization,  DENIALCODE,  resubusername,  resubdate,INSSUBNO " & _
                    "From( select eclaimremitance.FILENAME RAFILENAME,eclaimdenial.Module,eclaimdenial.Billno,eclaimtype,sum(decode(nvl(eclaimdenial.status,'N'),'Y',1,0))status,  sum(decode(nvl(savestatus,''),'Y',1,0))savestatusy,sum(decode(nvl(savestatus,''),'N',1,0))savestatusn,sum(decode(nvl(savestatus,''),'H',1,0))savestatush,initcap(nvl(ECC_FILENAME,''))filename,"

                    If Centralhos = "Y" Then
                        _tempString = _tempString & "nvl(edc_xmlBillno,'') xmlBillno,  "
                    End If
                    _tempString = _tempString & " sum(nvl(netamount,0))+ sum(nvl(copay,0)) netamount ,sum(nvl(copay,0))copay,sum(nvl(CORRECTIONAMT,0))resubmit,sum(nvl(ECLAIMWRITEOFF,0))writoff  ,nvl(ECLAIMCOMMENT,'') Resubcomment, " & _
                    "   '' Denialdesc,nvl(CANCELREASON.RSC_DESC,'')categorization,    '' DENIALCODE,    nvl(usc_name, '')resubusername,    nvl(ERC_RESUBDT,'') resubdate,nvl(eclaimdenial.INSSUBNO,0)INSSUBNO from eclaimdenial,ECLAIMDENIALMAST,eclaimdenialcode,    users,    eclaimremitance,CANCELREASON   where  Billdate>= To_Date('" & Format(_dto.Fdate, "dd/MM/yyyy") & " 00:00:00" & "','dd/MM/yyyy hh24:mi:ss')   And Billdate<= To_Date('" & Format(_dto.Tdate, "dd/MM/yyyy") & " 23:59:59" & "','dd/MM/yyyy hh24:mi:ss') "


                    If _dto.TopUp Then
                        _tempString = _tempString & " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'Y' "
                    Else
                        _tempString = _tempString & " AND NVL(eclaimdenial.ECC_TOPUPCLAIM,'N') = 'N' "
                    End If

                    If _dto.NegAmount Then
                        _tempString = _tempString & " AND nvl(copay,0) >= 0 "
                    End If
                    _tempString = _tempString & " AND ECLAIMDENIALMAST.REM_NO=eclaimdenial.REM_NO   AND ECLAIMDENIALMAST.Billno=eclaimdenial.Billno "

                    _tempString = _tempString & "and trim(eclaimdenialcode.DENIAL_CODE)=eclaimdenial.DENIALCODE(+) "
                    _tempString = _tempString & "and eclaimremitance.ERC_RESUBUSCODE=users.us_code(+) " & _
                     "AND eclaimdenial.REM_NO                  =eclaimremitance.rem_no "

                    _tempString = _tempString & " and  Eclaimdenial.edc_rejcatcode = CANCELREASON.RS_CODE(+) "


                    If Centralhos = "Y" Then
                        _tempString = _tempString & " and eclaimdenial.mh_code=? "
                        cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                        _tempString = _tempString & " and ECLAIMDENIALMAST.mh_code=? "
                        cmdClaimBatch.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                        _tempString = _tempString & " and eclaimdenial.REM_NO =?  Group  by  eclaimremitance.FILENAME,eclaimdenial.Module , eclaimdenial.Billno,eclaimtype,ECC_FILENAME,edc_xmlBillno,ECLAIMCOMMENT,        nvl(usc_name, ''),    nvl(eclaimremitance.ERC_RESUBDT,''),nvl(CANCELREASON.RSC_DESC,''),nvl(eclaimdenial.INSSUBNO,0)  " & _tempString1
                        cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                    Else
                        _tempString = _tempString & " and eclaimdenial.REM_NO =?  Group  by  eclaimremitance.FILENAME,eclaimdenial.Module , eclaimdenial.Billno,eclaimtype,ECC_FILENAME,ECLAIMCOMMENT,        nvl(usc_name, ''),    nvl(eclaimremitance.ERC_RESUBDT,''),nvl(CANCELREASON.RSC_DESC,''),nvl(eclaimdenial.INSSUBNO,0)  " & _tempString1
                        cmdClaimBatch.Parameters.AddWithValue("?", If(_dto.Remno, ""))
                    End If

                End If

                ' The queued fully paid values are bound last because _tempString1 was appended at
                ' the end of each GROUP BY string above, which places its placeholders after the
                ' denial arm's.
                For Each _tempValue As String In _tempValues1
                    cmdClaimBatch.Parameters.AddWithValue("?", _tempValue)
                Next
            End If


            cmdClaimBatch.CommandText = _tempString

            ' The table takes its columns from the outer select, so whether xmlBillno is present
            ' depends on Centralhos.
            Using dtrClaimBatch As OleDbDataReader = cmdClaimBatch.ExecuteReader
                DtSelect1.Load(dtrClaimBatch)
            End Using

            cnClaimBatch.Close()

            Return DtSelect1


        Catch ex As Exception

            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name() & " , Exception: " & ex.Message() & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod.DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmdClaimBatch.Dispose()
            cnClaimBatch.Dispose()
        End Try

    End Function

End Class

#End Region
