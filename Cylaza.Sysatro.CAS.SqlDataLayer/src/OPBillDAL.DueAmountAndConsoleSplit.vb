' Each method reads one piece of billing or session data from the database and returns it as a
' DataTable or a string. Every method opens its own OleDbConnection from
' AppSettings.GetConnectionString and runs a query with positional "?" parameters. On any
' exception it logs through AppSettings.SaveTextToFile and returns Nothing, so callers must test
' for Nothing rather than catch. The command and connection are disposed in Finally on both paths.
' GetPatientAppointmentNotes and GetPrintConfirmParameter take the hospital code from the session
' key "HoCode" instead of from an argument.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core


Partial Public Class OPBillDAL

    ''' <summary>
    ''' Returns one row per document for patient ptNo at hospital mhCode, with credit, received,
    ''' refunded and outstanding totals. Only documents whose received plus refunded differ from
    ''' credit are returned.
    ''' </summary>
    Public Function GetDueAmountDetails(ByVal ptNo As String, ByVal mhCode As String) As DataTable
        Dim appSet As New AppSettings
        Dim odtDetl As DataTable
        Dim odrDetl As OleDbDataReader
        Dim ocmDetl As New OleDbCommand
        Dim ocnDetl As New OleDbConnection
        Dim stQuery As String = ""
        odtDetl = New DataTable
        Try
            ocnDetl.ConnectionString = appSet.GetConnectionString()
            ocnDetl.Open()
            ocmDetl.Connection = ocnDetl

            ' The inner union has eight branches, each tagged with a Module code, and the outer
            ' query groups by Op_No, date, name and module. This regrouping merges an OPC bill's
            ' own row with its refund row into one line. Every branch except IPC keeps only
            ' customers with Cuc_Insurance = 'H' and Cacr = 'R'. The IPC branch takes
            ' patient-payable amounts from Disbillmast with Dmc_Cacr = 'C' and a blank customer
            ' name. The Having clause drops settled documents. Example: credit 1000, received 600
            ' and refunded 400 give 1000 = 1000, so the row is dropped. With received 500 instead,
            ' the row stays with Outstanding 500.
            stQuery = "Select Module,Op_No,Opd_Date,Cuc_Name,Sum(Credit) Credit,Sum(Received) Received,Sum(Refunded) Refunded,Sum(Credit - (Received + Refunded) ) Outstanding From (" & _
                                " Select 'OPC' Module,Opbillmast.Op_No,To_Char(Opbillmast.Opd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date, Cuc_Name,Sum(Nvl(Opn_Credit,0)) Credit,Sum(Nvl(Opn_Crrecvd,0)) Received,Sum(0) Refunded" & _
                                " From Opbillmast,Customer Where Opbillmast.Cu_Code= Customer.Cu_Code And Opc_Cacr = 'R' And Nvl(Opn_Cancel,'N') = 'N' And Pt_No = ? And Opbillmast.Mh_Code = ? And Cuc_Insurance = 'H' Group By Opbillmast.Op_No,Opbillmast.Opd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'OPC' Module,Opbillmast.Op_No,To_Char(Opbillmast.Opd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date, Cuc_Name,0 Credit,0 Received,Sum(Nvl(Ron_Credit,0)+Nvl(Ron_Cash,0)+Nvl(Ron_Cheque,0)+Nvl(Ron_Card,0)) Refunded" & _
                                " From Opbillrefundmast,Opbillmast,Customer" & _
                                " Where Opbillrefundmast.Opc_Slno = Opbillmast.Opc_Slno And Opbillmast.Cu_Code = Customer.Cu_Code And Opbillrefundmast.Roc_Cancel Is Null And Nvl(Opbillmast.Opn_Cancel,'N')= 'N' And Opbillmast.Pt_No = ?" & _
                                " And Opbillmast.Mh_Code = ? And Opbillrefundmast.Mh_Code = ? And Cuc_Insurance = 'H' And Opbillmast.Opc_Cacr = 'R' Group By Opbillmast.Op_No,Opbillmast.Opd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'RPC' Module,Receiptmast.Rp_No Rp_No,To_Char(Receiptmast.Rpd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date, Cuc_Name,Sum(Nvl(Rpn_Netamt,0)) Credit,Sum(Nvl(Rpn_Outcoll,0)) Received,Sum(Nvl(Rpn_Refund,0)) Refunded" & _
                                " From Receiptmast,Customer Where Receiptmast.Cu_Code = Customer.Cu_Code And Customer.Cuc_Insurance = 'H' And Nvl(Rpc_Cancel,'N') = 'N' And Rpc_Cacr = 'R' And Mh_Code = ? And Pt_No = ?" & _
                                " Group By Receiptmast.Rp_No,Receiptmast.Rpd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'BL' Module,Billmast.Bm_No Op_No,To_Char(Billmast.Bmd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date,Cuc_Name, Sum(Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) Credit,Sum(Nvl(Bmn_Outcoll,0)) Received,0 Refunded" & _
                                " From Billmast,Customer Where Billmast.Cu_Code = Customer.Cu_Code And Customer.Cuc_Insurance = 'H' And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Cacr = 'R' And Mh_Code = ? And Pt_No = ?" & _
                                " Group By Billmast.Bm_No,Billmast.Bmd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'PH' Module,Pbillmast.Bm_No Op_No,To_Char(Pbillmast.Bmd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date,Cuc_Name, Sum(Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0) + Nvl(Bmn_Saletaxcr,0) + Nvl (Bmn_Cesscr, 0)) Credit," & _
                                " Sum(Nvl(Bmn_Saletaxcrcoll,0) + Nvl(Bmn_Cesscrcoll,0) + Nvl(Bmn_Outcoll,0)) Received, Sum(Nvl((Select Sum(Nvl(Mrn_Amount,0)  +Nvl(Mrn_Saletax,0) + Nvl(Mrn_Cess,0) - Nvl(Mrn_Disamt,0)) From Mretdetl" & _
                                " Where Mretdetl.Bmc_Slno = Pbillmast.Bmc_Slno And Mretdetl.Mrc_Cancel= 'N' And Mrc_Cacr ='R'),0)) Refunded" & _
                                " From Pbillmast,Customer Where Pbillmast.Cu_Code = Customer.Cu_Code And Customer.Cuc_Insurance = 'H' And Nvl(Bmc_Cancel,'N') = 'N' And Bmc_Cacr = 'R' And Mh_Code = ? And Pt_No = ?" & _
                                " Group By Pbillmast.Bm_No,Pbillmast.Bmd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'CAN' Module,Canbillmast.Cm_No Op_No,To_Char(Canbillmast.Cmd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date,Cuc_Name, Sum(Nvl(Cmn_Netamt,0)) Credit,Sum(Nvl(Cmn_Outcoll,0)) Received,0 Refunded" & _
                                " From Canbillmast,Customer Where Canbillmast.Cu_Code = Customer.Cu_Code And Customer.Cuc_Insurance = 'H' And Nvl(Cmc_Cancel,'N') = 'N' And Cmc_Cacr = 'R' And Cmc_Mhcode = ? And Pt_No = ?" & _
                                " Group By Canbillmast.Cm_No,Canbillmast.Cmd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'IPR' Module,Disbillmast.Dm_No,To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date,Cuc_Name, Sum(Nvl(Dmn_Finalcredit,0) + Nvl(Dmn_Finalptpayable,0)) Credit," & _
                                " Sum(Nvl(Dmn_Crrecvd,0) + Nvl(Dmn_Chrecvd,0) + Nvl(Dmn_Servicetaxcoll,0) + Nvl(Dmn_Edcesstaxcoll,0) + Nvl(Dmn_Shedcesstaxcoll,0) + Nvl(Dmn_Salestaxcrcoll,0) + Nvl(Dmn_Cesscrcoll,0)) Received,0 Refunded" & _
                                " From Disbillmast,Customer Where Disbillmast.Cu_Code = Customer.Cu_Code And Customer.Cuc_Insurance = 'H' And (Dmn_Finalcredit > 0 Or  Dmn_Finalptpayable > 0)" & _
                                " And Nvl(Dmc_Cancel,'N') = 'N' And Pt_No = ? And Mh_Code = ? And Dmc_Cacr = 'R'" & _
                                " Group By Disbillmast.Dm_No,Disbillmast.Dmd_Date,Cuc_Name" & _
                                " Union All" & _
                                " Select 'IPC' Module,Disbillmast.Dm_No,To_Char(Disbillmast.Dmd_Date,'dd/MM/yyyy hh12:mi:ss AM') Opd_Date,'' Cuc_Name, Sum(Nvl(Dmn_Finalptpayable,0)) Credit,Sum(Nvl(Dmn_Chrecvd,0) + Nvl(Dmn_Salestaxchcoll,0) + Nvl(Dmn_Cesschcoll,0)) Received, 0 Refunded" & _
                                " From Disbillmast Where Nvl(Dmc_Cancel,'N') = 'N' And Dmn_Finalptpayable > 0 And Pt_No = ? And Mh_Code = ? And Dmc_Cacr = 'C'" & _
                                " Group By Disbillmast.Dm_No,Disbillmast.Dmd_Date" & _
                                " )" & _
                                " Group By Op_No, Opd_Date, Cuc_Name,Module" & _
                                " Having Sum(Nvl(Received,0)+ Nvl(Refunded,0)) <> Sum(Nvl(Credit,0))"
            ocmDetl.CommandText = stQuery
            ' OleDb binds parameters by position, so this array must follow the order of the "?"
            ' markers branch by branch. That order is pt/mh, then pt/mh/mh (the refund branch
            ' checks both bill and refund hospital), then mh/pt four times, then pt/mh twice. That
            ' makes 17 values. If a branch or filter in the query changes, this array must be
            ' reordered to match. A Nothing argument is sent as an empty string.
            For Each paramValue As String In New String() {ptNo, mhCode, ptNo, mhCode, mhCode, mhCode, ptNo, mhCode, ptNo, mhCode, ptNo, mhCode, ptNo, ptNo, mhCode, ptNo, mhCode}
                ' The name "?" has no effect on binding; only the order of AddWithValue calls
                ' matters.
                ocmDetl.Parameters.AddWithValue("?", If(paramValue, ""))
            Next
            odrDetl = ocmDetl.ExecuteReader
            ' The Using block disposes the reader once Load has copied every row into the table.
            Using odrDetl
                odtDetl.Load(odrDetl)
            End Using
            Return odtDetl
        Catch ex As Exception
            ' The log text includes HttpContext.Current.Request.RawUrl, so this handler expects to
            ' run inside an HTTP request.
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmDetl.Dispose()
            ocnDetl.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Currancy column of the Hospital table. The query has no filter, and
    ''' ExecuteScalar takes the first column of the first row returned.
    ''' </summary>
    Public Function GetCurrency() As String
        Dim appSet As New AppSettings
        Dim ocnDetl As New OleDbConnection
        Dim ocmDetl As New OleDbCommand
        Dim stQuery As String = ""
        Dim strCurr As String

        Try

            ocnDetl.ConnectionString = appSet.GetConnectionString()
            ocnDetl.Open()
            ocmDetl.Connection = ocnDetl

            stQuery = "Select Nvl(Currancy,'') Currancy From Hospital"
            ocmDetl.CommandText = stQuery
            Dim scalar As Object = ocmDetl.ExecuteScalar
            ' A NULL column comes back as DBNull and becomes an empty string. If the table has no
            ' rows, ExecuteScalar returns Nothing, CStr keeps it as Nothing, and the caller gets
            ' Nothing.
            strCurr = If(Convert.IsDBNull(scalar), "", CStr(scalar))
            Return strCurr

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmDetl.Dispose()
            ocnDetl.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the patient number and remarks for booking serial slno, limited to rows whose
    ''' Lh_Code equals the session's "HoCode".
    ''' </summary>
    Public Function GetPatientAppointmentNotes(ByVal slno As String) As DataTable
        Dim appSet As New AppSettings
        Dim haCmd As New OleDbCommand
        Dim haConn As New OleDbConnection
        Dim dtAppointment As New DataTable
        Dim stQuery As String = ""
        Dim adpAppointment As OleDbDataReader

        Try
            haConn.ConnectionString = appSet.GetConnectionString()
            haConn.Open()
            haCmd.Connection = haConn
            stQuery = " Select Pt_No, Ptc_Remarks From Advbookblck Where Bk_Slno = ? And Lh_Code = ?"
            haCmd.CommandText = stQuery
            ' The parameter names are ignored by OleDb, so the slno value must be added before the
            ' hospital code to match the order of the "?" markers.
            haCmd.Parameters.AddWithValue("@BkSlno", If(slno, ""))
            ' If "HoCode" is missing from the session, ToString throws. The exception is caught
            ' and logged, and Nothing is returned.
            haCmd.Parameters.AddWithValue("@LhCode", HttpContext.Current.Session("HoCode").ToString)
            adpAppointment = haCmd.ExecuteReader()
            Using adpAppointment
                dtAppointment.Load(adpAppointment)
            End Using
            ' The connection is closed here and disposed again in Finally, which does no harm.
            haConn.Close()
            Return dtAppointment
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            haCmd.Dispose()
            haConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the terminal, OS user, SID and serial number of the database session behind this
    ''' call's own connection. It reads v$session filtered to the SID that sys_context reports for
    ''' the current session. Because each call opens a fresh connection, the row describes that
    ''' connection, not the caller's other connections.
    ''' </summary>
    Public Function GetSessionDetails() As DataTable
        Dim appSet As New AppSettings
        Dim haCmd As New OleDbCommand
        Dim haConn As New OleDbConnection
        Dim dtAppointment As New DataTable
        Dim stQuery As String = ""

        Try
            haConn.ConnectionString = appSet.GetConnectionString()
            haConn.Open()
            haCmd.Connection = haConn
            stQuery = "select terminal,osuser,SID,Serial# from v$session where SID in (SELECT sys_context('USERENV', 'SID') FROM DUAL)"
            haCmd.CommandText = stQuery
            Using adpAppointment As OleDbDataReader = haCmd.ExecuteReader()
                dtAppointment.Load(adpAppointment)
            End Using
            haConn.Close()
            Return dtAppointment
        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            haCmd.Dispose()
            haConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the other OP bills tied to bill serial opcSlno through Opbillvisitdocdetl. Each row
    ''' gives Op_No, Opc_Cacr and Opc_Slno.
    ''' </summary>
    Public Function SpiltConsoleBills(ByVal opcSlno As String, ByVal opNo As String) As DataTable
        Dim appSet As New AppSettings
        Dim haCmd As New OleDbCommand
        Dim haConn As New OleDbConnection
        Dim dtOpdetl As New DataTable
        Dim stQuery As String = ""
        Dim adpOpd As OleDbDataReader

        Try
            haConn.ConnectionString = appSet.GetConnectionString()
            haConn.Open()
            haCmd.Connection = haConn
            ' An empty opNo, or Nothing, which VB compares as equal to "", makes the method look
            ' up the bill's own Op_No. That value is then used to exclude the starting bill from
            ' the result.
            If opNo = "" Then
                stQuery = "Select Op_No From Opbillmast Where Opc_Slno = ?"
                haCmd.CommandText = stQuery
                haCmd.Parameters.AddWithValue("@OpcSlno", If(opcSlno, ""))
                ' ExecuteScalar returns Nothing when no bill has this serial. Nothing is later
                ' sent as an empty string, so in that case no row is excluded by Op_No.
                opNo = haCmd.ExecuteScalar
                ' The parameters are cleared so the next query's three positional values start at
                ' the first marker. Otherwise the leftover slno would shift every value by one.
                haCmd.Parameters.Clear()
            End If

            ' Opbillvisitdocdetl pairs a cash serial with a credit serial, so the union searches
            ' both directions. Given 500 as either side of a pair, it finds 500's partner. The
            ' Op_No filter then drops rows that share the starting bill's number.
            stQuery = "Select Op_No,Opc_Cacr,Opc_Slno From Opbillmast Where Opc_Slno In ( " & _
                      "Select Opc_Slnocash From Opbillvisitdocdetl Where Opc_Slnocedit = ? Union All " & _
                      "Select Opc_Slnocedit From Opbillvisitdocdetl Where Opc_Slnocash = ?) And Op_No <> ?"
            haCmd.CommandText = stQuery
            ' The first two values are both opcSlno, one for each half of the union, followed by
            ' opNo for the Op_No filter.
            haCmd.Parameters.AddWithValue("@OpcSlnocedit", If(opcSlno, ""))
            haCmd.Parameters.AddWithValue("@OpcSlnocash", If(opcSlno, ""))
            haCmd.Parameters.AddWithValue("@OpNo", If(opNo, ""))
            adpOpd = haCmd.ExecuteReader()
            Using adpOpd
                dtOpdetl.Load(adpOpd)
            End Using

            haConn.Close()
            Return dtOpdetl

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            haCmd.Dispose()
            haConn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Opc_Print flag from VW_OPPARAM for the session hospital, with 'N' when the
    ''' column is NULL.
    ''' </summary>
    Public Function GetPrintConfirmParameter() As String
        Dim appSet As New AppSettings
        Dim ocnDetl As New OleDbConnection
        Dim ocmDetl As New OleDbCommand
        Dim stQuery As String = ""
        Dim Result As String = ""

        Try

            ocnDetl.ConnectionString = appSet.GetConnectionString()
            ocnDetl.Open()
            ocmDetl.Connection = ocnDetl

            stQuery = "Select Nvl(Opc_Print,'N') Opc_Print From VW_OPPARAM where MH_CODE=?"
            ocmDetl.CommandText = stQuery
            ' CStr of a missing session value gives Nothing, which the If turns into an empty
            ' string. Unlike GetPatientAppointmentNotes, a missing "HoCode" does not throw here;
            ' the query simply finds no hospital.
            ocmDetl.Parameters.AddWithValue("@MhCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            ' When no row matches, ExecuteScalar returns Nothing, and the method returns Nothing
            ' just as it does on error.
            Result = ocmDetl.ExecuteScalar
            Return Result

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmDetl.Dispose()
            ocnDetl.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the Transblcklog screen codes logged for OP bill serial opcSlno under the four
    ''' listed screens. An empty table means no such log entry exists for the bill.
    ''' </summary>
    Public Function CheckForDetailBillModification(ByVal opcSlno As String) As DataTable
        Dim appSet As New AppSettings
        Dim haCmd As New OleDbCommand
        Dim haConn As New OleDbConnection
        Dim dtOpdetl As New DataTable
        Dim stQuery As String = ""

        Try
            haConn.ConnectionString = appSet.GetConnectionString()
            haConn.Open()
            haCmd.Connection = haConn

            ' Only the codes 'CBLB', 'CBPB', 'CBSR' and 'CBOB' count. Entries from other screens,
            ' or from other modules with the same serial, are not returned.
            stQuery = "Select Trc_Screen From Transblcklog Where Trc_Module='OP' And Trc_Screen In ('CBLB','CBPB','CBSR','CBOB') And Trc_Pkslno= ?"
            haCmd.CommandText = stQuery
            haCmd.Parameters.AddWithValue("@TrcPkslno", If(opcSlno, ""))
            Using adpOpd As OleDbDataReader = haCmd.ExecuteReader()
                dtOpdetl.Load(adpOpd)
            End Using

            haConn.Close()
            Return dtOpdetl

        Catch ex As Exception
            appSet.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            haCmd.Dispose()
            haConn.Dispose()
        End Try
    End Function

End Class
