' Reads open procedure requisition lines for billing, cancels them, and looks up insurance
' customers and two billing checks in an Oracle database over OleDb. Each public method opens its
' own connection from AppSettings. It builds SQL with positional ? placeholders, and the
' parameters must be added in the same order the placeholders appear. On any exception it writes
' the method name, message and request URL to the AppSettings log and returns Nothing.
' GetPendingRequestItemDetails relies on BindPrSlNoList to turn a comma list of requisition
' numbers into placeholders, once per half of its UNION ALL. CancelPendingProceduresFromBilling
' reduces detail quantities and then marks a requisition header cancelled once nothing remains,
' all in one transaction.
Imports System.Configuration
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class BillingDAL

    ''' <summary>
    ''' Returns the still-open lines of the given requisitions for one patient, split into
    ''' outpatient rows (no Ip_No on the header) and inpatient rows. They are filtered by type,
    ''' procedure category and the session hospital code, and by outlet when the counter is set up
    ''' for it. Rows come out sorted by priority, then order time, then requisition date. Pendingqty
    ''' is ordered minus billed minus cancelled, so Prn_Qty 5, Prn_Billqty 2 and Prn_Cancelqty 1
    ''' give 2.
    ''' </summary>
    Public Function GetPendingRequestItemDetails(ByVal ptNo As String, ByVal oucode As String, ByVal prSlNo As String, ByVal ptType As String, Optional ByVal pcCode As String = "") As DataTable
        Dim objEx As New AppSettings, _
            oCommand1 As New OleDb.OleDbCommand, _
            oConn As New OleDb.OleDbConnection, _
            oCommon As New ClassDbFunctions, _
            sSql As String = "", _
            sCondOp As String, _
            sCondIp As String, _
            dtRes As New DataTable, _
            sOutletwiseItems As String = "N"

        Try
            oConn.ConnectionString = objEx.GetConnectionString()
            oConn.Open()
            oCommand1.Connection = oConn

            ' fTyp is False only for an empty ptType; a null ptType throws here and the method
            ' returns Nothing.
            Dim fTyp As Boolean = (ptType.ToString <> "")

            ' Each Case compares its Boolean with fTyp, and the first Case whose test equals fTyp
            ' wins. With ptType "" fTyp is False and ("" = "OP") is also False, so the OP-only
            ' case is taken. A non-empty value other than OP, IP or ALL matches nothing and leaves
            ' both conditions Nothing, which concatenate as empty text and so keep both halves.
            Select Case fTyp
                ' Constant predicates switch each half of the UNION ALL on or off; 'I'='O' is
                ' always false, so for OP the IP half yields no rows.
                Case (ptType = "OP") : sCondOp = " AND 'O'='O' " : sCondIp = " AND 'I'='O' "
                Case (ptType = "IP") : sCondOp = " AND 'O'='I' " : sCondIp = " AND 'I'='I' "
                Case (ptType = "ALL") : sCondOp = " AND 'O'='O' " : sCondIp = " AND 'I'='I' "
            End Select

            ' Reads whether this counter limits items to its outlet, and Nvl turns a null flag
            ' into 'Y'. With no counter row ExecuteScalar gives Nothing, the flag is not "Y", and
            ' no outlet filter is added.
            sSql = "Select Nvl(Outletwise_Items,'Y') From Billcounter Where Ou_Code = ?"
            oCommand1.CommandText = sSql
            oCommand1.Parameters.AddWithValue("?", If(oucode, ""))
            sOutletwiseItems = oCommand1.ExecuteScalar()
            ' The same command is reused, so its parameters are cleared and the next placeholders
            ' bind from the first parameter again.
            oCommand1.Parameters.Clear()

            ' The outer Select * wraps both halves so that the optional Lb_Code filter and the
            ' Order By apply to the combined rows. Priority falls back from the detail line to the
            ' header and then to 'L'.
            sSql = "Select * From ( " & _
                   "Select 'OP' Type,Patprocdreqdet.Pr_Slno,To_Char(Patprocdreqmst.Prd_Date,'dd/mm/yyyy') Prd_Date," & _
                   "Initcap(Outlet.Ouc_Desc) Ouc_Desc, Patprocdreqmst.Do_Code,Patprocdreqdet.Pd_Code," & _
                   "Patprocdreqmst.Lb_Code,Prc_Drcomments, Prodescription.Cpt_Code,Patprocdreqmst.Us_Code,Nvl(Patprocdreqmst.Pk_Code,'N') Pk_Code, " & _
                   "Pdc_Desc,Initcap(Doc_Name) Doc_Name," & _
                   "Decode(Patprocdreqdet.Procedure_Priority,null,NVL (Patprocdreqmst.Prc_Priority, 'L'),Patprocdreqdet.Procedure_Priority) Prc_Priority, " & _
                   "Nvl(Patprocdreqdet.Prn_Qty,0) - (Nvl(Patprocdreqdet.Prn_Billqty,0) + Nvl(Patprocdreqdet.Prn_Cancelqty,0)) Pendingqty, " & _
                   "To_Char(Nvl(Prd_Ordered_Date,Patprocdreqmst.Prd_Date),'dd/mm/yyyy hh:mi:ss AM') Prd_Ordered_Date, " & _
                   "Packagemaster.Pkc_Desc,Patprocdreqdet.Remarks,Patient.Pt_No,Patient.Ptc_Ptname " & _
                   "From Patprocdreqmst,Patprocdreqdet,Prodescription,Doctor,Outlet,Packagemaster,Patient " & _
                   "Where Patprocdreqmst.Pr_Slno           = Patprocdreqdet.Pr_Slno " & _
                   "And Patprocdreqmst.Pt_No               = Patient.Pt_No " & _
                   "And Patprocdreqdet.Pd_Code             = Prodescription.Pd_Code " & _
                   "And Patprocdreqmst.Ou_Code             = Outlet.Ou_Code(+) " & _
                   "And Doctor.Do_Code                     = Patprocdreqmst.Do_Code " & _
                   "And Patprocdreqmst.Pk_Code             = Packagemaster.Pk_Code(+) " & _
                   "And Patprocdreqmst.Pt_No               = ? " & _
                   "And Patprocdreqmst.Ip_No Is Null " & _
                   "And Nvl(Patprocdreqdet.Pac_Mark,'N') <>'Y' " & _
                   "And Nvl(Patprocdreqmst.Prc_Cancel,'N') <>'C' "
            ' Binds the Pt_No placeholder of the OP half before any category or requisition
            ' parameters, because OleDb matches ? by position.
            oCommand1.Parameters.AddWithValue("?", If(ptNo, ""))

            sSql = sSql & sCondOp

            ' An empty code applies no category filter. "R" selects every active category of type
            ' R and needs no parameter. Any other code binds one parameter.
            If pcCode <> "" Then
                If pcCode <> "R" Then
                    sSql = sSql & "And Patprocdreqdet.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql = sSql & "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code = ?)) "
                    oCommand1.Parameters.AddWithValue("?", pcCode)
                Else
                    sSql = sSql & "And Patprocdreqdet.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql = sSql & "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' And Pcc_Status = 'Y'))) "
                End If
            End If

            ' BindPrSlNoList adds its parameters at this exact point, matching where its
            ' placeholders sit in the text. It is called again for the IP half because each half
            ' needs its own copies.
            sSql = sSql & "And Patprocdreqmst.Pr_Slno            In (" & BindPrSlNoList(oCommand1, prSlNo) & ") "
            sSql = sSql & "And Patprocdreqmst.Prc_Mhcode          = ? "
            ' The hospital code comes from Session("HoCode"); if the key is missing, ToString
            ' throws and the method returns Nothing.
            oCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            ' Same columns and joins as the OP half, but for headers that carry an Ip_No; the
            ' column order must stay identical for the UNION ALL.
            sSql = sSql & "Union All " & _
                          "Select 'IP' Type,Patprocdreqdet.Pr_Slno,To_Char(Patprocdreqmst.Prd_Date,'dd/mm/yyyy') Prd_Date," & _
                   "Initcap(Outlet.Ouc_Desc) Ouc_Desc, Patprocdreqmst.Do_Code,Patprocdreqdet.Pd_Code," & _
                   "Patprocdreqmst.Lb_Code,Prc_Drcomments, Prodescription.Cpt_Code,Patprocdreqmst.Us_Code,Nvl(Patprocdreqmst.Pk_Code,'N') Pk_Code, " & _
                   "Pdc_Desc,Initcap(Doc_Name) Doc_Name," & _
                   "Decode(Patprocdreqdet.Procedure_Priority,null,NVL (Patprocdreqmst.Prc_Priority, 'L'),Patprocdreqdet.Procedure_Priority) Prc_Priority, " & _
                   "Nvl(Patprocdreqdet.Prn_Qty,0) - (Nvl(Patprocdreqdet.Prn_Billqty,0) + Nvl(Patprocdreqdet.Prn_Cancelqty,0)) Pendingqty, " & _
                   "To_Char(Nvl(Prd_Ordered_Date,Patprocdreqmst.Prd_Date),'dd/mm/yyyy hh:mi:ss AM') Prd_Ordered_Date, " & _
                   "Packagemaster.Pkc_Desc,Patprocdreqdet.Remarks,Patient.Pt_No,Patient.Ptc_Ptname " & _
                   "From Patprocdreqmst,Patprocdreqdet,Prodescription,Doctor,Outlet,Packagemaster,Patient " & _
                   "Where Patprocdreqmst.Pr_Slno           = Patprocdreqdet.Pr_Slno " & _
                   "And Patprocdreqmst.Pt_No               = Patient.Pt_No " & _
                   "And Patprocdreqdet.Pd_Code             = Prodescription.Pd_Code " & _
                   "And Patprocdreqmst.Ou_Code             = Outlet.Ou_Code(+) " & _
                   "And Doctor.Do_Code                     = Patprocdreqmst.Do_Code " & _
                   "And Patprocdreqmst.Pk_Code             = Packagemaster.Pk_Code(+) " & _
                   "And Patprocdreqmst.Pt_No               = ? " & _
                   "And Patprocdreqmst.Ip_No Is Not Null " & _
                   "And Nvl(Patprocdreqdet.Pac_Mark,'N') <>'Y' " & _
                   "And Nvl(Patprocdreqmst.Prc_Cancel,'N') <>'C' "
            ' Second copy of Pt_No for the IP half, in the same relative order as the OP half's
            ' parameters.
            oCommand1.Parameters.AddWithValue("?", If(ptNo, ""))

            sSql = sSql & sCondIp

            If pcCode <> "" Then
                If pcCode <> "R" Then
                    sSql = sSql & "And Patprocdreqdet.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql = sSql & "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code = ?)) "
                    oCommand1.Parameters.AddWithValue("?", pcCode)
                Else
                    sSql = sSql & "And Patprocdreqdet.Pd_Code In (Select Pd_Code From Prodescription "
                    sSql = sSql & "Where Pg_Code In (Select Pg_Code From Progroup Where Pc_Code In (Select Pc_Code From Procategory Where Pcc_Type = 'R' And Pcc_Status = 'Y'))) "
                End If

            End If

            sSql = sSql & "And Patprocdreqmst.Pr_Slno            In (" & BindPrSlNoList(oCommand1, prSlNo) & ") "
            ' The closing parenthesis ends the derived table opened by the first Select * From (.
            sSql = sSql & "And Patprocdreqmst.Prc_Mhcode          = ? ) "
            oCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())

            If sOutletwiseItems = "Y" Then
                ' Compares the requisition header's Lb_Code with the outlet code passed in, after
                ' both halves are combined.
                sSql = sSql & " Where Lb_Code = ?"
                oCommand1.Parameters.AddWithValue("?", If(oucode, ""))
            End If
            ' The dates were turned into text above, so they are parsed back with the same masks
            ' to sort by time rather than alphabetically.
            sSql = sSql & " Order By Prc_Priority,To_Date(Prd_Ordered_Date,'dd/mm/yyyy hh:mi:ss AM') Asc,To_Date(Prd_Date,'dd/mm/yyyy') Asc"

            oCommand1.CommandText = sSql

            ' Load reads every row into the table before the reader and the connection close.
            Using reader As OleDb.OleDbDataReader = oCommand1.ExecuteReader
                dtRes.Load(reader)
            End Using
            oConn.Close()
            Return dtRes
        Catch ex As Exception
            objEx.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Callers get Nothing rather than an empty table on failure, so they must check for
            ' it.
            Return Nothing
        Finally
            ' Runs on success and on failure, so the connection is released even when Close is not
            ' reached.
            oCommand1.Dispose()
            oConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Turns a comma-separated list into one ? per item, adds a matching parameter to the command,
    ''' and returns the placeholders joined by commas for an IN clause. Items are trimmed, and one
    ''' pair of surrounding single quotes is removed with doubled quotes undone. For example, "'A1',
    ''' 'B''2',C3" binds A1, B'2 and C3 and returns "?,?,?".
    ''' </summary>
    Private Function BindPrSlNoList(ByVal command As OleDb.OleDbCommand, ByVal values As String) As String
        Dim placeholders As New List(Of String)
        ' An empty or null list still yields one empty item, so one empty-string parameter and a
        ' single "?" are produced and the IN clause stays valid.
        For Each item As String In If(values, "").Split(","c)
            Dim v As String = item.Trim()
            ' The length check keeps a lone quote character from being cut to a negative length.
            If v.Length >= 2 AndAlso v.StartsWith("'") AndAlso v.EndsWith("'") Then
                v = v.Substring(1, v.Length - 2).Replace("''", "'")
            End If
            placeholders.Add("?")
            command.Parameters.AddWithValue("?", v)
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

    ''' <summary>
    ''' Cancels the given requisition lines for a patient inside one transaction and returns, as
    ''' text, the row count of the last statement run. Any failure rolls back every update and log
    ''' row and returns Nothing. An empty list also returns Nothing because no statement runs.
    ''' </summary>
    Public Function CancelPendingProceduresFromBilling(ByVal ProcedureLst As List(Of InvestigationDto), ByVal ptNo As String, ByVal sRemarks As String) As String
        Dim objEx As New AppSettings, _
            oCommand1 As New OleDb.OleDbCommand, _
            oConn As New OleDb.OleDbConnection, _
            oCommon As New ClassDbFunctions, _
            oTrans As OleDb.OleDbTransaction, _
            returnValue As String, _
            sSql As String = ""

        Try
            oConn.ConnectionString = objEx.GetConnectionString()
            oConn.Open()
            oCommand1.Connection = oConn
            ' The transaction is attached to the command once, and every statement below runs
            ' inside it because the same command is reused.
            oTrans = oConn.BeginTransaction()
            oCommand1.Transaction = oTrans

            For Each procdure In ProcedureLst
                ' An empty ProcedureCode cancels every detail line of the requisition at once and
                ' writes no log row. Otherwise only the lines with that code are touched, and a
                ' log row follows.
                If procdure.ProcedureCode = "" Then
                    sSql = " UPDATE PATPROCDREQDET SET PAC_MARK ='Y', "
                    sSql = sSql & " BMC_SLNO ='', "
                    ' This sets the cancelled quantity to the full ordered quantity. For
                    ' example, Prn_Qty 3 with Prn_Cancelqty 1 becomes 3.
                    sSql = sSql & " PRN_CANCELQTY  = NVL(PRN_QTY,0) , "
                    sSql = sSql & " PRC_CANCELUSCODE= ?"
                    sSql = sSql & " where PR_SLNO=? "


                    oCommand1.CommandText = sSql
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("?", If(HttpContext.Current.Session("USERCODE"), ""))
                    oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))
                    returnValue = oCommand1.ExecuteNonQuery

                Else
                    sSql = " UPDATE PATPROCDREQDET SET PAC_MARK ='Y', "
                    sSql = sSql & " BMC_SLNO ='', "
                    ' Adds the requested quantity to what was already cancelled, so an earlier 1
                    ' plus a Quantity of 2 gives 3.
                    sSql = sSql & " PRN_CANCELQTY  = NVL(PRN_CANCELQTY,0)  + " & procdure.Quantity & ", "
                    sSql = sSql & " PRC_CANCELUSCODE= ?"
                    sSql = sSql & " where PR_SLNO=? and PD_CODE= ? "

                    oCommand1.CommandText = sSql
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("?", If(HttpContext.Current.Session("USERCODE"), ""))
                    oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))
                    oCommand1.Parameters.AddWithValue("?", procdure.ProcedureCode)
                    returnValue = oCommand1.ExecuteNonQuery

                    ' Records the line cancellation in APPLOG with action 'C' and DA_CODE left
                    ' empty. The parameters fill, in order, document number, description, patient,
                    ' session user, reason and creating user.
                    sSql = " INSERT INTO APPLOG(APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO,US_CODE,APC_REASON,DA_CODE,CREATED_US_CODE)"
                    ' The order date is formatted with the invariant culture so its text always
                    ' fits the dd/MM/yyyy hh:mi:ss AM mask, whatever the server culture.
                    sSql = sSql & " VALUES('OP',SYSDATE,?,to_date('" & procdure.Orderdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'CANCEL PENDING REQUESTION','','C',?,?,?,?,'',?)"
                    oCommand1.CommandText = sSql
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))
                    oCommand1.Parameters.AddWithValue("?", "CANCEL BILLING PENDING REQUISITION OF  ||" & ptNo & "||" & procdure.ProcedureCode)
                    oCommand1.Parameters.AddWithValue("?", If(ptNo, ""))
                    oCommand1.Parameters.AddWithValue("?", If(HttpContext.Current.Session("USERCODE"), ""))
                    oCommand1.Parameters.AddWithValue("?", If(sRemarks, ""))
                    oCommand1.Parameters.AddWithValue("?", If(CObj(procdure.UserCode), ""))
                    returnValue = oCommand1.ExecuteNonQuery
                End If
            Next

            ' Runs after all line updates, so each requisition is judged on its final quantities.
            ' A requisition that appears in several list items is checked, marked and logged once
            ' per item.
            For Each procdure In ProcedureLst
                'code for cancelling the requested item if cursor hanged during requesting of entire procedure
                sSql = "  select nvl(count(pr_slno),0) cnt from patprocdreqdet where pr_slno = ? "
                sSql = sSql & " GROUP BY pr_slno"
                ' HAVING keeps the group only when ordered minus cancelled sums to zero over all
                ' its lines. Lines of 3/3 and 2/2 give a row with count 2, while a line of 2/1
                ' leaves one open and returns no row.
                sSql = sSql & "  HAVING SUM(nvl(PRN_QTY, 0) - nvl(PRN_CANCELQTY, 0)) = 0"
                oCommand1.CommandText = sSql
                oCommand1.Parameters.Clear()
                oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))

                Dim scopeCount As Integer
                ' With no row, ExecuteScalar returns Nothing, which IsDBNull does not flag, and
                ' the result converts to 0. IIf evaluates both branches, so the query runs twice.
                scopeCount = IIf(IsDBNull(oCommand1.ExecuteScalar()) = False, _
                                 oCommand1.ExecuteScalar(), 0)

                If scopeCount > 0 Then

                    ' Marks the whole requisition header cancelled, with the caller's remarks as
                    ' the reason, so the pending query above no longer returns it.
                    sSql = " update patprocdreqmst set prc_cancel='C',PRC_CANCELREASON=? "
                    sSql = sSql & " where PR_SLNO=?"

                    oCommand1.CommandText = sSql
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("?", If(sRemarks, ""))
                    oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))
                    returnValue = oCommand1.ExecuteNonQuery

                    ' Logs the header cancellation with the same layout as the line log, but with
                    ' no procedure code in the description.
                    sSql = " INSERT INTO APPLOG(APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO,US_CODE,APC_REASON,DA_CODE,CREATED_US_CODE)"
                    sSql = sSql & " VALUES('OP',SYSDATE,?,to_date('" & procdure.Orderdate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss AM'),'CANCEL PENDING REQUESTION','','C',?,?,?,?,'',?)"
                    oCommand1.CommandText = sSql
                    oCommand1.Parameters.Clear()
                    oCommand1.Parameters.AddWithValue("?", If(procdure.PRSlno, ""))
                    oCommand1.Parameters.AddWithValue("?", "CANCEL BILLING PENDING REQUISITION OF  ||" & ptNo)
                    oCommand1.Parameters.AddWithValue("?", If(ptNo, ""))
                    oCommand1.Parameters.AddWithValue("?", If(HttpContext.Current.Session("USERCODE"), ""))
                    oCommand1.Parameters.AddWithValue("?", If(sRemarks, ""))
                    oCommand1.Parameters.AddWithValue("?", If(CObj(procdure.UserCode), ""))
                    returnValue = oCommand1.ExecuteNonQuery
                End If
            Next

            ' Commits only after both loops succeed, so no part of the cancellation is visible to
            ' other sessions before then.
            oTrans.Commit()
            oConn.Close()
            Return returnValue

        Catch ex As Exception
            ' oTrans is Nothing only if opening the connection or starting the transaction failed.
            If oTrans IsNot Nothing Then oTrans.Rollback()
            objEx.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand1.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the customer billed for one patient insurance entry of a hospital. When the Multi
    ''' setting is "N" or missing, the customer comes from the insurer, with the TPA joined
    ''' optionally. Otherwise entries without a TPA take the insurer's customer and entries with one
    ''' take the TPA's customer.
    ''' </summary>
    Public Function GetCustomerForInsurance(ByVal insSlno As String, ByVal mhcode As String) As DataTable


        Dim objEx As New AppSettings, _
            oCommand1 As New OleDb.OleDbCommand, _
            oConn As New OleDb.OleDbConnection, _
            sSql As String = "", _
            dtRes As New DataTable
        Dim sQuery As String = ""
        Try
            oConn.ConnectionString = objEx.GetConnectionString()
            oConn.Open()
            oCommand1.Connection = oConn


            ' Only the first row's value is used. With no row or a null flag it is empty and the extra
            ' hospital filter below is skipped.
            sQuery = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            oCommand1.CommandText = sQuery
            Dim centerMul As Object
            centerMul = Convert.ToString(oCommand1.ExecuteScalar())

            Dim strCenter As String
            ' A missing Multi key is treated as "N"; any other value selects the union form below.
            strCenter = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(strCenter) Then
                strCenter = "N"

            End If
            If strCenter = "N" Then
                sSql = sSql & "Select Customer.Cu_Code,Customer.Cuc_Name Customer,Ptc_Copayded_Insslno,replace(replace(Customer.cuc_gstin,chr(10),''),chr(13),'') CUC_GSTIN,nvl(CUC_APPLYIGST,'N') CUC_APPLYIGST "
                sSql = sSql & "From Patinsurance , "
                sSql = sSql & "  Insurancemaster, "
                sSql = sSql & "  Tpamaster, "
                sSql = sSql & "Customer "
                sSql = sSql & "WHERE Patinsurance.in_code   = insurancemaster.in_code "
                sSql = sSql & "AND patinsurance.Tp_Code   = Tpamaster.Tp_Code(+) "
                sSql = sSql & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                sSql = sSql & "AND Patinsurance.Ins_Slno  =? "
                sSql = sSql & "AND Patinsurance.PTC_MHCODE    =? "
                oCommand1.Parameters.AddWithValue("?", If(insSlno, ""))
                oCommand1.Parameters.AddWithValue("?", If(mhcode, ""))
                ' For a central hospital the entry must also belong to the session hospital, which
                ' binds a third parameter after insSlno and mhcode.
                If centerMul = "Y" Then
                    sSql = sSql & "   AND PATINSURANCE.PTC_MHCODE=? "
                    oCommand1.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString.Trim)
                End If
            Else
                ' The outer select drops CUC_APPLYIGST, so this form returns four columns while
                ' the other form returns five.
                sSql = "Select Cu_Code,Customer,Ptc_Copayded_Insslno,CUC_GSTIN From ("
                sSql = sSql & "Select Customer.Cu_Code,Customer.Cuc_Name Customer,Ptc_Copayded_Insslno,replace(replace(Customer.cuc_gstin,chr(10),''),chr(13),'') CUC_GSTIN,nvl(CUC_APPLYIGST,'N') CUC_APPLYIGST "
                sSql = sSql & "FROM patinsurance , "
                sSql = sSql & "  insurancemaster, "
                sSql = sSql & "  CUSTOMER "
                sSql = sSql & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                sSql = sSql & "AND INSURANCEMASTER.CU_CODE = CUSTOMER.CU_CODE "
                sSql = sSql & "AND Patinsurance.Ins_Slno   =? "
                sSql = sSql & "AND Patinsurance.PTC_MHCODE =? "
                ' TP_CODE IS NULL here and IS NOT NULL in the second half put each entry in
                ' exactly one half.
                sSql = sSql & "AND PATINSURANCE.TP_CODE   IS NULL "
                sSql = sSql & "UNION ALL "
                sSql = sSql & "Select Customer.Cu_Code,Customer.Cuc_Name Customer,Ptc_Copayded_Insslno,replace(replace(Customer.cuc_gstin,chr(10),''),chr(13),'') CUC_GSTIN,nvl(CUC_APPLYIGST,'N') CUC_APPLYIGST "
                sSql = sSql & "FROM PATINSURANCE, "
                sSql = sSql & "  INSURANCEMASTER, "
                sSql = sSql & "  TPAMASTER, "
                sSql = sSql & "  CUSTOMER "
                sSql = sSql & "WHERE PATINSURANCE.IN_CODE  = INSURANCEMASTER.IN_CODE "
                sSql = sSql & "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE "
                sSql = sSql & "AND TPAMASTER.CU_CODE       = CUSTOMER.CU_CODE "
                sSql = sSql & "AND PATINSURANCE.TP_CODE  IS NOT NULL "
                sSql = sSql & "AND Patinsurance.Ins_Slno   =? "
                sSql = sSql & "AND PATINSURANCE.PTC_MHCODE = ?) "
                ' Each half has its own insSlno and mhcode placeholders, so both values are bound
                ' twice, in half order.
                oCommand1.Parameters.AddWithValue("?", If(insSlno, ""))
                oCommand1.Parameters.AddWithValue("?", If(mhcode, ""))
                oCommand1.Parameters.AddWithValue("?", If(insSlno, ""))
                oCommand1.Parameters.AddWithValue("?", If(mhcode, ""))
            End If

            oCommand1.CommandText = sSql

            Using reader As OleDb.OleDbDataReader = oCommand1.ExecuteReader
                dtRes.Load(reader)
            End Using

            Return dtRes
        Catch ex As Exception
            objEx.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand1.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Reads the billing counter's refund block flag for result entry, reading null as 'N'. An
    ''' unknown counter gives an empty table.
    ''' </summary>
    Public Function GetblckResultEntryParam(ByVal bccode As String) As DataTable
        Dim objEx As New AppSettings, _
            oCommand1 As New OleDb.OleDbCommand, _
            oConn As New OleDb.OleDbConnection, _
            sSql As String = ""
        Try
            oConn.ConnectionString = objEx.GetConnectionString()
            oConn.Open()
            oCommand1.Connection = oConn
            Dim dtRes As New DataTable
            sSql = " select NVL(bcc_blrefundblckresultentry,'N') refundblck   "
            sSql = sSql & "from billcounter  "
            sSql = sSql & "where billcounter.BC_CODE = ?  "

            oCommand1.CommandText = sSql
            oCommand1.Parameters.AddWithValue("?", If(bccode, ""))

            Using reader As OleDb.OleDbDataReader = oCommand1.ExecuteReader
                dtRes.Load(reader)
            End Using
            Return dtRes
        Catch ex As Exception
            objEx.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand1.Dispose()
            oConn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Counts result rows for one bill line, procedure, count and hospital whose entry status is J
    ''' or Y. The count query always returns one row, so callers can test whether BillCOUNT is above
    ''' zero.
    ''' </summary>
    Public Function CheckLabResultEntry(ByVal bmcslno As String, ByVal pdCode As String, ByVal bmccnt As String, ByVal MhCode As String) As DataTable


        Dim objEx As New AppSettings, _
            oCommand1 As New OleDb.OleDbCommand, _
            oConn As New OleDb.OleDbConnection, _
            sSql As String = ""
        Try

            oConn.ConnectionString = objEx.GetConnectionString()
            oConn.Open()
            oCommand1.Connection = oConn

            Dim dtRes As New DataTable

            sSql = "SELECT NVL(COUNT(*),0) BillCOUNT "
            sSql = sSql & "FROM testresult "
            sSql = sSql & "WHERE bmc_slno   =? "
            sSql = sSql & "AND pd_code      = ? "
            sSql = sSql & "AND bmc_cnt      =? "
            sSql = sSql & "AND TSC_MHCODE   =? "
            sSql = sSql & "AND TSC_ENTERED IN ('J','Y')"

            oCommand1.CommandText = sSql
            oCommand1.Parameters.AddWithValue("?", If(bmcslno, ""))
            oCommand1.Parameters.AddWithValue("?", If(pdCode, ""))
            oCommand1.Parameters.AddWithValue("?", If(bmccnt, ""))
            oCommand1.Parameters.AddWithValue("?", If(MhCode, ""))

            Using reader As OleDb.OleDbDataReader = oCommand1.ExecuteReader
                dtRes.Load(reader)
            End Using
            Return dtRes
        Catch ex As Exception
            objEx.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oCommand1.Dispose()
            oConn.Dispose()
        End Try
    End Function
End Class
