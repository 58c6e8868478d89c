' Fetches the receivable, uncancelled credit rows for one PBL bill serial as a DataTable, joined
' to the view's bill details, patient, insurance, policy and insurer data. The one method opens an
' OleDb connection from AppSettings and builds the SQL text piece by piece. As it adds each "?"
' placeholder, it adds a positional parameter in the same order. A reader then loads the rows into
' the table. Any exception is logged and turns into a Nothing return. The two splitval branches
' differ only in how the Pt_No column is computed.
Imports System
Imports System.IO
Imports System.Data
Imports System.Data.SqlClient
Imports System.Data.OleDb
Imports System.Configuration
Imports System.Web
Imports System.Web.UI
Imports System.Web.HttpContext
Imports System.Linq
Imports System.Reflection
Imports System.Data.OracleClient

Partial Public Class EClaimDAL
    Inherits System.Web.UI.Page

    ''' <summary>
    ''' Returns an empty table when nothing matches and Nothing on any failure, so callers must
    ''' handle both cases.
    ''' </summary>
    Public Function GetPBLData(ByVal strchktop As Boolean, ByVal strModuleslno As String, ByVal splitval As String, ByVal Hosmulti As String, ByVal MHcode As String, Optional ByVal tpain As String = "") As DataTable

        Dim appsetObj As New AppSettings
        Dim dataadapter As OleDbCommand
        Dim dynconnection As OleDbConnection
        dataadapter = New OleDbCommand()
        dynconnection = New OleDbConnection()
        Dim mySelectQuery As String = ""
        Dim Multi As String
        Dim searchoption As New DataTable
        ' A missing "Multi" key counts as "N". The policy-level hospital filter further down then
        ' runs only when both this setting and Hosmulti are "Y".
        Multi = ConfigurationManager.AppSettings("Multi")
        If IsNothing(Multi) = True Then
            Multi = "N"
        End If
        Try
            dynconnection.ConnectionString = appsetObj.GetConnectionString
            dynconnection.Open()
            dataadapter.Connection = dynconnection
            Dim strcond As String
            ' OleDb binds "?" by position, not by name. This MH_Code value is added first because
            ' strcond is placed before "Bmc_Slno = ?" in the text. Reordering these additions
            ' would bind the bill serial to MH_Code.
            If Hosmulti = "Y" Then
                strcond = " AND Pbillmast.MH_Code=? "
                ' A null MHcode is sent as an empty string rather than Nothing.
                dataadapter.Parameters.AddWithValue("?", If(MHcode, String.Empty))
            Else
                strcond = ""
            End If
            If splitval = "Y" Then
                ' The Pt_No column falls back to Billno when the view's patient number is null, so
                ' a bill with no patient number reports its own bill number there. Inc_Memberid
                ' likewise falls back to the policy number. Net adds both sales-tax fields to the
                ' net amount.
                mySelectQuery = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,Decode(Nvl(V.Pt_No,'N'),'N',V.Billno,V.Pt_No) Pt_No, V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, V.Billdate," & _
                                    "(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Bmn_Credit,0) Credit,V.Do_Code,Poc_Payerid,(pbillmast.Bmc_Insclame)claimformno,inc_payerid  " & _
                                    "From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster Where Pbillmast.Bmc_Slno =  V.Moduleno "
                ' When true, the insurance row is matched on the copay-deducted insurance serial
                ' instead of the bill's own Ins_Slno.
                If strchktop = True Then
                    mySelectQuery = mySelectQuery + "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    mySelectQuery = mySelectQuery + "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If
                ' The (+) outer join keeps bills that have no Patient row. A null cancel flag
                ' counts as not cancelled, and only bills with a positive credit amount pass.
                mySelectQuery = mySelectQuery + "And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' " & strcond & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? And Nvl(Bmn_Credit,0) > 0 "
                dataadapter.Parameters.AddWithValue("?", If(strModuleslno, String.Empty))
                ' If both flags are "Y", the parameters bind in the order MHcode, strModuleslno,
                ' MHcode, giving three placeholders. Otherwise only MHcode (when Hosmulti is "Y")
                ' and strModuleslno are bound.
                If Multi = "Y" And Hosmulti = "Y" Then
                    mySelectQuery = mySelectQuery + "AND Policymaster.mh_code=? "
                    dataadapter.Parameters.AddWithValue("?", If(MHcode, String.Empty))
                    ' If tpain is neither "I" nor "T", no insurer or third-party join is added,
                    ' and Patinsurance links to Policymaster through Po_Code alone.
                    If tpain = "I" Then
                        mySelectQuery = mySelectQuery + "And Patinsurance.In_Code = Policymaster.In_Code "
                    ElseIf tpain = "T" Then
                        mySelectQuery = mySelectQuery + "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                    End If
                Else
                    mySelectQuery = mySelectQuery + "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
            Else
                '//To select bill details
                mySelectQuery = "Select 'O' Type,V.Vsc_Slno,V.Moduleno Slno,V.Billno,V.Billmode,V.Pt_No,V.Vsd_Date StartDate, Decode(Nvl(Patinsurance.Inc_Memberid,'N'),'N',Patinsurance.Ins_Policyno,Patinsurance.Inc_Memberid) Inc_Memberid, Patient.Ptc_Civilcardno, V.Billdate," & _
                                "(Nvl(Bmn_Netamt,0)+(nvl(BMN_SALETAXCH,0)+nvl(BMN_SALETAXCR,0))) Net,Nvl(Rpn_Ptpayable,0) Ptpay,Nvl(Bmn_Credit,0) Credit,V.Do_Code,Poc_Payerid,(pbillmast.Bmc_Insclame)claimformno,inc_payerid  " & _
                                "From Pbillmast,Patient,Vw_Billsdetails V,Patinsurance,Policymaster,insurancemaster Where Pbillmast.Bmc_Slno =  V.Moduleno "
                If strchktop = True Then
                    mySelectQuery = mySelectQuery + "And Pbillmast.bmc_copayded_insslno = Patinsurance.Ins_Slno "
                Else
                    mySelectQuery = mySelectQuery + "And Pbillmast.Ins_Slno = Patinsurance.Ins_Slno "
                End If
                mySelectQuery = mySelectQuery + "And patinsurance.in_code=insurancemaster.in_code And Patinsurance.Po_Code = Policymaster.Po_Code And Pbillmast.Pt_No = Patient.Pt_No(+) And V.Module = 'PBL' And Pbillmast.Bmc_Cacr = 'R' " & strcond & "And Nvl(Pbillmast.Bmc_Cancel,'N') = 'N' And Pbillmast.Bmc_Slno = ? And Nvl(Bmn_Credit,0) > 0 "
                dataadapter.Parameters.AddWithValue("?", If(strModuleslno, String.Empty))
                ' Same hospital and insurer/third-party rules and parameter order as the split
                ' branch above.
                If Multi = "Y" And Hosmulti = "Y" Then
                    mySelectQuery = mySelectQuery + "AND Policymaster.mh_code=? "
                    dataadapter.Parameters.AddWithValue("?", If(MHcode, String.Empty))
                    If tpain = "I" Then
                        mySelectQuery = mySelectQuery + "And Patinsurance.In_Code = Policymaster.In_Code "
                    ElseIf tpain = "T" Then
                        mySelectQuery = mySelectQuery + "And Patinsurance.Tp_Code = Policymaster.Tp_Code "
                    End If
                Else
                    mySelectQuery = mySelectQuery + "And Patinsurance.In_Code = Policymaster.In_Code "
                End If
            End If
            dataadapter.CommandText = mySelectQuery
            ' Load reads every row before the Using block disposes the reader. The connection must
            ' stay open until then.
            Using DR As OleDbDataReader = dataadapter.ExecuteReader()
                searchoption.Load(DR)
            End Using
            dynconnection.Close()

            Return searchoption
        Catch ex As Exception
            ' The log entry records the class, the method, the message and the current request
            ' URL.
            appsetObj.SaveTextToFile("Method : " & MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' These run on both the success path and the failure path, so the command and
            ' connection are released either way.
            dataadapter.Dispose()
            dynconnection.Dispose()
        End Try

    End Function
End Class
