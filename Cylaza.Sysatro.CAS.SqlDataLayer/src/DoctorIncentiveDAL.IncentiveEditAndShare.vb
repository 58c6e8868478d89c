' Loads and saves the doctor share amounts stored on individual billing lines, and lists doctors
' for selection while editing them, all through OLE DB with Oracle SQL (Nvl, Decode, To_Char, (+)
' outer joins). A type code selects the source: L and R read Billdetl, O reads Receiptdetl and S
' reads Patservice. Each of these read queries maps its table onto one common set of column
' aliases, so a single grid can show any of them. Edited rows go back through the update method,
' which must receive the same type code so the amount lands in the column it was read from. Each
' method opens and disposes its own connection, and after logging it reports failure by returning
' Nothing or False instead of rethrowing.
Imports System.Data.OleDb
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class DoctorIncentiveDAL

    ''' <summary>
    ''' Returns the lines of one document for share editing, chosen by sType, or Nothing if anything
    ''' fails. For L, R, O and S every row carries the same aliases (Bmc_Slno, Bmc_Cnt,
    ''' Procedurecode, Netamt, Bmn_Docshper, Bmn_Docshamt, plus the header totals repeated on each
    ''' line), so callers can bind them alike. LR and OR instead return a refund listing with a
    ''' different column set.
    ''' </summary>
    Public Function GetBillDetailsForIncentiveEdit(ByVal billSlno As String, ByVal sType As String) As DataTable
        Dim dt As New DataTable
        Dim oAppSettings As New AppSettings
        Dim oconn As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim cn As String = ""
        Dim by As String
        Try
            oconn.ConnectionString = oAppSettings.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn
            ' L reads the bill's own lines, takes the doctor from each detail row, and reads the
            ' share from Bmn_Docshper/Bmn_Docshamt.
            If sType = "L" Then
                cn = "Select Salutation.Sac_Alias,Billmast.Ptc_Name,Pattype.Ptc_Desc, Billmast.Bmc_Slno,Billmast.Bm_No Bm_No,To_Char(Billmast.Bmd_Date,'dd/MM/yyyy') Bmd_Date, Billmast.Bmc_Ipop Bmc_Ipop,Billmast.Pt_No Pt_No,Doctor.Doc_Name Doc_Name, " & _
                    "Billdetl.Bmc_Cnt,Vw_Prodescription.Pd_Code Procedurecode, Vw_Prodescription.Pdc_Desc Procedure,Vw_Prodescription.Pdc_Alias Alias, Nvl(Billdetl.Pdn_Qty,'0') Units,Nvl(Billdetl.Pdn_Rate,'0') Rate, Nvl(Billdetl.Bmn_Disper,'0') Disc,Nvl(Billdetl.Bmn_Disamt,'0') Discamt, " & _
                    "Nvl(Billdetl.Bmn_Deduct,'0') Deduct,Nvl(Billdetl.Rpn_Copayment,'0') Copayamt,Nvl(Billdetl.Bmn_Netamt,'0') Netamt,Billmast.Bmc_Remarks Bmc_Remarks, " & _
                    "Nvl(Billmast.Rpn_Ptpayable,'0') Rpn_Ptpayable,Nvl(Billmast.Bmn_Netamt,0) Bmn_Netamt, Nvl(Billmast.Bmn_Credit,'0') Bmn_Credit,Nvl(Billmast.Bmn_Groamt,'0') Bmn_Groamt, Nvl(Billmast.Bmn_Disamt,'0') Bmn_Disamt,Nvl(Billmast.Bmn_Totdeduct,'0') Bmn_Totdeduct, " & _
                    "(Select Nvl(Sum(Bmn_Netamt),0) From Billdetl Where Nvl(Rpc_Scheme,'N') = 'N' And  Billdetl.Bmc_Slno = Billmast.Bmc_Slno And Billmast.Sc_Code Is Not Null) Noninsuredamt, Nvl(Billmast.Bmn_Tottax,0) Bmn_Tottax,Nvl(Billmast.Bmn_Totcess,0) Bmn_Totcess, Nvl(Billdetl.Bmn_Docshper,0) Bmn_Docshper,Nvl(Billdetl.Bmn_Docshamt,0) Bmn_Docshamt " & _
                    "From Billmast,Billdetl,Salutation,Doctor,Vw_Prodescription,Pattype Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billmast.Sa_Code = Salutation.Sa_Code And Billdetl.Bmc_Do_Code = Doctor.Do_Code And Billdetl.Pd_Code = Vw_Prodescription.Pd_Code And " & _
                    "Billdetl.Mh_Code = Vw_Prodescription.Mh_Code And Billmast.Bmc_Ptcode = Pattype.Pt_Code And Billmast.Bmc_Slno = ? " & _
                    "Order By Billdetl.Bmc_Cnt Asc"
                ' OLE DB binds "?" placeholders by position, not by name, so the order of
                ' AddWithValue calls must match the order of "?" in the SQL. A Nothing serial is
                ' bound as an empty string, which Oracle treats as NULL, so the query then returns
                ' no rows.
                ocmd.Parameters.AddWithValue("?", If(billSlno, ""))
            ElseIf sType = "R" Then
                ' R limits the same bill to procedures whose category type is 'R' and joins
                ' Scanresult to take the doctor from Src_Raddocode instead of the detail row. It
                ' reads Bmn_Raddocshper/Bmn_Raddocshamt under the usual Bmn_Docshper/Bmn_Docshamt
                ' aliases, so the grid needs no special case. Because the Scanresult join is
                ' inner, a bill with no Scanresult row returns nothing.
                cn = "Select Salutation.Sac_Alias,Billmast.Ptc_Name,Pattype.Ptc_Desc, Billmast.Bmc_Slno,Billmast.Bm_No Bm_No,To_Char(Billmast.Bmd_Date,'dd/MM/yyyy') Bmd_Date, Billmast.Bmc_Ipop Bmc_Ipop,Billmast.Pt_No Pt_No,Doctor.Doc_Name Doc_Name, " & _
                    "Billdetl.Bmc_Cnt,Vw_Prodescription.Pd_Code Procedurecode, Vw_Prodescription.Pdc_Desc Procedure,Vw_Prodescription.Pdc_Alias Alias, Nvl(Billdetl.Pdn_Qty,'0') Units,Nvl(Billdetl.Pdn_Rate,'0') Rate, Nvl(Billdetl.Bmn_Disper,'0') Disc,Nvl(Billdetl.Bmn_Disamt,'0') Discamt, " & _
                    "Nvl(Billdetl.Bmn_Deduct,'0') Deduct,Nvl(Billdetl.Rpn_Copayment,'0') Copayamt,Nvl(Billdetl.Bmn_Netamt,'0') Netamt,Billmast.Bmc_Remarks Bmc_Remarks, " & _
                    "Nvl(Billmast.Rpn_Ptpayable,'0') Rpn_Ptpayable,Nvl(Billmast.Bmn_Netamt,0) Bmn_Netamt, Nvl(Billmast.Bmn_Credit,'0') Bmn_Credit,Nvl(Billmast.Bmn_Groamt,'0') Bmn_Groamt, Nvl(Billmast.Bmn_Disamt,'0') Bmn_Disamt,Nvl(Billmast.Bmn_Totdeduct,'0') Bmn_Totdeduct, " & _
                    "(Select Nvl(Sum(Bmn_Netamt),0) From Billdetl Where Nvl(Rpc_Scheme,'N') = 'N' And  Billdetl.Bmc_Slno = Billmast.Bmc_Slno And Billmast.Sc_Code Is Not Null) Noninsuredamt, Nvl(Billmast.Bmn_Tottax,0) Bmn_Tottax,Nvl(Billmast.Bmn_Totcess,0) Bmn_Totcess, Nvl(Billdetl.Bmn_Raddocshper,0) Bmn_Docshper,Nvl(Billdetl.Bmn_Raddocshamt,0) Bmn_Docshamt " & _
                "From Billmast,Billdetl,Salutation,Doctor,Vw_Prodescription,Pattype,Scanresult,Progroup,Procategory Where Billmast.Bmc_Slno = Billdetl.Bmc_Slno And Billmast.Bmc_Slno = Scanresult.Bmc_Slno And Vw_prodescription.Pg_Code = Progroup.Pg_Code And Progroup.Pc_Code = Procategory.Pc_Code And Procategory.Pcc_Type = 'R' And Billmast.Sa_Code = Salutation.Sa_Code And Scanresult.Src_Raddocode = Doctor.Do_Code And Billdetl.Pd_Code = Vw_Prodescription.Pd_Code And " & _
                    "Billdetl.Mh_Code = Vw_Prodescription.Mh_Code And Billmast.Bmc_Ptcode = Pattype.Pt_Code And Billmast.Bmc_Slno = ? " & _
                    "Order By Billdetl.Bmc_Cnt Asc"
                ocmd.Parameters.AddWithValue("?", If(billSlno, ""))
            ElseIf sType = "O" Then
                ' O reads receipts and renames receipt columns to the bill aliases: Rpc_Slno
                ' becomes Bmc_Slno and Rpc_Cnt becomes Bmc_Cnt, Bmc_Ipop is fixed to 'Op', remarks
                ' are empty and cess is 0. The (+) outer joins keep a receipt whose salutation or
                ' patient type has no match.
                cn = "Select Salutation.Sac_Alias,Receiptmast.Ptc_Name,Pattype.Ptc_Desc, Receiptmast.Rpc_Slno Bmc_Slno,Receiptmast.Rp_No Bm_No,To_Char(Receiptmast.Rpd_Date,'dd/MM/yyyy') Bmd_Date, 'Op' Bmc_Ipop,Receiptmast.Pt_No Pt_No,Doctor.Doc_Name Doc_Name, " & _
                "Receiptdetl.Rpc_Cnt Bmc_Cnt,Vw_Prodescription.Pd_Code Procedurecode, Vw_Prodescription.Pdc_Desc Procedure,Vw_Prodescription.Pdc_Alias Alias, Nvl(Receiptdetl.Rpn_Qty,'0') Units,Nvl(Receiptdetl.Rpn_Rate,'0') Rate, Nvl(Receiptdetl.Rpn_Disper,'0') Disc,Nvl(Receiptdetl.Rpn_Disamt,'0') Discamt, " & _
                "Nvl(Receiptdetl.Rpn_Deduct,'0') Deduct,Nvl(Receiptdetl.Rpn_Copayment,'0') Copayamt, Nvl(Receiptdetl.Rpn_Netamt,'0') Netamt,'' Bmc_Remarks, " & _
                "Nvl(Receiptmast.Rpn_Ptpayable,'0') Rpn_Ptpayable,Nvl(Receiptmast.Rpn_Netamt,0) Bmn_Netamt, Nvl(Receiptmast.Rpn_Credit,'0') Bmn_Credit,Nvl(Receiptmast.Rpn_Groamt,'0') Bmn_Groamt, Nvl(Receiptmast.Rpn_Disamt,'0') Bmn_Disamt,Nvl(Receiptmast.Rpn_Totdeduct,'0') Bmn_Totdeduct, " & _
                "(Select Nvl(Sum(Rpn_Netamt),0) From Receiptdetl Where Nvl(Rpc_Scheme,'N') = 'N' And  Receiptdetl.Rpc_Slno = Receiptmast.Rpc_Slno And Receiptmast.Sc_Code Is Not Null) Noninsuredamt, Nvl(Receiptmast.Rpn_Tottax,0) Bmn_Tottax,0 Bmn_Totcess, Nvl(Receiptdetl.Bmn_Docshper,0) Bmn_Docshper,Nvl(Receiptdetl.Bmn_Docshamt,0) Bmn_Docshamt " & _
                "From Receiptmast,Receiptdetl,Salutation,Doctor,Vw_Prodescription,Pattype " & _
                "Where Receiptmast.Rpc_Slno = Receiptdetl.Rpc_Slno And Receiptmast.Sa_Code = Salutation.Sa_Code(+) And Receiptdetl.Do_Code = Doctor.Do_Code And Receiptdetl.Pd_Code = Vw_Prodescription.Pd_Code And Receiptdetl.Mh_Code = Vw_Prodescription.Mh_Code And Receiptmast.Rpc_Ptcode = Pattype.Pt_Code (+)" & _
                "And Receiptmast.Rpc_Slno = ? " & _
                "Order By Receiptdetl.Rpc_Cnt Asc"
                ocmd.Parameters.AddWithValue("?", If(billSlno, ""))
            ElseIf sType = "LR" Then
                ' LR lists uncancelled refunds of uncancelled bills for the hospital code held in
                ' the session, and billSlno is not used. The payment type label is derived from
                ' Rfc_Cacr, and a code outside the listed letters yields a null Paymenttype.
                cn = "Select 'LR' Mtype,Rf_No Billno,Refundbillmast.Rfc_Slno Billslno, To_Char(Refundbillmast.Rfd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Refundbillmast.Rfd_Date Bmd_Date, " & _
                 "'Op' Billtype,'Op Bill' Smodule, Case When Refundbillmast.Rfc_Cacr  ='O' Then 'OP-Credit' When Refundbillmast.Rfc_Cacr ='C' Then 'Cash' When Refundbillmast.Rfc_Cacr ='R' Then 'Credit' " & _
                 "When Refundbillmast.Rfc_Cacr ='M' Then 'Complimentary' When Refundbillmast.Rfc_Cacr ='I' Then 'InPatient' End Paymenttype, Billmast.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, Refundbillmast.Rfn_Netamt Amount,Initcap(Users.Usc_Name) Username, Initcap((Select Sac_Alias From Salutation Where Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                 "From Refundbillmast,Billmast,Doctor,Users,Patient,Salutation " & _
                 "Where Refundbillmast.Bmc_Slno = Billmast.Bmc_Slno And Billmast.Do_Code = Doctor.Do_Code And Billmast.Pt_No = Patient.Pt_No And Billmast.Us_Code = Users.Us_Code And Patient.Sa_Code = Salutation.Sa_Code " & _
                 "And Nvl(Billmast.Bmc_Cancel,'N') = 'N' " & _
                 "And Billmast.Mh_Code = ? " & _
                 "And Refundbillmast.Mh_Code = ? " & _
                 "And Nvl(Refundbillmast.Rfc_Cancel,'N') = 'N' " & by
                ' Both placeholders take the same HoCode session value, one for the bill's
                ' hospital and one for the refund's, so a row matches only when both carry that
                ' code. A missing session value binds as an empty string.
                ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
                ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))

            ElseIf sType = "OR" Then
                ' OR is the receipt counterpart of LR, joining Refundreceiptmast to Receiptmast;
                ' its payment type has no 'I' (InPatient) case.
                cn = "Select 'OR' Mtype,Rf_No Billno,Refundreceiptmast.Rfc_Slno Billslno, To_Char(Refundreceiptmast.Rfd_Date,'dd/MM/yyyy hh12:mi:ss AM') Billdate,Refundreceiptmast.Rfd_Date Bmd_Date, " & _
                 "'Op' Billtype,'Op Bill' Smodule, Case When Refundreceiptmast.Rfc_Cacr  ='O' Then 'OP-Credit' When Refundreceiptmast.Rfc_Cacr ='C' Then 'Cash' When Refundreceiptmast.Rfc_Cacr ='R' Then 'Credit' " & _
                 "When Refundreceiptmast.Rfc_Cacr ='M' Then 'Complimentary' End Paymenttype, Receiptmast.Pt_No,Sac_Alias,Initcap(Patient.Ptc_Ptname) Ptname, Refundreceiptmast.Rfn_Netamt Amount,Initcap(Users.Usc_Name) Username, Initcap((Select Sac_Alias From Salutation Where Salutation.Sa_Code  = Doctor.Sa_Code) || ' ' || Doctor.Doc_Name ) Docname " & _
                 "From Refundreceiptmast,Receiptmast,Doctor,Users,Patient,Salutation " & _
                 "Where Refundreceiptmast.Rpc_Slno = Receiptmast.Rpc_Slno And Receiptmast.Do_Code = Doctor.Do_Code And Receiptmast.Pt_No = Patient.Pt_No And Receiptmast.Us_Code = Users.Us_Code And Patient.Sa_Code = Salutation.Sa_Code " & _
                 "And Nvl(Receiptmast.Rpc_Cancel,'N') = 'N' " & _
                 "And Receiptmast.Mh_Code = ? " & _
                 "And Refundreceiptmast.Mh_Code = ? " & _
                 "And Nvl(Refundreceiptmast.Rfc_Cancel,'N') = 'N' " & by
                ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
                ocmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session.Item("HoCode")), ""))
            ElseIf sType = "S" Then
                ' S reads one inpatient service row, reaching the patient through IPadmiss, with
                ' Bmc_Cnt fixed at 1 and the amounts computed rather than stored. Example: Svn_Qty
                ' 2, Svn_Rate 150 and Svn_Disamt 30 give Bmn_Groamt 300 and Netamt 270. With
                ' Rpc_Scheme 'N', Rpn_Ptpayable and Noninsuredamt are both 270. With 'Y',
                ' Rpn_Ptpayable is Ip_Copayment and Noninsuredamt is null, because that Decode has
                ' no default.
                cn = "Select Salutation.Sac_Alias,Patient.Ptc_Ptname Ptc_Name,Pattype.Ptc_Desc, Patservice.Sv_Slno Bmc_Slno,Patservice.Svc_No Bm_No,To_Char(Patservice.Svd_Date,'dd/MM/yyyy') Bmd_Date, 'Ip' Bmc_Ipop,Patient.Pt_No Pt_No,Doctor.Doc_Name Doc_Name, " & _
                   "1 Bmc_Cnt,Vw_Prodescription.Pd_Code Procedurecode, Vw_Prodescription.Pdc_Desc Procedure,Vw_Prodescription.Pdc_Alias Alias, Nvl(Patservice.Svn_Qty,'0') Units,Nvl(Patservice.Svn_Rate,'0') Rate, Nvl(Patservice.Svn_Disper,'0') Disc,Nvl(Patservice.Svn_Disamt,'0') Discamt, " & _
                   "0 Deduct,(Decode(Nvl(Rpc_Scheme,'N'),'Y',Nvl(Patservice.Ip_Copayment,0),0)) Copayamt, " & _
                   "(Nvl(Patservice.Svn_Qty,'0')*Nvl(Patservice.Svn_Rate,'0')) - Nvl(Patservice.Svn_Disamt,'0') Netamt,Svc_Remarks Bmc_Remarks, " & _
                   "(Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)),Nvl(Patservice.Ip_Copayment,0))) Rpn_Ptpayable, " & _
                   "(Nvl(Patservice.Svn_Qty,'0')*Nvl(Patservice.Svn_Rate,'0')) - Nvl(Patservice.Svn_Disamt,'0') Bmn_Netamt, 0 Bmn_Credit,(Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) Bmn_Groamt, Nvl(Patservice.Svn_Disamt,'0') Bmn_Disamt," & _
                   "0 Bmn_Totdeduct, (Decode(Nvl(Rpc_Scheme,'N'),'N',((Nvl(Patservice.Svn_Qty,0) * Nvl(Patservice.Svn_Rate,0)) - Nvl(Svn_Disamt,0)))) Noninsuredamt, Nvl(Patservice.Svn_Tottax,'0') Bmn_Tottax,0 Bmn_Totcess, Nvl(Patservice.Svc_Docshper,0) Bmn_Docshper,Nvl(Patservice.Svc_Docshamt,0) Bmn_Docshamt " & _
                   "From Patservice,IPadmiss,Patient,Salutation,Doctor,Vw_Prodescription,Pattype Where Patservice.Ip_No = Ipadmiss.Ip_No And Ipadmiss.Pt_No = Patient.Pt_No And Patient.Sa_Code = Salutation.Sa_Code And Patservice.Do_Code = Doctor.Do_Code And Patservice.Pd_Code = Vw_Prodescription.Pd_Code And Patservice.Svc_Mhcode = Vw_Prodescription.Mh_Code And Patient.Pt_Code = Pattype.Pt_Code And Patservice.Sv_Slno = ?"
                ocmd.Parameters.AddWithValue("?", If(billSlno, ""))
            End If

            ' If sType matches none of the branches, cn stays empty and ExecuteReader throws, so
            ' the caller gets Nothing from the catch.
            ocmd.CommandText = cn
            ' DataTable.Load takes every row and the column schema from the reader, and the Using
            ' block closes the reader before the connection is closed.
            Using odr As OleDb.OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(odr)
            End Using
            oconn.Close()
            Return dt
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request, which exists only while a web
            ' request is being served; the HoCode session reads above depend on the same context.
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing, not an empty table, signals failure; a serial that matches nothing yields
            ' an empty table instead.
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes each DTO's Shareamt to the share column that matches its Type, all inside one
    ''' transaction, and returns True only if every update ran. Billslno, Pdcode and Bmccnt are
    ''' compared with the columns the read method exposes as Bmc_Slno, Procedurecode and Bmc_Cnt.
    ''' </summary>
    Public Function UpdateDoctorShareAmount(ByVal _ListDoctorShare As List(Of DoctorShareDto)) As Boolean
        Dim oAppSettings As New AppSettings
        Dim oconn As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim cn As String = ""
        Dim objClassDbFunctions As New ClassDbFunctions
        Dim strSQL As String = ""
        Dim otrans As OleDb.OleDbTransaction = Nothing
        Try
            oconn.ConnectionString = oAppSettings.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn
            ' The transaction starts before any update so that a failure on any row undoes the
            ' earlier ones. The command must be enlisted in it, because OLE DB rejects a command
            ' without its Transaction set on a connection that has a pending transaction.
            otrans = oconn.BeginTransaction
            ocmd.Transaction = otrans
            ' A Nothing list skips the loop and commits an empty transaction, so the method still
            ' returns True; an empty list behaves the same way.
            If Not IsNothing(_ListDoctorShare) Then
                For Each oDoctorShareDto As DoctorShareDto In _ListDoctorShare
                    With oDoctorShareDto
                        ' L writes Bmn_Docshamt on Billdetl, while R writes Bmn_Raddocshamt on the
                        ' same rows, mirroring the columns the read query aliases for each type. A
                        ' line is identified by serial, procedure code and line counter together.
                        If .Type = "L" Then
                            strSQL = "Update Billdetl Set Bmn_Docshamt = ? Where Bmc_Slno = ? And Pd_Code = ? And Bmc_Cnt = ?"
                            ' Parameters are cleared for each row because the command object is
                            ' reused across the loop, and positional binding would otherwise
                            ' include the previous row's values.
                            ocmd.Parameters.Clear()
                            ocmd.Parameters.AddWithValue("?", .Shareamt)
                            ocmd.Parameters.AddWithValue("?", If(.Billslno, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Pdcode, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Bmccnt, ""))
                        ElseIf .Type = "R" Then
                            strSQL = "Update Billdetl Set Bmn_Raddocshamt = ? Where Bmc_Slno = ? And Pd_Code = ? And Bmc_Cnt = ?"
                            ocmd.Parameters.Clear()
                            ocmd.Parameters.AddWithValue("?", .Shareamt)
                            ocmd.Parameters.AddWithValue("?", If(.Billslno, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Pdcode, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Bmccnt, ""))
                        ElseIf .Type = "O" Then
                            strSQL = "Update Receiptdetl Set Bmn_Docshamt = ? Where Rpc_Slno = ? And Pd_Code = ? And Rpc_Cnt = ?"
                            ocmd.Parameters.Clear()
                            ocmd.Parameters.AddWithValue("?", .Shareamt)
                            ocmd.Parameters.AddWithValue("?", If(.Billslno, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Pdcode, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Bmccnt, ""))
                        ' S has no line counter in its key, so every Patservice row with that
                        ' serial and procedure code receives the amount. No branch updates the
                        ' share percentage, only the amount.
                        ElseIf .Type = "S" Then
                            strSQL = "Update Patservice Set Svc_Docshamt = ? Where Sv_Slno = ? And Pd_Code = ?"
                            ocmd.Parameters.Clear()
                            ocmd.Parameters.AddWithValue("?", .Shareamt)
                            ocmd.Parameters.AddWithValue("?", If(.Billslno, ""))
                            ocmd.Parameters.AddWithValue("?", If(.Pdcode, ""))
                        End If
                        ' Runs whichever SQL and parameters the branch set. The number of affected
                        ' rows is not checked, so a key that matches nothing still counts as
                        ' success.
                        ocmd.CommandText = strSQL
                        ocmd.ExecuteNonQuery()
                    End With
                Next
            End If
            ' Commit runs only after the loop has written every row, so the edits are saved
            ' together or not at all.
            otrans.Commit()
            oconn.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes every update made so far; otrans is Nothing only when the failure
            ' came before BeginTransaction, such as while opening the connection.
            If otrans IsNot Nothing Then otrans.Rollback()
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' False tells the caller the batch was rolled back; the exception details go only to
            ' the log.
            Return False
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active doctors linked to hospital mhCode, numbered in name order. With sRad "Y" it
    ''' keeps only departments of type 'R', and a non-blank sWord filters by name or code.
    ''' </summary>
    Public Function GetDoctors(ByVal mhCode As String, Optional ByVal sWord As String = "", Optional ByVal sRad As String = "") As DataTable
        Dim dt As New DataTable
        Dim cn As String = ""
        Dim oAppSettings As New AppSettings
        Dim oconn As New OleDb.OleDbConnection
        Dim ocmd As New OleDb.OleDbCommand
        Dim objClassDbFunctions As New ClassDbFunctions
        Try
            oconn.ConnectionString = oAppSettings.GetConnectionString
            oconn.Open()
            ocmd.Connection = oconn
            ' row_number over doc_name numbers the rows 1, 2, 3 and so on in the same name order
            ' as the final Order By, which gives a serial column for display.
            cn = " SELECT row_number() over (order by doctor.doc_name  ) Sl,doctor.do_code, "
            cn = cn & "       doctor.doc_name, "
            cn = cn & "       doctor.DOC_QUAL, "
            cn = cn & "       speciality.SPC_DESC, "
            cn = cn & "       department.DPC_DESC ,multihospital.mhc_desc"
            cn = cn & "  FROM doctor, "
            cn = cn & "       speciality, "
            cn = cn & "       department, "
            cn = cn & "       doctor_multi, "
            cn = cn & "      multihospital "
            cn = cn & " WHERE     doctor_multi.do_code = doctor.do_code "
            cn = cn & "       AND doctor.sp_code = speciality.sp_code "
            ' The (+) makes multihospital an outer join, so a doctor_multi row whose hospital code
            ' has no multihospital entry still appears, with a null mhc_desc.
            cn = cn & "       AND doctor_multi.mh_code = multihospital.mh_code(+) "
            cn = cn & "       AND speciality.dp_code = department.dp_code "
            ' A doctor must be active both in doctor_multi for this hospital and in doctor itself.
            cn = cn & "       AND (doctor_multi.DOC_STATUS = 'Y') "
            cn = cn & "       AND (doctor.DOC_STATUS = 'Y') "
            ' This is the first "?" in the statement, so mhCode must be the first parameter added.
            ' The optional department filter has no placeholder and does not shift the order.
            cn = cn & "       AND DOCTOR_MULTI.MH_CODE = ? "
            ocmd.Parameters.AddWithValue("?", If(mhCode, ""))
            If sRad = "Y" Then
                cn = cn & "   And Department.Dpc_Dptype = 'R' "
            End If
            ' sWord is trimmed only for this test, so the bound value keeps any surrounding
            ' spaces.
            If sWord.Trim.Length > 0 Then
                cn = cn & " AND (DOCTOR.DOC_NAME LIKE '%' || ? || '%'"
                cn = cn & " OR DOCTOR.DO_CODE LIKE '%' || ? || '%')"
                ' The same word is bound twice, once for each "?", to search both name and code.
                ' It is uppercased and commas become spaces, so "smith,j" is searched as "SMITH J"
                ' inside '%…%' against the stored values as they are.
                ocmd.Parameters.AddWithValue("?", sWord.ToUpper.Replace(",", " "))
                ocmd.Parameters.AddWithValue("?", sWord.ToUpper.Replace(",", " "))
            End If
            cn = cn & "  Order by doctor.doc_name"
            ocmd.CommandText = cn
            Using odr As OleDb.OleDbDataReader = ocmd.ExecuteReader()
                dt.Load(odr)
            End Using
            oconn.Close()
            Return dt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Same failure contract as the bill reader: Nothing on error, and an empty table when
            ' no doctor matches.
            Return Nothing
        Finally
            ocmd.Dispose()
            oconn.Dispose()
        End Try
    End Function

End Class
