' Data-access functions of OPBillDAL that read outstanding patient dues, settled-due rows for
' printing, a deletion precondition for consolidated OP bills, an employee listing and two tax
' flags, all with Oracle SQL functions such as Nvl, Decode, Trunc and the (+) outer join. Each
' function opens its own OleDbConnection from AppSettings.GetConnectionString, binds positional
' "?" parameters and loads the result into a DataTable or reads a scalar. On any exception it logs
' through AppSettings.SaveTextToFile and returns Nothing, and the Finally block disposes the
' command and connection. Most queries take the facility code from the ASP.NET session key
' "HoCode", so they need a live HttpContext with session state. The functions share no state and
' can be called in any order.
Imports System
Imports System.Linq
Imports System.Data.OleDb

Partial Public Class OPBillDAL


    ''' <summary>
    ''' Returns the patient's unpaid amounts across modules as one UNION ALL of seven branches:
    ''' Billing, Pharmacy, two IP bill forms, Canteen, OP Visit and OP consolidated bills. Every
    ''' branch yields the same 17 columns in the same order, and the outer query takes the column
    ''' names of the first branch. Renaming a first-branch alias such as Cf_Amount or Bmd_Date
    ''' therefore breaks the outer Where and Order By, while aliases in later branches have no
    ''' effect.
    ''' </summary>
    Public Function GetDueCollectionDetails(ByVal ptNo As String) As DataTable
        Dim dbSettings As New AppSettings
        Dim dtDueCollection As DataTable
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim query As String = ""
        dtDueCollection = New DataTable
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            ' OleDb binds "?" by position, not by name, so each AddWithValue follows the text that
            ' holds its placeholder, in the same order. The finished text has 20 placeholders and
            ' the code adds 20 parameters; inserting a condition means adding its parameter at the
            ' matching point.
            query = "Select"
            query += " Bm_No,Bmc_Slno,Bmd_Date,Ptc_Name,Bmn_Netamt,Cf_Amount,Ou_Code,Pt_No,Cn_Code,Mh_Code,Module,Ipop,Settleamt,Currbill,Cu_Code,Modulecode,Bmc_Cacr"
            query += " From ("
            ' Billing: the shown net includes total tax. The due amount is patient payable plus
            ' credit, minus what was already collected; for example 500 + 300 − 200 = 600.
            ' Bmn_Outcoll has no Nvl, so a null there gives a null Cf_Amount, and the outer
            ' Cf_Amount > 0 drops that row. All branches except the first IP bill branch join
            ' Customer on Cuc_Insurance = 'H', treat a null cancel flag as 'N' and require the
            ' Cacr flag 'R'.
            query += "         Select Bm_No,Bmc_Slno,Bmd_Date,Ptc_Name,nvl(Bmn_Netamt,0)+nvl(BMN_TOTTAX,0) Bmn_Netamt ,((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0)) - Bmn_Outcoll)Cf_Amount ,"
            query += "         Ou_Code,Pt_No,Cn_Code,Mh_Code,'Billing' Module,'O' Ipop,0 Settleamt,'N' Currbill,Billmast.Cu_Code,'BIL' Modulecode,Bmc_Cacr"
            query += "         From Billmast  , Customer "
            query += "              Where Billmast.Cu_Code = Customer.Cu_Code And "
            query += "              Customer.Cuc_Insurance = 'H' And "
            query += "              Nvl(Bmc_Cancel,'N') = 'N' And "
            query += "              Bmc_Cacr = 'R' And "
            query += "              Pt_No = ? And Billmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "         Union All"
            ' Pharmacy: the due amount adds the uncollected credit sale tax and cess to payable
            ' plus credit, then subtracts returns and prior collections. For example, payable
            ' 1000, credit 0, tax credit 50 with 20 collected, and 100 returned gives 1000 + 30 −
            ' 100 = 930.
            query += "         Select Bm_No,Bmc_Slno,Bmd_Date,Hoc_Ptname,nvl(Bmn_Netamt,0)+nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0) Bmn_Netamt,"
            query += "         (((Nvl(Rpn_Ptpayable,0) + Nvl(Bmn_Credit,0))+(Nvl(Bmn_Saletaxcr,0) - Nvl(Bmn_Saletaxcrcoll,0)+Nvl (Bmn_Cesscr, 0) - Nvl (Bmn_Cesscrcoll,0))- (Nvl(Bmn_Mretamt,0) + Nvl(Bmn_Outcoll,0))) ) Cf_Amount ,"
            query += "         Ou_Code,Pt_No,Pc_Cntrcode ,Mh_Code,'Pharmacy','O' Ipop,0 Settleamt,'N' Currbill,Pbillmast.Cu_Code,'PBL' Modulecode,Bmc_Cacr"
            query += "         From Pbillmast , Customer "
            query += "              Where Pbillmast.Cu_Code = Customer.Cu_Code And "
            query += "              Customer.Cuc_Insurance = 'H' And "
            query += "              Nvl(Bmc_Cancel,'N') = 'N' And "
            query += "              Bmc_Cacr = 'R' And "
            query += "              Pt_No = ? And Pbillmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "         Union All"
            ' IP bill from Disbillmast without a Customer join or a Cacr filter. The patient name
            ' comes from a scalar subquery on Patient, so that subquery needs its own ptNo
            ' parameter. Cn_Code fills the position where other branches put Ou_Code. The due
            ' amount is the final patient payable minus the amount received and the cash tax and
            ' cess already collected.
            query += "         Select Dm_No,Dmc_Slno,Dmd_Date,(Select Ptc_Ptname From Patient Where Pt_No = ?) Pt_Name,nvl(Dmn_Netamt,0) + nvl(DMN_SALESTAXCH,0)+nvl(DMN_SALESTAXCR,0) Dmn_Netamt,"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            query += "         Dmn_Finalptpayable - (Nvl(Dmn_Recvd,0) + Nvl(Dmn_Salestaxchcoll,0) + Nvl(Dmn_Cesschcoll,0)) Collected, "
            query += "         Cn_Code, Pt_No,Cn_Code,Mh_Code,'IP Bill','I' Ipop,0 Settleamt,'N' Currbill,Cu_Code,'IPC' Modulecode,Dmc_Cacr"
            query += "         From Disbillmast  "
            query += "                 Where  Pt_No =  ? And "
            dbCommand.Parameters.AddWithValue("?", ptNo)
            ' Only bills with a positive final patient payable qualify here. A bill with a final
            ' credit alone reaches the result only through the next branch.
            query += "                 Dmn_Finalptpayable > 0 And  "
            query += "                 Nvl(Dmc_Cancel,'N') = 'N' And Disbillmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "        Union All  "
            ' Second Disbillmast branch, restricted to insurance 'H' customers with Dmc_Cacr =
            ' 'R'. Its due amount is final credit plus final payable minus every credit, cash and
            ' tax collection. A bill that meets the conditions of both Disbillmast branches
            ' appears once per branch, marked by Modulecode IPC or DMC.
            query += "          Select Dm_No,Dmc_Slno,Dmd_Date,(Select Ptc_Ptname From Patient Where Pt_No = ?) Pt_Name,nvl(Dmn_Netamt,0) + nvl(DMN_SALESTAXCH,0)+nvl(DMN_SALESTAXCR,0) Dmn_Netamt, "
            dbCommand.Parameters.AddWithValue("?", ptNo)
            query += "         (Nvl(Dmn_Finalcredit,0) + Nvl(Dmn_Finalptpayable,0)  - (Nvl(Dmn_Crrecvd,0) + Nvl(Dmn_Chrecvd,0) "
            query += "            + Nvl(Dmn_Servicetaxcoll,0) +  Nvl(Dmn_Edcesstaxcoll,0) + Nvl(Dmn_Shedcesstaxcoll,0) "
            query += "            + Nvl(Dmn_Salestaxcrcoll,0)+  Nvl(Dmn_Cesscrcoll,0))) Collected,  "
            query += "              Cn_Code, Pt_No,Cn_Code,Mh_Code,'IP Bill','I' Ipop,0 Settleamt,'N' Currbill,Disbillmast.Cu_Code,'DMC' Modulecode,Dmc_Cacr "
            query += "         From Disbillmast , Customer  "
            query += "          Where Disbillmast.Cu_Code = Customer.Cu_Code And "
            query += "          Customer.Cuc_Insurance = 'H' And "
            query += "               Disbillmast.Pt_No =  ? And "
            dbCommand.Parameters.AddWithValue("?", ptNo)
            query += "          (Dmn_Finalcredit >0 Or  Dmn_Finalptpayable >0 ) And  "
            query += "           Nvl(Dmc_Cancel,'N') = 'N' And Dmc_Cacr = 'R' And Disbillmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "         Union All"
            ' Canteen: Cmn_Netamt has no Nvl, and the due amount is net minus the amount
            ' collected. Ou_Code appears twice, including in the Cn_Code position. The Mh_Code
            ' column is an empty literal, while the facility filter uses Cmc_Mhcode.
            query += "         Select Cm_No,Cmc_Slno,Cmd_Date ,(Select Ptc_Ptname From Patient Where Pt_No = ?) Pt_Name,Cmn_Netamt, "
            dbCommand.Parameters.AddWithValue("?", ptNo)
            query += "         (Nvl(Cmn_Netamt,0) - Nvl(Cmn_Outcoll,0) ),Ou_Code, "
            query += "         Pt_No,Ou_Code,'' Mh_Code,'Canteen','I' Ipop,0 Settleamt,'N' Currbill,Canbillmast.Cu_Code,'CAN' Modulecode,Cmc_Cacr"
            query += "         From  Canbillmast , Customer "
            query += "              Where Canbillmast.Cu_Code = Customer.Cu_Code And "
            query += "              Customer.Cuc_Insurance = 'H' And "
            query += "              Nvl(Cmc_Cancel,'N') = 'N' And "
            query += "              Cmc_Cacr = 'R' And "
            query += "              Pt_No = ? And Canbillmast.Cmc_Mhcode = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "         Union All"
            ' OP Visit receipts: the shown net includes RPN_TOTTAX, but the due amount uses the
            ' bare net minus collections and refunds. With a net of 300, tax of 30, 100 collected
            ' and 50 refunded, the row shows 330 and a due of 150.
            query += "         Select Rp_No,Rpc_Slno,Rpd_Date,Ptc_Name,nvl(Rpn_Netamt,0) + nvl(RPN_TOTTAX,0) Rpn_Netamt,"
            query += "((Nvl(Rpn_Netamt,0) - (Nvl(Rpn_Outcoll,0) +Nvl(Rpn_Refund,0)))),Cn_Code,Pt_No,Cn_Code, "

            query += "         Mh_Code,'OP Visit','O' Ipop,0 Settleamt,'N' Currbill,Receiptmast.Cu_Code,'OPR' Modulecode,Rpc_Cacr "
            query += "         From Receiptmast, Customer "
            query += "              Where Receiptmast.Cu_Code = Customer.Cu_Code And "
            query += "              Customer.Cuc_Insurance = 'H' And "
            query += "              Nvl(Rpc_Cancel,'N') = 'N' And "
            query += "              Rpc_Cacr = 'R' And "
            query += "              Pt_No =  ? And Receiptmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "         Union All"
            ' OP consolidated bills: the inner union gives bill rows (Coll = credit not yet
            ' received, Refund = 0) and refund rows (Coll = 0, Refund = Ron_Credit), and the outer
            ' Amount is Coll − Refund for each row. The rows are not summed. A refund row with
            ' Ron_Credit 100 gets Amount −100 and is dropped by the final Cf_Amount > 0. The inner
            ' empty Pt_Name is replaced with the name from the Patient subquery.
            query += "         Select  Op_No,Opc_Slno,Opd_Date,(Select Ptc_Ptname From Patient Where Pt_No = ?) Pt_Name,Opn_Netamt,(Coll - Refund) Amount,Cn_Code, "
            dbCommand.Parameters.AddWithValue("?", ptNo)
            query += "         Pt_No,Cn_Code,Mh_Code,Module,Ipop,0 Settleamt,'N' Currbill,Cu_Code,Modulecode,Opc_Cacr"
            query += "         From( "
            query += "                 Select Op_No,Opc_Slno,Opd_Date,nvl(Opn_Netamt,0) + nvl(OPN_TOTTAX,0) Opn_Netamt ,Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) Coll,0 Refund,'' Pt_Name,Cn_Code,Pt_No, "
            query += "                 Mh_Code,'OP ConsolidateBill' Module,'O' Ipop,0 Settleamt,'N' Currbill,Opbillmast.Cu_Code,'OPC' Modulecode,Opc_Cacr "
            query += "              From Opbillmast, Customer   "
            query += "                      Where Opbillmast.Cu_Code = Customer.Cu_Code  "
            ' Only bills that still have unreceived credit enter the bill half of the inner union.
            query += "                      And (Nvl(Opn_Credit,0) - Nvl(Opn_Crrecvd,0) ) > 0 "
            query += "                    And Nvl(Opn_Cancel,'N')='N' "
            query += "                    And Customer.Cuc_Insurance = 'H' "
            query += "                    And Opc_Cacr='R' "
            query += "                    And Opbillmast.Pt_No = ? And Opbillmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "              Union All "
            query += "              Select Op_No,Opbillrefundmast.Opc_Slno,Opd_Date,nvl(Opn_Netamt,0) + nvl(RON_TOTTAX,0) Opn_Netamt ,0 Coll,Nvl(Ron_Credit ,0) Refund,'' Pt_Name,Opbillrefundmast.Cn_Code, "
            query += "              Pt_No,Opbillrefundmast.Mh_Code,'OP ConsolidateBill','O' Ipop,0 Settleamt,'N' Currbill,Opbillmast.Cu_Code,'OPC' Modulecode,Opc_Cacr  "
            query += "              From Opbillrefundmast,Opbillmast , Customer   "
            ' Refund rows link to their bill through Opc_Slno and take the customer, patient and
            ' facility checks from that bill in Opbillmast.
            query += "                   Where Opbillrefundmast.Opc_Slno =Opbillmast.Opc_Slno And "
            query += "                   Opbillmast.Cu_Code = Customer.Cu_Code And "
            query += "                   Customer.Cuc_Insurance = 'H' And Nvl(Roc_Cancel,'N')='N' And "
            query += "                   Nvl(Opn_Cancel,'N')='N' "
            query += "                   And Opc_Cacr='R' "
            query += "                   And Opbillmast.Pt_No = ? And Opbillmast.Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", ptNo)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            query += "             ) "
            query += "     )  "
            ' Cf_Amount is the name from the first branch for the due column of every branch. Rows
            ' with a zero, negative or null due are removed, and the rest are sorted by the bill
            ' date column.
            query += "    Where Cf_Amount > 0 order by Bmd_Date"
            dbCommand.CommandText = query
            ' Load reads the reader to the end. The Using block closes the reader before Finally
            ' disposes the connection.
            Using dr As OleDbDataReader = dbCommand.ExecuteReader()
                dtDueCollection.Load(dr)
            End Using
            Return dtDueCollection
        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            ' Callers must tell Nothing (failure) from an empty DataTable (no dues).
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the settled-due detail rows recorded against one consolidated OP bill: rows whose
    ''' settling module is 'OPC' with settling serial opcSlno, for the session facility. Decode
    ''' turns the module codes into display labels, and a code not in its list gives a null label.
    ''' Currbill is always 'N'. The parameters are added in the order of the placeholders: serial
    ''' first, then HoCode.
    ''' </summary>
    Public Function GetDueCollectionDetailsForPrint(ByVal opcSlno As String) As DataTable
        Dim dbSettings As New AppSettings
        Dim dtDueCollection As DataTable
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim query As String = ""
        dtDueCollection = New DataTable
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            query = "Select "
            query += "Decode(Duebillsettleddetl.Dbc_Module,'OPC','Out Patient','OPR','Out Patient', "
            query += "       'PBL','Pharmacy','DMC','In Patient','IPC','In Patient','BIL','Billing','CAN','Canteen') Dbc_Module ,"
            query += "       Duebillsettleddetl.Dbc_Moduleslno,Duebillsettleddetl.Dbc_Smodule, "
            query += "       Duebillsettleddetl.Dbc_Smoduleslno,Duebillsettleddetl.Dbn_Billamt, "
            query += "       Duebillsettleddetl.Dbn_Dueamt,Duebillsettleddetl.Dbn_Collamt, "
            query += "       'N' Currbill,Duebillsettleddetl.Dbc_Collrpcslno, "
            query += "       Duebillsettleddetl.Dbc_Billno,Duebillsettleddetl.Dbd_Billdate"
            query += " From Duebillsettleddetl"
            query += " Where Duebillsettleddetl.Dbc_Smoduleslno = ?"
            dbCommand.Parameters.AddWithValue("?", opcSlno)
            query += " And Duebillsettleddetl.Dbc_Smodule = 'OPC' And Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            dbCommand.CommandText = query
            Using dr As OleDbDataReader = dbCommand.ExecuteReader()
                dtDueCollection.Load(dr)
            End Using
            Return dtDueCollection
        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the string "True" when the consolidated OP bill may be deleted, a message when the
    ''' 'OPP' posting date has reached the bill's day, and Nothing on any error. The first query
    ''' self-joins opbillmast to get every bill that shares Opn_Billsl, patient, visit and calendar
    ''' day with the given serial, including that bill itself. Only the first row is used
    ''' afterwards.
    ''' </summary>
    Public Function CheckDeleteOPConsoleBill(ByVal opcslno As String) As String
        Dim dbSettings As New AppSettings
        Dim dtBill As DataTable
        Dim fa_post As Date
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim cls As New ClassDbFunctions
        Dim query As String = ""
        dtBill = New DataTable
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            query = "SELECT B.OP_VISTNO,B.do_code,B.opc_slno,B.Op_No, B.US_CODE, trunc(B.OPD_DATE) OPD_DATE,B.OPD_DATE Billdate, B.CN_CODE, B.OPC_CLAIM, B.MH_CODE "
            query += "FROM opbillmast A, "
            query += "  opbillmast B "
            query += "WHERE A.opc_slno      =? "
            dbCommand.Parameters.AddWithValue("?", opcslno)
            query += "AND A.opn_billsl      = B.opn_billsl "
            query += "AND A.pt_no           =B.pt_no "
            query += "AND A.OP_VISTNO       =B.OP_VISTNO "
            ' Trunc removes the time of day, so bills from the same day match whatever their
            ' times.
            query += "AND TRUNC(A.opd_date) =TRUNC(B.opd_date)"
            dbCommand.CommandText = query
            Using dr As OleDbDataReader = dbCommand.ExecuteReader()
                dtBill.Load(dr)
            End Using

            ' The command is reused, so its old opcslno parameter must be removed first. Without
            ' that, it would bind to the MH_CODE placeholder of the next query.
            dbCommand.Parameters.Clear()
            query = "SELECT POD_DATE "
            query += "FROM post "
            query += "WHERE POC_FLAG = 'OPP' "
            query += "AND MH_CODE=? "
            ' If no bill matched, Rows(0) throws, and the method logs the error and returns
            ' Nothing instead of a message.
            dbCommand.Parameters.AddWithValue("?", dtBill.Rows(0).Item("MH_CODE").ToString)
            dbCommand.CommandText = query
            ' ExecuteScalar takes the first column of the first post row. If no row exists,
            ' CDate(Nothing) gives the default Date, so the check below passes and "True" is
            ' returned. A DBNull value makes CDate throw, which leads to Nothing.
            fa_post = CDate(dbCommand.ExecuteScalar)
            ' OPD_DATE was truncated to midnight, so a posting date on the bill's own day counts
            ' as already posted. For example, a post at midnight of day 10 blocks a bill from day
            ' 10 at 15:30.
            If fa_post >= dtBill.Rows(0).Item("OPD_DATE") Then
                Return "Cannot delete this bill. FA posting had done"
            End If
            Return "True"

        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active employees (Eml_Active other than 'F') with company, department and designation,
    ''' plus the scheme of any patient record whose Ptc_Empid equals the employee alias. The (+)
    ''' outer joins keep employees with no patient record, and their Sc_Code and Scc_Desc are null.
    ''' The age column joins the years with a sex label; for example 34 with 'F' gives "34/Female".
    ''' A null age gives 0, and a missing or unlisted sex code gives "/Other".
    ''' </summary>
    Public Function GetEmployeeWiseDetails(ByVal Filter As String) As DataTable
        Dim dbSettings As New AppSettings
        Dim dtEmployeewise As DataTable
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim query As String = ""
        dtEmployeewise = New DataTable
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            Dim payrolluser As String = dbSettings.GetPayrollUser
            query = "Select Em_Code,Emc_Name,Emc_Alias,Emd_Doj,Dsc_Desc,Dpc_Desc,"
            query += "Coc_Name,Nvl(Emn_Ageyrs,0) || Decode(Emc_Sex,'M','/Male','F','/Female','T','/Transgender','O','/Other','/Other') Emn_Ageyrs, "
            query += "Patient.Sc_Code,Schememast.Scc_Desc "
            ' The payroll-user value is put directly in front of Deptmast, Desigmast and Company
            ' with no separator added, so it must form a valid qualified name by itself. An empty
            ' value uses the default schema. Payemploymast gets no prefix.
            query += "From Payemploymast Employmast, " & payrolluser & "Deptmast, " & payrolluser & "Desigmast, " & payrolluser & "Company,Patient,Schememast "
            query += "Where Employmast.Co_Code = Company.Co_Code "
            query += "And Employmast.Dp_Code = Deptmast.Dp_Code "
            query += "And Employmast.Ds_Code = Desigmast.Ds_Code "
            query += "And Patient.Ptc_Empid(+) = Employmast.Emc_Alias "
            query += "And Patient.Sc_Code = Schememast.Sc_Code(+) "
            query += "And Eml_Active <> 'F' "
            ' Filter is placed as is after the last condition and has no parameters. It must be
            ' empty or begin with a connective such as "And", and it cannot hold an Order By,
            ' since one is appended after it.
            query += Filter & " Order By Emc_Name Asc"
            dbCommand.CommandText = query
            Using dr As OleDbDataReader = dbCommand.ExecuteReader()
                dtEmployeewise.Load(dr)
            End Using
            Return dtEmployeewise
        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a one-column table with the visit's tax-required flag for the session facility, with
    ''' a null flag read as 'Y'. When no visit matches, the table is empty rather than holding 'Y',
    ''' so callers must check the row count.
    ''' </summary>
    Public Function GetTaxDetailsOfVisit(ByVal _VscSlno As String) As DataTable
        Dim dbSettings As New AppSettings
        Dim dtTaxReq As DataTable
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim query As String = ""
        dtTaxReq = New DataTable
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection
            query = " SELECT NVL(VSC_TAXREQ,'Y')VSC_TAXREQ FROM VISITKEY WHERE VSC_SLNO=? AND VSC_MHCODE=?  "
            dbCommand.Parameters.AddWithValue("?", _VscSlno)
            dbCommand.Parameters.AddWithValue("?", System.Web.HttpContext.Current.Session("HoCode").ToString)
            dbCommand.CommandText = query
            Using dr As OleDbDataReader = dbCommand.ExecuteReader()
                dtTaxReq.Load(dr)
            End Using
            Return dtTaxReq
        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the Mhc_Gst flag of the given facility code, with a null flag read as 'N'. The
    ''' facility is passed in rather than taken from the session, so this works without an
    ''' HttpContext unless an error is logged, because the logging reads the request URL.
    ''' </summary>
    Public Function GetVatEnabledFlag(ByVal mhcode As String) As String
        Dim dbSettings As New AppSettings
        Dim dbCommand As OleDbCommand = New OleDbCommand()
        Dim dbConnection As OleDbConnection = New OleDbConnection()
        Dim query As String = ""
        Dim _flag As String
        Try
            dbConnection.ConnectionString = dbSettings.GetConnectionString
            dbConnection.Open()
            dbCommand.Connection = dbConnection

            query = "Select Nvl(Mhc_Gst,'N') Mhc_Gst From Multihospital Where Mh_Code = ?"
            dbCommand.Parameters.AddWithValue("?", mhcode)
            dbCommand.CommandText = query

            _flag = CStr(dbCommand.ExecuteScalar())

            Return _flag

        Catch Exp As Exception
            dbSettings.SaveTextToFile("Method : " & Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod.Name & " , Exception: " & Exp.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, Exp, "", "")
            Return Nothing
        Finally
            dbCommand.Dispose()
            dbConnection.Dispose()
        End Try
    End Function

End Class
