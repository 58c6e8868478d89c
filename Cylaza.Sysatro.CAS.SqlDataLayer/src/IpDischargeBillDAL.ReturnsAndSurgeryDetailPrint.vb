' Builds the rows for the detailed discharge-bill print of medicine returns and surgery charges,
' totals lab refunds, and changes an inpatient's insurance or room scheme inside one transaction.
' Each method opens its own OleDb connection from AppSettings, builds Oracle SQL piece by piece,
' and binds values by position, so each AddWithValue must come in the same order as the ? marks it
' fills. The print queries split every amount into Ptpay, Noninsurd and Copay according to a
' scheme flag. Errors are logged through SaveTextToFile, and the command and connection are
' disposed in Finally on every path.
Imports System
Imports System.Web
Imports System.Data.OleDb

Partial Public Class IpDischargeBillDAL


    ''MEDICINE RETURN

    ''' <summary>
    ''' For Print (Detailed)
    ''' </summary>
    Public Function MedicineReturnForDetailPrint(ByVal dmcSlno As String, ByVal ipNo As String) As DataTable
        ' Returns one row per non-cancelled medicine-return line on a non-cancelled pharmacy bill
        ' for the given admission number and discharge serial. If any step throws, the error is
        ' logged and the function ends without a Return, so the caller receives Nothing instead of
        ' a DataTable.
        Dim oDbHelpers As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSQL As String = ""
        Try
            con.ConnectionString = oDbHelpers.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The scalar subquery's ? is the first marker in the statement, so the session HoCode
            ' must be bound before ipNo and dmcSlno.
            sSQL = sSQL + "SELECT (SELECT Ipc_Phcode FROM Ipparam Where Mh_Code = ?) Pc_Code,"
            cmd.Parameters.AddWithValue("@HoCode", "" & HttpContext.Current.Session("HoCode"))
            ' Pharmacy is outer-joined, and Oracle treats a null as empty in ||, so a bill with no
            ' pharmacy row still gets the description "MEDICINE RETURN-".
            sSQL = sSQL + " 'MEDICINE RETURN' || '-' "
            sSQL = sSQL + "  || Pharmacy.Phc_Name Pcc_Desc, "
            sSQL = sSQL + "  'MRET' Type, "
            sSQL = sSQL + "  Initcap(Meddesc.Itc_Desc) Pdc_Desc, "
            sSQL = sSQL + "  TO_CHAR(Mretdetl.Mrd_Date,'dd/MM/yyyy') Billdate, "
            sSQL = sSQL + "  NVL(Mrn_Qty,0) Qty, "
            sSQL = sSQL + "  NVL(Mrn_Loose,0) Loose, "
            ' The rate depends on Itc_Mrptype: 'N' keeps the MRP, 'B' divides it by pack and
            ' strip, and any other value divides it by strip only. With an MRP of 120, pack 10 and
            ' strip 3, 'B' gives 4 and other values give 40.
            sSQL = sSQL + "  DECODE(Mretdetl.Itc_Mrptype,'N',Mretdetl.Itn_Mrp,'B',Mretdetl.Itn_Mrp/Mretdetl.Itn_Pack /Mretdetl.Itn_Strip,Mretdetl.Itn_Mrp / Mretdetl.Itn_Strip) Rate, "
            sSQL = sSQL + "  NVL(Mretdetl.Mrn_Amount,0) Gross, "
            sSQL = sSQL + "  NVL(Mretdetl.Mrn_Disamt,0) Discount, "
            sSQL = sSQL + "  NVL(Mretdetl.Mrn_Amount,0)                                 - NVL(Mretdetl.Mrn_Disamt,0) Netamount, "
            ' These three columns split the net amount by scheme. With amount 500, discount 50 and
            ' copayment 100: a scheme of 'N' gives Ptpay 450, Noninsurd 450 and Copay 0; 'Y' gives
            ' Ptpay 100, Noninsurd 0 and Copay 100. A flag that is neither value gives Ptpay 100
            ' but Copay 0.
            sSQL = sSQL + "  DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Mretdetl.Mrn_Amount,0) - NVL(Mretdetl.Mrn_Disamt,0)),NVL(Mretdetl.Rpn_Rtcopayment,0)) Ptpay, "
            sSQL = sSQL + "  DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Mretdetl.Mrn_Amount,0) - NVL(Mretdetl.Mrn_Disamt,0)),0) Noninsurd, "
            sSQL = sSQL + "  DECODE(NVL(Rpc_Scheme,'N'),'Y',NVL(Mretdetl.Rpn_Rtcopayment,0),0) Copay,NVL(Rpc_Scheme,'N') Rpc_Scheme "
            sSQL = sSQL + "FROM Pbillmast, "
            sSQL = sSQL + "  Mretdetl, "
            sSQL = sSQL + "  Pharmacy, "
            sSQL = sSQL + "  Meddesc "
            sSQL = sSQL + "WHERE Pbillmast.Bmc_Slno          = Mretdetl.Bmc_Slno "
            ' The (+) keeps bills whose Ou_Code has no matching Pharmacy row.
            sSQL = sSQL + "AND Pbillmast.Ou_Code             = Pharmacy.Ou_Code(+) "
            sSQL = sSQL + "AND Mretdetl.It_Code              = Meddesc.It_Code "
            sSQL = sSQL + "AND Pbillmast.Ip_No               = ? "
            ' Prefixing "" turns a Nothing argument into an empty string before it is bound.
            cmd.Parameters.AddWithValue("@IpNo", "" & ipNo)
            sSQL = sSQL + "AND Pbillmast.Dmc_Slno            = ? "
            cmd.Parameters.AddWithValue("@DmcSlno", "" & dmcSlno)
            ' A null cancel flag counts as not cancelled, on both the return line and its bill.
            sSQL = sSQL + "AND NVL(Mretdetl.Mrc_Cancel,'N')  = 'N' "
            sSQL = sSQL + "AND NVL(Pbillmast.Bmc_Cancel,'N') = 'N'"

            cmd.CommandText = sSQL
            ' Load reads every row into the table before Using closes the reader.
            Using oDbDataReader As OleDbDataReader = cmd.ExecuteReader()
                oDataTable.Load(oDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oDbHelpers.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the total net refund on non-cancelled refund bills linked to non-cancelled bills of
    ''' this admission and discharge serial. On an exception it logs and ends without a Return,
    ''' which yields the Double default of 0.
    ''' </summary>
    Public Function LabRefundForDetailPrint(ByVal dmcSlno As String, ByVal ipNo As String) As Double
        Dim oDbHelpers As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sSQL As String = ""
        Try
            con.ConnectionString = oDbHelpers.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' SUM over no rows is null, so the outer NVL turns "no refunds" into 0. The inner NVL
            ' stops a null Rfn_Netamt from being added as null.
            sSQL = sSQL + "SELECT Nvl(SUM(NVL(Refundbillmast.Rfn_Netamt,0)),0) Amount "
            sSQL = sSQL + "FROM Refundbillmast, "
            sSQL = sSQL + "  Billmast "
            sSQL = sSQL + "WHERE Billmast.Bmc_Slno                = Refundbillmast.Bmc_Slno "
            sSQL = sSQL + "AND Billmast.Ip_No                     = ? "
            cmd.Parameters.AddWithValue("@IpNo", "" & ipNo)
            sSQL = sSQL + "AND Billmast.Dmc_Slno                  = ? "
            cmd.Parameters.AddWithValue("@DmcSlno", "" & dmcSlno)
            sSQL = sSQL + "AND NVL(Billmast.Bmc_Cancel,'N')       = 'N' "
            sSQL = sSQL + "AND NVL(Refundbillmast.Rfc_Cancel,'N') = 'N'"
            cmd.CommandText = sSQL
            Return CDbl(cmd.ExecuteScalar)
        Catch ex As Exception
            oDbHelpers.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''To get Surgery Details For DetailPrint
    Public Function SurgeryForDetailPrint(ByVal dmcSlno As String, ByVal ipNo As String, ByVal topUp As String) As DataTable
        ' Combines four kinds of surgery charge for the admission: the operation fee, the theatre
        ' fee, procedure detail lines and other item lines. The rows are then grouped and totalled
        ' per surgery, description and date.
        Dim oDbHelpers As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim oDataTable As New DataTable
        Dim sSQL As String = ""
        Try
            con.ConnectionString = oDbHelpers.GetConnectionString
            con.Open()
            cmd.Connection = con

            ' The outer query sums each group and reports Qty as a fixed 1. Several charges with
            ' the same surgery code, descriptions and bill date therefore print as one line. For
            ' example, two theatre rows of 300 and 200 on the same day become one line with a Rate
            ' and Gross of 500.
            sSQL = sSQL + "SELECT Pc_Code,Pcc_Desc,Pdc_Desc,Billdate,1 Qty,Sum(Rate) Rate, "
            sSQL = sSQL + "Sum(Gross) Gross,Sum(Discount) Discount,Sum(Netamount) Netamount,"
            sSQL = sSQL + "Sum(Ptpay) Ptpay,Sum(Noninsurd) Noninsurd,Sum(Copay) Copay From ( "
            sSQL = sSQL + "SELECT Surmast.Sr_Code Pc_Code, "
            sSQL = sSQL + "  Surmast.Src_Desc Pcc_Desc, "
            ' The operation fee is labelled with the Procategory description of the category that
            ' Ipparam.Ipc_Oper names for the session HoCode.
            sSQL = sSQL + "  (SELECT Initcap(Procategory.Pcc_Desc) From Procategory Where Pc_Code In (Select Ipparam.Ipc_Oper From Ipparam Where Mh_Code = ?)) Pdc_Desc, "
            cmd.Parameters.AddWithValue("@HoCode", "" & HttpContext.Current.Session("HoCode"))
            sSQL = sSQL + "  TO_CHAR(Srd_Date,'dd/MM/yyyy') Billdate, "
            sSQL = sSQL + "  1 Qty, "
            sSQL = sSQL + "  NVL(Srn_Operation,0) Rate, "
            sSQL = sSQL + "  NVL(Srn_Operation,0) Gross, "
            sSQL = sSQL + "  NVL(Patsurgery.Srn_Operdis,0)  Discount, "
            sSQL = sSQL + "  (NVL(Srn_Operation,0) - NVL(Patsurgery.Srn_Operdis,0)) Netamount, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Operscheme,'N'),'N',(NVL(Srn_Operation,0) - NVL(Patsurgery.Srn_Operdis,0)),NVL(Srn_Opercopayamt,0))) Ptpay, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Operscheme,'N'),'N',(NVL(Srn_Operation,0) - NVL(Patsurgery.Srn_Operdis,0)),0)) Noninsurd, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Operscheme,'N'),'Y',NVL(Srn_Opercopayamt,0),0)) Copay "
            sSQL = sSQL + "FROM Patsurgery, "
            sSQL = sSQL + "  Surmast "
            sSQL = sSQL + "WHERE Patsurgery.Sr_Code           = Surmast.Sr_Code "
            sSQL = sSQL + "AND NVL(Patsurgery.Src_Cancel,'N') = 'N' "
            sSQL = sSQL + "AND Patsurgery.Ip_No               = ? "
            cmd.Parameters.AddWithValue("@IpNo", "" & ipNo)
            sSQL = sSQL + "AND Patsurgery.Dmc_Slno            = ? "
            cmd.Parameters.AddWithValue("@DmcSlno", "" & dmcSlno)
            ' topUp "TC" keeps only scheme-covered charges and "NI" only uncovered ones. Any other
            ' value adds no filter, so both kinds are returned. Each branch applies the same rule
            ' to its own scheme column.
            If topUp = "TC" Then
                sSQL = sSQL + "AND NVL(Srn_Operscheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSQL = sSQL + "AND NVL(Srn_Operscheme,'N') = 'N' "
            End If

            sSQL = sSQL + "UNION ALL "
            ' The theatre branch repeats the operation branch using the Srn_Theater amount, its
            ' own discount and copayment columns, the Srn_Therscheme flag and the Ipparam.Ipc_Ther
            ' category.
            sSQL = sSQL + "SELECT Surmast.Sr_Code Pc_Code, "
            sSQL = sSQL + "  Surmast.Src_Desc Pcc_Desc, "
            sSQL = sSQL + "  (SELECT Initcap(Procategory.Pcc_Desc) From Procategory Where Pc_Code In (Select Ipparam.Ipc_Ther From Ipparam Where Mh_Code = ? )) Pdc_Desc, "
            ' The second set of HoCode, IpNo and DmcSlno values has to be bound again, because
            ' OleDb fills each ? in order and cannot reuse an earlier value.
            cmd.Parameters.AddWithValue("@HoCode2", "" & HttpContext.Current.Session("HoCode"))
            sSQL = sSQL + "  TO_CHAR(Srd_Date,'dd/MM/yyyy') Billdate, "
            sSQL = sSQL + "  1 Qty, "
            sSQL = sSQL + "  NVL(Srn_Theater,0) Rate, "
            sSQL = sSQL + "  NVL(Srn_Theater,0) Gross, "
            sSQL = sSQL + "  NVL(Srn_Theardis,0) Discount, "
            sSQL = sSQL + "  (NVL(Srn_Theater,0) - NVL(Srn_Theardis,0)) Netamount, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Therscheme,'N'),'N',(NVL(Srn_Theater,0) - NVL(Srn_Theardis,0)),NVL(Srn_Thercopayamt,0))) Ptpay, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Therscheme,'N'),'N',(NVL(Srn_Theater,0) - NVL(Srn_Theardis,0)),0)) Noninsurd, "
            sSQL = sSQL + "  (DECODE(NVL(Srn_Therscheme,'N'),'Y',NVL(Srn_Thercopayamt,0),0)) Copay "
            sSQL = sSQL + "FROM Patsurgery, "
            sSQL = sSQL + "  Surmast "
            sSQL = sSQL + "WHERE Patsurgery.Sr_Code           = Surmast.Sr_Code "
            sSQL = sSQL + "AND NVL(Patsurgery.Src_Cancel,'N') = 'N' "
            sSQL = sSQL + "AND Patsurgery.Ip_No               = ? "
            cmd.Parameters.AddWithValue("@IpNo2", "" & ipNo)
            sSQL = sSQL + "AND Patsurgery.Dmc_Slno            = ? "
            cmd.Parameters.AddWithValue("@DmcSlno2", "" & dmcSlno)
            If topUp = "TC" Then
                sSQL = sSQL + "AND NVL(Srn_Therscheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSQL = sSQL + "AND NVL(Srn_Therscheme,'N') = 'N' "
            End If

            sSQL = sSQL + "UNION ALL "
            ' Procedure detail lines take their description from the Procategory row of each
            ' Patsurdetl line, and they are included only when neither the surgery nor the line is
            ' cancelled.
            sSQL = sSQL + "SELECT Surmast.Sr_Code Pc_Code, "
            sSQL = sSQL + "  Surmast.Src_Desc Pcc_Desc, "
            sSQL = sSQL + "  Initcap(Procategory.Pcc_Desc) Pdc_Desc, "
            sSQL = sSQL + "  TO_CHAR(Patsurdetl.Srd_Date,'dd/MM/yyyy') Billdate, "
            sSQL = sSQL + "  1 Qty, "
            sSQL = sSQL + "  NVL(Patsurdetl.Srn_Amount,0) Rate, "
            sSQL = sSQL + "  NVL(Patsurdetl.Srn_Amount,0) Gross, "
            sSQL = sSQL + "  NVL(Patsurdetl.Srn_Discount,0) Discount, "
            sSQL = sSQL + "  NVL(Patsurdetl.Srn_Amount,0)                                  - NVL(Patsurdetl.Srn_Discount,0) Netamount, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Patsurdetl.Srn_Amount,0) - NVL(Patsurdetl.Srn_Discount,0)),NVL(Patsurdetl.Rpn_Copayment,0))) Ptpay, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Patsurdetl.Srn_Amount,0) - NVL(Patsurdetl.Srn_Discount,0)),0)) Noninsurd, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'Y',NVL(Patsurdetl.Rpn_Copayment,0),0)) Copay "
            sSQL = sSQL + "FROM Patsurdetl, "
            sSQL = sSQL + "  Patsurgery, "
            sSQL = sSQL + "  Procategory, "
            sSQL = sSQL + "  Surmast "
            sSQL = sSQL + "WHERE Patsurgery.Sr_Code           = Surmast.Sr_Code "
            sSQL = sSQL + "AND Patsurgery.Sr_Slno             = Patsurdetl.Sr_Slno "
            sSQL = sSQL + "AND Procategory.Pc_Code            = Patsurdetl.Pc_Code "
            sSQL = sSQL + "AND NVL(Patsurgery.Src_Cancel,'N') = 'N' "
            sSQL = sSQL + "AND NVL(Patsurdetl.Src_Cancel,'N') = 'N' "
            sSQL = sSQL + "AND Patsurgery.Ip_No               = ? "
            cmd.Parameters.AddWithValue("@IpNo3", "" & ipNo)
            sSQL = sSQL + "AND Patsurgery.Dmc_Slno            = ? "
            cmd.Parameters.AddWithValue("@DmcSlno3", "" & dmcSlno)
            If topUp = "TC" Then
                sSQL = sSQL + "AND NVL(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSQL = sSQL + "AND NVL(Rpc_Scheme,'N') = 'N' "
            End If
            sSQL = sSQL + "UNION ALL "
            ' Other item lines keep their own quantity and rate.
            sSQL = sSQL + "SELECT Surmast.Sr_Code Pc_Code, "
            sSQL = sSQL + "  Surmast.Src_Desc Pcc_Desc, "
            sSQL = sSQL + "  Initcap(Prodescription.Pdc_Desc) Pdc_Desc, "
            sSQL = sSQL + "  TO_CHAR(Patsurother.Srd_Date,'dd/MM/yyyy') Billdate, "
            sSQL = sSQL + "  NVL(Srn_Qty,0) Qty, "
            sSQL = sSQL + "  NVL(Patsurother.Srn_Rate,0) Rate, "
            ' Pdn_Amount holds the net value here, so Gross is rebuilt by adding the discount
            ' back. A Pdn_Amount of 900 with a discount of 100 gives Gross 1000, Discount 100 and
            ' Netamount 900.
            sSQL = sSQL + "  NVL(Patsurother.Pdn_Amount,0) + NVL(Patsurother.Srn_Discount,0) Gross, "
            sSQL = sSQL + "  NVL(Patsurother.Srn_Discount,0) Discount, "
            sSQL = sSQL + "  NVL(Patsurother.Pdn_Amount,0) Netamount, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Patsurother.Pdn_Amount,0)),NVL(Patsurother.Rpn_Copayment,0))) Ptpay, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'N',(NVL(Patsurother.Pdn_Amount,0)),0)) Noninsurd, "
            sSQL = sSQL + "  (DECODE(NVL(Rpc_Scheme,'N'),'Y',NVL(Patsurother.Rpn_Copayment,0),0)) Copay "
            sSQL = sSQL + "FROM Patsurother, "
            sSQL = sSQL + "  Patsurgery, "
            sSQL = sSQL + "  Prodescription, "
            sSQL = sSQL + "  Surmast "
            sSQL = sSQL + "WHERE Patsurgery.Sr_Code            = Surmast.Sr_Code "
            sSQL = sSQL + "AND Patsurgery.Sr_Slno              = Patsurother.Sr_Slno "
            sSQL = sSQL + "AND Prodescription.Pd_Code          = Patsurother.Pd_Code "
            sSQL = sSQL + "AND NVL(Patsurgery.Src_Cancel,'N')  = 'N' "
            sSQL = sSQL + "AND NVL(Patsurother.Src_Cancel,'N') = 'N' "
            sSQL = sSQL + "AND Patsurgery.Ip_No                = ? "
            cmd.Parameters.AddWithValue("@IpNo4", "" & ipNo)
            sSQL = sSQL + "AND Patsurgery.Dmc_Slno             = ? "
            cmd.Parameters.AddWithValue("@DmcSlno4", "" & dmcSlno)
            If topUp = "TC" Then
                sSQL = sSQL + "AND NVL(Rpc_Scheme,'N') = 'Y' "
            ElseIf topUp = "NI" Then
                sSQL = sSQL + "AND NVL(Rpc_Scheme,'N') = 'N' "
            End If
            ' Billdate is a dd/MM/yyyy string, so ordering by the string would put 15/12/2023
            ' before 02/01/2024. Converting it back with TO_DATE sorts the rows chronologically.
            sSQL = sSQL + ") Group By Pc_Code,Pcc_Desc,Pdc_Desc,Billdate Order By TO_DATE(Billdate,'dd/MM/yyyy'),Pcc_Desc,Pdc_Desc"
            ' By this point ten parameters are bound, three each for the first two branches and
            ' two each for the last two, in the order of their ? marks.
            cmd.CommandText = sSQL
            Using oDbDataReader As OleDbDataReader = cmd.ExecuteReader()
                oDataTable.Load(oDbDataReader)
            End Using
            Return oDataTable
        Catch ex As Exception
            oDbHelpers.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''For ChangeProcedureInsurance in IPTransaction
    Public Function GetProcedureInsurance(ByVal ipno As String, ByVal ptno As String, ByVal mhcode As String, ByVal sccode As String, ByVal insslno As String, Optional ByVal rccode As String = "", Optional ByVal frm As String = "", Optional ByVal rtCode As String = "") As Boolean
        ' Changes the insurance of an admission through PROC_IPCHANGEINSURANCE and updates
        ' Ipadmiss. In the non-ROM path it also writes an Applog entry. All steps share one
        ' transaction, which is committed only after the last statement succeeds. Returns True on
        ' commit, or False after logging any exception.
        Dim oDbHelpers As New AppSettings
        Dim con As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim sSQL As String = ""
        Dim clogdetl As String = ""
        Dim oDataTable As New DataTable
        Dim errs As String
        Dim copaysplit As String
        Dim declogdetl As String = ""
        Dim inslogdetl As String = ""
        Dim oTransaction As OleDbTransaction
        Try
            con.ConnectionString = oDbHelpers.GetConnectionString
            con.Open()
            cmd.Connection = con
            ' The command must be enlisted in the transaction before each statement runs on this
            ' connection.
            oTransaction = con.BeginTransaction()
            cmd.Transaction = oTransaction

            ' The admission row is read before any change so that its old Ins_Slno and Sc_Code can
            ' be written as the log's "before" value.
            sSQL = "Select * From Ipadmiss Where Ip_No = ?"
            cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
            cmd.CommandText = sSQL
            Using oDbDataReader As OleDbDataReader = cmd.ExecuteReader()
                oDataTable.Load(oDbDataReader)
            End Using
            ' The same command is reused for each statement, so the parameters are cleared after
            ' each one. Otherwise the next statement's positional ? marks would be filled with old
            ' values.
            cmd.Parameters.Clear()
            sSQL = ""
            ' In the "ROM" path the procedure is called with eight arguments: the six bound
            ' values, a literal 'Y', and the room type. This path then updates the rate code and
            ' writes no Applog entry.
            If frm = "ROM" Then
                sSQL = sSQL & "BEGIN "
                sSQL = sSQL & "  PROC_IPCHANGEINSURANCE(?,?,?,?,?,?"
                cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
                cmd.Parameters.AddWithValue("@PtNo", "" & ptno)
                cmd.Parameters.AddWithValue("@MhCode", "" & mhcode)
                cmd.Parameters.AddWithValue("@ScCode", "" & sccode)
                cmd.Parameters.AddWithValue("@InsSlno", "" & insslno)
                cmd.Parameters.AddWithValue("@RcCode", "" & rccode)
                ' A rtCode of "0" sends a literal Null as the last argument and binds nothing, so
                ' the ? count stays at six.
                If rtCode = "0" Then
                    sSQL = sSQL & " ,'Y',Null" & ") ; "
                Else
                    sSQL = sSQL & " ,'Y',?) ; "
                    cmd.Parameters.AddWithValue("@RtCode", "" & rtCode)
                End If
                sSQL = sSQL & "END;"
                ''update rccode
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                ' RC_CODE and IPC_CURRCCODE are both set to the same rccode.
                sSQL = " UPDATE ipadmiss SET RC_CODE = ?,IPC_CURRCCODE = ? WHERE ip_no = ?"
                cmd.Parameters.AddWithValue("@RcCode", "" & rccode)
                cmd.Parameters.AddWithValue("@CurRcCode", "" & rccode)
                cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            Else
                sSQL = sSQL & "BEGIN "
                sSQL = sSQL & "  PROC_IPCHANGEINSURANCE(?,?,?,?,?) ; "
                cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
                cmd.Parameters.AddWithValue("@PtNo", "" & ptno)
                cmd.Parameters.AddWithValue("@MhCode", "" & mhcode)
                cmd.Parameters.AddWithValue("@ScCode", "" & sccode)
                cmd.Parameters.AddWithValue("@InsSlno", "" & insslno)
                sSQL = sSQL & "END;"
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                ' The copay-deductible split defaults to "N" and is looked up only when a new
                ' insurance serial is given.
                copaysplit = "N"
                If insslno <> "" Then
                    sSQL = "Select Nvl(Ptc_Copayded_Insslno,'N') Ptc_Copayded_Insslno From Patinsurance Where Ins_Slno = ?"
                    cmd.Parameters.AddWithValue("@InsSlno", "" & insslno)
                    cmd.CommandText = sSQL
                    ' Any value other than "N" is stored as "Y". If no Patinsurance row matches,
                    ' ExecuteScalar returns Nothing and CStr turns it into an empty string, which
                    ' also becomes "Y".
                    copaysplit = CStr(cmd.ExecuteScalar)
                    cmd.Parameters.Clear()
                    If copaysplit <> "N" Then
                        ''copay deductible split
                        copaysplit = "Y"
                    End If
                End If

                ''Update Ipadmiss
                sSQL = " UPDATE ipadmiss SET SC_CODE = ?,INS_SLNO = ?,Ipc_Copayded_Split = ? WHERE ip_no = ?"
                ' The four values must be added in the order of the four ? marks in the UPDATE.
                cmd.Parameters.AddWithValue("@ScCode", "" & sccode)
                cmd.Parameters.AddWithValue("@InsSlno", "" & insslno)
                cmd.Parameters.AddWithValue("@CopaySplit", "" & copaysplit)
                cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
                ''Insert log for Change Insurance
                ''Insert Log
                sSQL = " Insert Into Applog (Apc_Module,Apd_Date,Apc_Docno,Apd_Docdate,Apc_Type, "
                ' The Values list mixes literals and ? marks. The first ? is the Apc_Docno, bound
                ' to ipno just below, and the rest follow the column order, so inserting a column
                ' means adding its marker and parameter in matching positions.
                sSQL = sSQL & "Apc_Before,Apc_Action,Apc_After,Pt_No,Us_Code,Apc_Reason,Created_Us_Code, "
                sSQL = sSQL & "Apc_Mhcode,Apc_Machine,Apc_Osuser,Apc_Modulefrom) "
                sSQL = sSQL & "     Values ('IP',Sysdate,?,Sysdate,'Change Insurance', "
                cmd.Parameters.AddWithValue("@IpNo", "" & ipno)
                ' errs is filled only when the admission row exists. If Ins_Slno is null, it
                ' starts with the scheme part, and if both are null, "" & errs binds an empty
                ' string.
                If oDataTable.Rows.Count > 0 Then
                    If Not IsDBNull(oDataTable.Rows(0)("Ins_Slno")) Then
                        errs = "Insslno : " & oDataTable.Rows(0)("Ins_Slno") & ""
                    End If
                    If Not IsDBNull(oDataTable.Rows(0)("Sc_Code")) Then
                        errs = errs & " Schemecode : " & oDataTable.Rows(0)("Sc_Code") & ""
                    End If
                End If
                sSQL = sSQL & "?, "
                cmd.Parameters.AddWithValue("@Before", "" & errs)
                sSQL = sSQL & "'I', "
                ' The room type is appended whenever rtCode is not "0", including the default
                ' empty string. For example, insslno 12, sccode S1 and rtCode "" give "Insslno :
                ' 12 Schemecode : S1 Room Type : ".
                inslogdetl = "Insslno : " & insslno & " Schemecode : " & sccode & ""
                inslogdetl = inslogdetl & IIf(rtCode <> "0", " Room Type : " & rtCode & "", "")
                sSQL = sSQL & "?, "
                cmd.Parameters.AddWithValue("@After", "" & inslogdetl)
                sSQL = sSQL & "?, "
                cmd.Parameters.AddWithValue("@PtNo", "" & ptno)
                sSQL = sSQL & "?, "
                ' Both Us_Code and Created_Us_Code come from the session UserCode.
                cmd.Parameters.AddWithValue("@UsCode", "" & HttpContext.Current.Session("UserCode"))
                sSQL = sSQL & "'Change Insurance', "
                sSQL = sSQL & "?, "
                cmd.Parameters.AddWithValue("@CreatedUsCode", "" & HttpContext.Current.Session("UserCode"))
                sSQL = sSQL & "?, "
                ' Apc_Mhcode is taken from the session HoCode, not from the mhcode argument that
                ' was passed to the procedure.
                cmd.Parameters.AddWithValue("@MhCode", "" & HttpContext.Current.Session("HoCode"))
                sSQL = sSQL & "?, "
                ' Environment.MachineName and Environment.UserName describe the host and account
                ' running this process, not the browser user.
                cmd.Parameters.AddWithValue("@Machine", "" & Environment.MachineName)
                sSQL = sSQL & "?, "
                cmd.Parameters.AddWithValue("@OsUser", "" & Environment.UserName)
                ' Apc_Modulefrom is a literal: "IP Bill Edit" when frm is "IPBILLEDIT", and "IP
                ' Discharge Billing" for every other value.
                sSQL = sSQL & "'" & IIf(frm = "IPBILLEDIT", "IP Bill Edit", "IP Discharge Billing") & "') "
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()
                cmd.Parameters.Clear()
            End If
            ' The commit happens only after every statement in the chosen branch has run without
            ' throwing.
            oTransaction.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            oDbHelpers.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' No commit is issued on this path, and the caller only sees False. The details are in
            ' the log written by SaveTextToFile.
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
End Class
