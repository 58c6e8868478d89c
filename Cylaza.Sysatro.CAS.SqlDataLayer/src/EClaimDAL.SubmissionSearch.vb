' Runs read-only lookups against submission records held in Ins_Eclaimsub, Ins_Eclaimsubdetl and
' CEEDECLAIMLOGMAST, using Oracle-style SQL through OleDb. Every call opens its own connection
' from the string that AppSettings supplies. Two search methods build a four-branch Union All
' query that finds submission periods overlapping a date range. Companion methods fetch one
' submission's header with joined TPA and insurer names, its insurer codes, or single TPA and
' insurer values. Hospital filtering comes from session state: the searches read
' Session("CentralHospital") and the per-submission lookups call GetMultihosp. Any exception is
' logged through AppSettings.SaveTextToFile, and Nothing is returned instead of the error being
' rethrown.
Imports System.Data.OleDb
Imports System.Net.Mail
Imports System.Web

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns Ins_Eclaimsub rows whose Ind_Subfrom–Ind_Subto period overlaps the fsubdte–tsubdte
    ''' range, newest Ind_Subfrom first. The date filter applies only when txtsubf and txtsubt are
    ''' both non-empty. The dates themselves come from fsubdte and tsubdte, so the text arguments
    ''' act only as an on/off switch. Returns Nothing on any error, so callers must tell that apart
    ''' from an empty table.
    ''' </summary>
    Public Function Getsubsearch(ByVal txtsubf As String, ByVal txtsubt As String, ByVal fsubdte As Date, ByVal tsubdte As Date, Optional ByVal strcond As String = "") As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim RefDatatable As DataTable
        Dim selstr As String = ""
        Dim HcentralMul As String = ""
        Dim reader As System.Data.OleDb.OleDbDataReader

        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            ' A value of "Y" adds an MH_CODE filter to every branch. Any other value, including a
            ' missing session key, leaves rows for all MH_CODE values in the result.
            HcentralMul = HttpContext.Current.Session("CentralHospital")
            ' The outer Distinct collapses rows that more than one branch returns, because the
            ' inner Union All keeps duplicates. Example: for the range 01/03–31/03, a period of
            ' 15/02–10/03 matches branch one (01/03 lies inside the period) and branch four (10/03
            ' lies inside the range). That gives two identical rows, which Distinct reduces to one
            ' result row.
            selstr = "Select Distinct Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,Inc_Incode,Inc_Pharmonly,Inc_Mark,INC_FILENAME,INS_EClaimUNIQUENO " _
                    & "From ( Select Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,Inc_Incode,Inc_Pharmonly,Inc_Mark,INC_FILENAME,INS_EClaimUNIQUENO " _
                    & " From Ins_Eclaimsub "
            ' Branch one: the range start falls inside the period. Dates are written into the SQL
            ' as dd/MM/yyyy text and read back with the same To_Date mask, so the Format mask and
            ' the To_Date mask must change together.
            If txtsubf <> "" And txtsubt <> "" Then
                selstr = selstr & "Where To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') Between Ind_Subfrom And Ind_Subto "
            End If
            If HcentralMul = "Y" Then
                ' The connector depends on whether a Where was written just above. This condition
                ' must therefore stay identical to the one guarding the date filter, or the SQL
                ' gets a doubled or missing Where.
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                ' OleDb binds ? markers by position, not by name. One parameter is added right
                ' after each MH_CODE marker, which keeps the values aligned with up to four
                ' markers in text order. Convert.ToString turns a missing hoCode into an empty
                ' string rather than throwing.
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            ' Branch two: the range end falls inside the period.
            selstr = selstr & "Union All " _
                            & "Select Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,Inc_Incode,Inc_Pharmonly,Inc_Mark,INC_FILENAME,INS_EClaimUNIQUENO " _
                            & "From Ins_Eclaimsub "
            If txtsubf <> "" And txtsubt <> "" Then
                selstr = selstr & "Where To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') Between Ind_Subfrom And Ind_Subto "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If


            ' Branch three: the period starts inside the range. Together with branch four, this
            ' catches periods lying wholly within the range, which neither endpoint test in
            ' branches one and two matches.
            selstr = selstr & "Union All " _
                            & "Select Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,Inc_Incode,Inc_Pharmonly,Inc_Mark,INC_FILENAME,INS_EClaimUNIQUENO " _
                            & "From Ins_Eclaimsub "
            If txtsubf <> "" And txtsubt <> "" Then
                selstr = selstr & "Where Ind_Subfrom Between To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') And To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If


            ' Branch four: the period ends inside the range.
            selstr = selstr & "Union All " _
                            & "Select Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,Inc_Incode,Inc_Pharmonly,Inc_Mark,INC_FILENAME,INS_EClaimUNIQUENO " _
                            & "From Ins_Eclaimsub "
            If txtsubf <> "" And txtsubt <> "" Then
                selstr = selstr & "Where Ind_Subto Between To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') And To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If
            ' Closes the derived table opened after the outer From. With neither filter active,
            ' every branch returns the whole table, and Distinct reduces the four copies to one
            ' row each.
            selstr = selstr & ")"


            ' strcond is appended verbatim to the outer query, between the derived table and Order
            ' By. It must be a complete clause valid there, such as one starting with Where. It
            ' may not contain ? markers, because no matching parameters are added for it.
            selstr = selstr & strcond

            selstr = selstr & " Order By Ind_Subfrom Desc"


            selcmd.CommandText = selstr
            ' The Using block disposes the reader once DataTable.Load has consumed it, before the
            ' connection is closed.
            reader = selcmd.ExecuteReader

            Using reader
                seldt.Load(reader)
            End Using
            selcon.Close()
            RefDatatable = seldt
            Return RefDatatable

        Catch ex As Exception
            ' Logs the class name, method name, message and request URL, after which the Catch
            ' swallows the error.
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Runs the same four-branch overlap search as Getsubsearch, but over CEEDECLAIMLOGMAST with
    ''' its CEN/CED/CEC columns, ordered by CED_SUBFROM descending. The same rules hold for the
    ''' txtsubf/txtsubt switch, the positional MH_CODE parameters, the placement of strcond and the
    ''' Nothing return on error. Branch logic changed in one search needs the same change in the
    ''' other to keep their results consistent.
    ''' </summary>
    Public Function GetCeedsubsearch(ByVal txtsubf As String, ByVal txtsubt As String, ByVal fsubdte As Date, ByVal tsubdte As Date, Optional ByVal strcond As String = "") As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim RefDatatable As DataTable
        Dim selstr As String = ""
        Dim HcentralMul As String = ""
        Dim reader As System.Data.OleDb.OleDbDataReader

        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            HcentralMul = HttpContext.Current.Session("CentralHospital")
            selstr = "Select Distinct CEN_SUBNO,CED_SUBFROM,CED_SUBTO,CEC_TPCODE ,CEC_INCODE ,CEC_FILENAME ,CEC_PATH,CEC_TOPUPCLAIM,CEC_NONSTDCODE " _
                & " From ( Select CEN_SUBNO,CED_SUBFROM,CED_SUBTO,CEC_TPCODE ,CEC_INCODE ,CEC_FILENAME ,CEC_PATH,CEC_TOPUPCLAIM,CEC_NONSTDCODE  From CEEDECLAIMLOGMAST  " _
                & " "
            ' Branch one: the range start lies within CED_SUBFROM–CED_SUBTO, using the same
            ' dd/MM/yyyy mask pairing as above.
            If txtsubf <> "" And txtsubt <> "" Then
                selstr = selstr & "Where To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') Between CED_SUBFROM And CED_SUBTO "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                ' When the flag is "Y", four MH_CODE markers and four parameters are produced,
                ' added in branch order.
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            selstr = selstr & "Union All Select CEN_SUBNO,CED_SUBFROM,CED_SUBTO,CEC_TPCODE ,CEC_INCODE ,CEC_FILENAME ,CEC_PATH,CEC_TOPUPCLAIM,CEC_NONSTDCODE From CEEDECLAIMLOGMAST  " _
                        & " "
            If txtsubf <> "" And txtsubt <> "" Then
                ' Branch two: the range end lies within the period.
                selstr = selstr & "Where To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') Between CED_SUBFROM And CED_SUBTO "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            selstr = selstr & "Union All Select CEN_SUBNO,CED_SUBFROM,CED_SUBTO,CEC_TPCODE ,CEC_INCODE ,CEC_FILENAME ,CEC_PATH,CEC_TOPUPCLAIM,CEC_NONSTDCODE From CEEDECLAIMLOGMAST  " _
                        & " "
            If txtsubf <> "" And txtsubt <> "" Then
                ' Branch three: the period starts inside the range.
                selstr = selstr & "Where CED_SUBFROM Between To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') And To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            selstr = selstr & "Union All Select CEN_SUBNO,CED_SUBFROM,CED_SUBTO,CEC_TPCODE ,CEC_INCODE ,CEC_FILENAME ,CEC_PATH,CEC_TOPUPCLAIM,CEC_NONSTDCODE From CEEDECLAIMLOGMAST  " _
                        & " "
            If txtsubf <> "" And txtsubt <> "" Then
                ' Branch four: the period ends inside the range.
                selstr = selstr & "Where CED_SUBTO Between To_Date('" & Format(fsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') And To_Date('" & Format(tsubdte, "dd/MM/yyyy") & "','dd/MM/yyyy') "
            End If
            If HcentralMul = "Y" Then
                selstr = selstr & If(txtsubf <> "" And txtsubt <> "", "AND", "Where") & " MH_CODE          = ? "
                selcmd.Parameters.AddWithValue("?", Convert.ToString(HttpContext.Current.Session("hoCode")))
            End If

            selstr = selstr & ") "


            ' strcond lands after the closing parenthesis, so it filters the combined,
            ' de-duplicated rows rather than any single branch.
            selstr = selstr & strcond

            selstr = selstr & " Order By CED_SUBFROM Desc"


            selcmd.CommandText = selstr
            reader = selcmd.ExecuteReader

            Using reader
                seldt.Load(reader)
            End Using
            selcon.Close()
            RefDatatable = seldt
            Return RefDatatable

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Tpa_Name for tpcode in Initcap form, with the first letter of each word
    ''' upper-case and the rest lower-case. Returns Nothing when no row matches or when an error is
    ''' logged.
    ''' </summary>
    Public Function GetTpaname(ByVal tpcode As String) As String
        Dim selcon As New OleDbConnection
        Dim appset As New AppSettings
        Dim selcmd As New OleDbCommand
        Dim selstr As String = ""
        Dim str As String
        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            selstr = "Select Initcap(Tpa_Name) Tpa_Name From Tpamaster Where Tp_Code = ?"
            ' A Nothing tpcode is bound as an empty string rather than passed as a null parameter
            ' value.
            selcmd.Parameters.AddWithValue("?", If(tpcode, ""))
            selcmd.CommandText = selstr
            ' ExecuteScalar reads only the first column of the first row. If Tp_Code appears on
            ' several rows, the name returned depends on the database's row order.
            str = selcmd.ExecuteScalar
            Return str
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Initcap Inc_Desc for inCode from Insurancemaster. Returns Nothing when no row
    ''' matches or when an error is logged.
    ''' </summary>
    Public Function GetInsuranceDesc(ByVal inCode As String) As String
        Dim selcon As New OleDbConnection
        Dim appset As New AppSettings
        Dim selcmd As New OleDbCommand
        Dim selstr As String = ""
        Dim str As String
        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            selstr = "Select Initcap(Inc_Desc) Inc_Desc From Insurancemaster Where In_Code = ?"
            selcmd.Parameters.AddWithValue("?", If(inCode, ""))
            selcmd.CommandText = selstr
            ' As with GetTpaname, only the first row's value is used if In_Code is not unique.
            str = selcmd.ExecuteScalar
            Return str
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a table, rather than a scalar, holding Tpc_Receiverid for every Tpamaster row whose
    ''' Tp_Code matches. Callers get zero rows for an unknown code and Nothing on error.
    ''' </summary>
    Public Function GetTPReceiverID(ByVal TPcode As String) As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDb.OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim selstr As String = ""

        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon

            selstr = "Select Tpc_Receiverid From Tpamaster Where Tp_Code = ?"
            selcmd.Parameters.AddWithValue("?", If(TPcode, ""))

            selcmd.CommandText = selstr
            Using reader = selcmd.ExecuteReader
                seldt.Load(reader)
            End Using

            selcon.Close()
            Return seldt

        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Fetches one submission's row from Ins_Eclaimsub with its TPA name and insurer description
    ''' joined in. The (+) markers make both joins outer joins on the Oracle side. A submission
    ''' whose Inc_Tpcode or Inc_Incode has no master row is therefore still returned, with a null
    ''' name or description.
    ''' </summary>
    Public Function Getdgsubsearch(ByVal subNo As String) As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDb.OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim selstr As String = ""
        Dim multihp As String = ""
        Dim andcon As String = ""
        Dim reader As System.Data.OleDb.OleDbDataReader

        Try
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            ' Unlike the search methods, the hospital switch here comes from GetMultihosp. Only a
            ' result of "Y" adds the MH_CODE condition and its parameter.
            multihp = GetMultihosp()
            If multihp = "Y" Then
                andcon = " And Ins_eclaimsub.MH_CODE=?"
            Else : andcon = ""
            End If
            selstr = " Select Inn_Subno,Ind_Subfrom,Ind_Subto,Inc_Tpcode,TPAMASTER.TPA_NAME,INSURANCEMASTER.INC_DESC, Inc_Incode,Inc_Pharmonly  "
            selstr = selstr & "From Ins_Eclaimsub,tpamaster,insurancemaster  Where Inn_Subno = " & "?" & " and INS_ECLAIMSUB.INC_INCODE=insurancemaster.In_code(+) and INS_ECLAIMSUB.INC_TPCODE =TPAMASTER.TP_CODE(+) " & andcon
            ' The subNo marker precedes the MH_CODE marker in the text, so this parameter must be
            ' added first.
            selcmd.Parameters.AddWithValue("?", If(subNo, ""))
            If multihp = "Y" Then
                ' A missing HoCode session value makes ToString throw, and the Catch turns that
                ' into a Nothing result. Trim removes surrounding spaces before the value is
                ' bound.
                selcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            selcmd.CommandText = selstr
            reader = selcmd.ExecuteReader
            Using reader
                seldt.Load(reader)
            End Using

            selcon.Close()
            Return seldt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function


    ''' <summary>
    ''' Counterpart of Getdgsubsearch for CEEDECLAIMLOGMAST. Returns the submission with its TPA
    ''' name and insurer description, plus the CEC_TOPUPCLAIM and CEC_NONSTDCODE columns. It uses
    ''' the same outer joins and the same positional parameter order: subNo first, then HoCode.
    ''' </summary>
    Public Function GetdgCeedSearch(ByVal subNo As String) As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDb.OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim selstr As String = ""
        Dim multihsp As String = ""
        Dim multicon As String = ""
        Dim reader As System.Data.OleDb.OleDbDataReader

        Try
            ' The MH_CODE condition is decided before the connection is opened. The Finally block
            ' still disposes the unopened connection if GetMultihosp throws.
            multihsp = GetMultihosp()
            If multihsp = "Y" Then
                multicon = " And CEEDECLAIMLOGMAST.MH_CODE=?"
            Else : multicon = ""
            End If
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon
            selstr = " Select CEN_SUBNO ,CED_SUBFROM ,CED_SUBTO ,CEC_TPCODE ,TPAMASTER.TPA_NAME,INSURANCEMASTER.INC_DESC, CEC_INCODE ,CEC_TOPUPCLAIM,CEC_NONSTDCODE    "
            selstr = selstr & "From CEEDECLAIMLOGMAST,tpamaster,insurancemaster  Where CEN_SUBNO  = " & "?" & " and CEEDECLAIMLOGMAST.CEC_INCODE=insurancemaster.In_code(+) and CEEDECLAIMLOGMAST.CEC_TPCODE =TPAMASTER.TP_CODE(+) " & multicon
            selcmd.Parameters.AddWithValue("?", If(subNo, ""))
            If multihsp = "Y" Then
                selcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            selcmd.CommandText = selstr
            reader = selcmd.ExecuteReader
            Using reader
                seldt.Load(reader)
            End Using

            selcon.Close()
            Return seldt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists each distinct in_Code recorded in Ins_Eclaimsubdetl for one submission number. Rows
    ''' are restricted to the session's HoCode when GetMultihosp returns "Y". An unknown number
    ''' gives an empty table, and an error gives Nothing.
    ''' </summary>
    Public Function GetIncode(ByVal subNo As String) As DataTable

        Dim appset As New AppSettings
        Dim selcmd As New OleDb.OleDbCommand
        Dim selcon As New OleDbConnection
        Dim seldt As New DataTable
        Dim selstr As String = ""
        Dim multihsp As String = ""
        Dim multicon As String = ""

        Try
            multihsp = GetMultihosp()
            If multihsp = "Y" Then
                multicon = " And Ins_Eclaimsubdetl.MH_CODE=?"
            Else : multicon = ""
            End If
            selcon.ConnectionString = appset.GetConnectionString
            selcon.Open()
            selcmd.Connection = selcon

            ' The MH_CODE condition follows the Inn_Subno marker, so parameters are bound as subNo
            ' and then HoCode.
            selstr = "Select distinct in_Code From Ins_Eclaimsubdetl Where Inn_Subno = " & "?" & " " & multicon
            selcmd.Parameters.AddWithValue("?", If(subNo, ""))
            If multihsp = "Y" Then
                selcmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
            End If

            selcmd.CommandText = selstr
            Using reader = selcmd.ExecuteReader
                seldt.Load(reader)
            End Using

            selcon.Close()
            Return seldt
        Catch ex As Exception
            appset.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            selcmd.Dispose()
            selcon.Dispose()
        End Try
    End Function

End Class
