' Outpatient-billing database helpers: they look up insurance copay data by product category, run
' credit-limit functions in the database, read hospital-level Y/N parameters, copy receipt payment
' fields into an advance DTO, and call a procedure that changes a visit's insurance. Every query
' method follows one pattern: it opens a fresh OleDb connection from AppSettings, binds positional
' "?" parameters, reads a scalar or a table, and disposes the command and connection in Finally.
' On any exception it logs through SaveTextToFile and returns a default (0, Nothing or False)
' instead of throwing. Several methods read the "HoCode" or "BLCode" session values from
' HttpContext.Current, so they must run inside a web request whose session holds those keys.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Globalization

Partial Public Class OPBillDAL

#Region "Copay Percentage Based On Category Level"
    ''' <summary>
    ''' Finds the copay percentage by walking product code to group (Prodescription) and group to
    ''' category (Progroup), then matching that category and the insurance serial in
    ''' Ins_Categwisecopay. Nvl turns a null percentage into 0. If no row matches, ExecuteScalar
    ''' returns Nothing and CDbl gives 0. An exception also gives 0, so callers cannot tell a
    ''' failure from a zero copay. If several rows match, only the first row's value is used.
    ''' </summary>
    Public Function GetCoperBasedOnCategory(ByVal insSlno As String, ByVal pdCode As String) As Double
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim cpAmout As Double
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Nvl(Ins_Opcopayper,0) Ins_Opcopayper From Ins_Categwisecopay Where Ins_Slno = ? And " & _
                     "Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = ?))"
            oleCmd.CommandText = strQry
            ' OleDb ignores parameter names and binds strictly by position, so these must be added
            ' in the same order as the "?" marks: insurance serial first, product code second.
            ' Wrapping in If(CObj(...), DBNull.Value) sends a Nothing argument as SQL NULL, which
            ' matches no row under "=".
            oleCmd.Parameters.AddWithValue("?", If(CObj(insSlno), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(pdCode), DBNull.Value))
            cpAmout = CDbl(oleCmd.ExecuteScalar)
            GetCoperBasedOnCategory = cpAmout
        Catch ex As Exception
            ' Builds the log text from the class name, the method name, the exception message and
            ' the current request's raw URL, then hands the exception to SaveTextToFile.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCoperBasedOnCategory = 0
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function

#End Region

#Region "Exclude Copay Limit For A Category Level"
    ''' <summary>
    ''' Uses the same product-to-category lookup as GetCoperBasedOnCategory but reads the
    ''' exclude-limit flag, which Nvl defaults to 'N' when the column is null. With no matching row,
    ''' ExecuteScalar yields Nothing and CStr keeps it Nothing, so callers get Nothing both for "no
    ''' category copay row" and for an exception.
    ''' </summary>
    Public Function GetExcludedCategoryStatus(ByVal insSlno As String, ByVal pdCode As String) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim cpAmout As String
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Nvl(Inc_Excludelimit,'N') ExcludeLimit From Ins_Categwisecopay Where Ins_Slno = ? And " & _
                     "Pc_Code In (Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = ?))"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(insSlno), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(pdCode), DBNull.Value))
            cpAmout = CStr(oleCmd.ExecuteScalar)
            GetExcludedCategoryStatus = cpAmout
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetExcludedCategoryStatus = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region

#Region "Customer Credit Limit Checking"
    ''' <summary>
    ''' Delegates the whole check to the database function Fn_Getcustomercrlimit and returns
    ''' whatever text it produces. The inputs are the customer code, the visit date, the amount
    ''' being charged and the session hospital code. Nothing is returned on any exception.
    ''' </summary>
    Public Function CustomerCreditLimitChecking(ByVal cuCode As String, ByVal dtVisit As Date, ByVal crAmount As Double) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim strMsg, rtMsg As String

        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            ' The date goes in as text and is parsed by to_date with 'dd/mm/yyyy'. The .NET format
            ' on the next parameter must keep the same day-month-year layout; for example, the
            ' fifth day of the third month is sent as "05/03/" followed by the four-digit year.
            strQry = "Select Fn_Getcustomercrlimit(?,to_date( ?,'dd/mm/yyyy'),?,?) From Dual"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(cuCode), DBNull.Value))
            ' InvariantCulture keeps "/" as the separator whatever the server culture is. Without
            ' it, some cultures would write a different separator and to_date would fail.
            oleCmd.Parameters.AddWithValue("?", dtVisit.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            oleCmd.Parameters.AddWithValue("?", crAmount)
            ' Session(...) returns Nothing when the key is absent, and the If maps that to DBNull
            ' so the fourth argument is passed as NULL rather than failing the bind.
            oleCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            rtMsg = oleCmd.ExecuteScalar
            strMsg = rtMsg
            CustomerCreditLimitChecking = strMsg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            CustomerCreditLimitChecking = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Works like CustomerCreditLimitChecking but calls Fn_Getptdailycrlimit with six positional
    ''' arguments: patient, customer, visit date, amount, session hospital code and previously
    ''' charged amount. prvCramount defaults to 0.0, so callers that omit it send 0 as the sixth
    ''' value.
    ''' </summary>
    Public Function PatientCreditLimitChecking(ByVal ptNo As String, ByVal cuCode As String, ByVal dtVisit As Date, ByVal crAmount As Double, Optional ByVal prvCramount As Double = 0.0) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim strMsg, rtMsg As String

        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Fn_Getptdailycrlimit(?,?,to_date( ?,'dd/mm/yyyy'),?,?,?) From Dual"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(ptNo), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(cuCode), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", dtVisit.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture))
            oleCmd.Parameters.AddWithValue("?", crAmount)
            ' The hospital code is bound fifth and prvCramount sixth. This order has to follow the
            ' function's argument list, not the order of this method's parameters.
            oleCmd.Parameters.AddWithValue("?", If(HttpContext.Current.Session("HoCode"), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", prvCramount)
            rtMsg = oleCmd.ExecuteScalar
            strMsg = rtMsg
            PatientCreditLimitChecking = strMsg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            PatientCreditLimitChecking = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region

#Region "Category Code"
    ''' <summary>
    ''' Returns the category code reached through the same Prodescription-to-Progroup chain that the
    ''' copay queries use as a subquery. It gives Nothing when the product has no group row and also
    ''' on an exception. If several groups match, the first row returned wins.
    ''' </summary>
    Public Function GetCategoryCode(ByVal pdCode As String) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim rsCode As String
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Pc_Code From Progroup Where Pg_Code In (Select Pg_Code From Prodescription Where Pd_Code = ?)"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(pdCode), DBNull.Value))
            rsCode = oleCmd.ExecuteScalar
            GetCategoryCode = rsCode
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetCategoryCode = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function

#End Region

#Region "Get Advance Detail"

    ''' <summary>
    ''' Moves the receipt payment details (cash, cheque and card amounts, with their references)
    ''' from the billing DTO into an advance DTO marked as outpatient. It then blanks those fields
    ''' on the billing DTO. The copying must finish before the clearing block below, or the advance
    ''' would receive empty values. This method has no Try, so a missing session key raises to the
    ''' caller.
    ''' </summary>
    Public Function GetAdvanceDetails(ByRef OPBillingsDTO As OPBillingsDTO, ByRef OpadvanceDto As OPAdvanceDto)

        OpadvanceDto.PT_NO = OPBillingsDTO.PT_NO
        OpadvanceDto.CashAmount = CDbl(OPBillingsDTO.RPN_CASH)
        OpadvanceDto.CheqAmount = CDbl(OPBillingsDTO.RPN_CHEQUE)
        OpadvanceDto.CheqNo = OPBillingsDTO.RPC_NO
        OpadvanceDto.CheqDate = OPBillingsDTO.RPD_CHQDATE
        OpadvanceDto.Bank = OPBillingsDTO.RPC_NAME
        OpadvanceDto.Chqref = OPBillingsDTO.RPC_ACCNO
        OpadvanceDto.CardAmount = CDbl(OPBillingsDTO.RPN_CARD)
        OpadvanceDto.CardNo = OPBillingsDTO.RPC_CARDNO
        OpadvanceDto.CardName = OPBillingsDTO.RPC_CARDNAME
        OpadvanceDto.AdvReciept = OPBillingsDTO.RPC_CCAUTHCODE
        OpadvanceDto.CardExpDate = OPBillingsDTO.RPD_EXPDATE

        Dim totalRpAmount As Decimal = Nothing
        ' The total is summed in Decimal and only then converted to Double. For example, cash
        ' 100.10, cheque 50.20 and card 0 total exactly 150.30 before conversion.
        totalRpAmount = Convert.ToDecimal(OPBillingsDTO.RPN_CASH) + Convert.ToDecimal(OPBillingsDTO.RPN_CHEQUE) + Convert.ToDecimal(OPBillingsDTO.RPN_CARD)

        OpadvanceDto.TotAdvAmount = Convert.ToDouble(totalRpAmount)
        ' These fixed values set the advance type and a settled amount of 0 on every advance built
        ' here.
        OpadvanceDto.AdvType = "C"
        OpadvanceDto.FinYear = OPBillingsDTO.RPC_FINYEAR
        OpadvanceDto.AdvDate = OPBillingsDTO.RPD_DATE
        OpadvanceDto.US_CODE = OPBillingsDTO.US_CODE
        OpadvanceDto.ARD_SETTLED = 0
        OpadvanceDto.CN_CODE = OPBillingsDTO.CN_CODE
        ' Both session values are read with .ToString(), so a missing "BLCode" or "HoCode" key
        ' throws a NullReferenceException here.
        OpadvanceDto.BL_CODE = HttpContext.Current.Session("BLCode").ToString()
        OpadvanceDto.MH_CODE = HttpContext.Current.Session("HoCode").ToString()

        OpadvanceDto.Sw_Code = OPBillingsDTO.Sw_Code
        OpadvanceDto.Bp_Code = OPBillingsDTO.Bp_Code
        OpadvanceDto.Bkc_Code = OPBillingsDTO.Bkc_Code
        OpadvanceDto.Opc_Banktranstype = OPBillingsDTO.Rpc_Banktranstype

        ' Flags the advance as an OP advance only, leaving the IP, bill and pharmacy flags at "N".
        OpadvanceDto.OPC_OP = "Y"
        OpadvanceDto.OPC_IP = "N"
        OpadvanceDto.OPC_BILL = "N"
        OpadvanceDto.OPC_PHARM = "N"
        Dim _OutDT As New DataTable
        ' The outlet code comes from the first row's OPC_OUCODE column. When the table has no
        ' rows, OU_CODE keeps whatever value the DTO already had.
        _OutDT = GetLabOutlet(HttpContext.Current.Session("HoCode").ToString())
        If _OutDT.Rows.Count > 0 Then
            OpadvanceDto.OU_CODE = _OutDT.Rows(0)("OPC_OUCODE").ToString()
        End If
        ' The IP, bill and pharmacy counterpart codes are cleared to match the "N" flags set
        ' above.
        OpadvanceDto.OPC_IPCNCODE = Nothing
        OpadvanceDto.OPC_BLCNCODE = Nothing
        OpadvanceDto.OPC_PHCNCODE = Nothing


        ' Both DTOs are reference objects passed ByRef, so blanking these payment fields is
        ' visible to the caller. After this call the payment data lives only on the advance DTO.
        OPBillingsDTO.RPN_CASH = Nothing
        OPBillingsDTO.RPN_CHEQUE = Nothing
        OPBillingsDTO.RPN_CARD = Nothing
        OPBillingsDTO.RPC_NO = Nothing
        OPBillingsDTO.RPD_CHQDATE = Nothing
        OPBillingsDTO.RPC_NAME = Nothing
        OPBillingsDTO.RPC_ACCNO = Nothing
        OPBillingsDTO.RPC_CARDNO = Nothing
        OPBillingsDTO.RPC_CARDNAME = Nothing
        OPBillingsDTO.RPC_CCAUTHCODE = Nothing
        OPBillingsDTO.RPD_EXPDATE = Nothing
        OPBillingsDTO.Sw_Code = Nothing
        OPBillingsDTO.Bp_Code = Nothing
        OPBillingsDTO.Bkc_Code = Nothing
        OPBillingsDTO.Rpc_Banktranstype = Nothing
    End Function

#End Region

#Region "BillSl Details"
    ''' <summary>
    ''' Lists active bill series (BLC_STATUS = 'Y') for the session hospital, sorted by description
    ''' ascending. The result is a DataTable with the columns BL_CODE and BLC_DESC.
    ''' </summary>
    Function GetBillsl() As DataTable
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim dtPostings As New DataTable

        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = " SELECT  BILLSL.BL_CODE ,   BILLSL.BLC_DESC   "
            strQry = strQry & " FROM BILLSL         WHERE ( BILLSL.BLC_STATUS = 'Y' )    "
            strQry = strQry & " AND MH_CODE = ? "
            strQry = strQry & "  ORDER BY BILLSL.BLC_DESC    ASC   "
            oleCmd.CommandText = strQry
            ' The session read sits inside Try, so a missing "HoCode" key is logged and the method
            ' returns Nothing instead of throwing.
            oleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())

            ' DataTable.Load reads every row while the reader is open. Using then closes the
            ' reader before the Finally block disposes the command and connection.
            Using oleReader As OleDbDataReader = oleCmd.ExecuteReader
                dtPostings.Load(oleReader)
            End Using
            GetBillsl = dtPostings
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetBillsl = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region

#Region "Credit Collections Flag"

    ''' <summary>
    ''' Reads the hospital's OP credit-collection flag from Multihospital for the session hospital,
    ''' with Nvl defaulting a null column to 'N'. An unknown hospital code returns Nothing.
    ''' Returning from inside Try still runs the Finally disposal.
    ''' </summary>
    Public Function GetOpcreditCollectionFlag() As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim strflg As String = ""
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Nvl(Mhc_Opcreditcoll,'N') Mhc_Opcreditcoll From Multihospital Where Mh_Code = ?"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString())
            strflg = oleCmd.ExecuteScalar
            Return strflg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetOpcreditCollectionFlag = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function

#End Region

#Region "Reload Insurance"
    ''' <summary>
    ''' Runs Proc_Changeinsurance in an anonymous PL/SQL block inside an explicit transaction and
    ''' commits it. The method returns True only when no exception occurs and False otherwise. The
    ''' procedure's own result is not inspected.
    ''' </summary>
    Public Function ReloadInsurance(ByVal ptno As String, ByVal mhcode As String, ByVal vscslno As String, ByVal sccode As String, ByVal docode As String, ByVal insslno As String) As Boolean
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim Tr As OleDbTransaction
        Dim strQry As String = ""
        Dim retVal As Integer
        Dim objSettings As New SettingsDAL
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            ' The command must be tied to the transaction on the next line, or OleDb rejects
            ' executing it on a connection that has a pending transaction.
            Tr = oleDBConnection1.BeginTransaction
            oleCmd.Transaction = Tr
            strQry = " BEGIN Proc_Changeinsurance(?,?,?,?,?,?); END;"
            oleCmd.CommandText = strQry
            ' The bind order follows the procedure's argument list, not this method's signature:
            ' vscslno, ptno, docode, mhcode, sccode, insslno. Reordering these lines would pass
            ' values into the wrong procedure arguments.
            oleCmd.Parameters.AddWithValue("?", If(CObj(vscslno), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(ptno), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(docode), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(mhcode), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(sccode), DBNull.Value))
            oleCmd.Parameters.AddWithValue("?", If(CObj(insslno), DBNull.Value))
            ' ExecuteNonQuery's count is kept in retVal but never checked, so success depends only
            ' on no exception being raised.
            retVal = oleCmd.ExecuteNonQuery()
            ' The commit happens only after the call returns normally. An exception skips it and
            ' goes straight to the Catch, leaving the work uncommitted.
            Tr.Commit()
            oleDBConnection1.Close()
            ReloadInsurance = True
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ReloadInsurance = False
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region


#Region "Get Patient Feedback Parameter"
    ''' <summary>
    ''' Reads the bill-feedback flag from VW_OPPARAM for the hospital code passed in, not the
    ''' session one. A null column becomes 'N', an unknown hospital gives Nothing, and an exception
    ''' gives Nothing.
    ''' </summary>
    Public Function GetPatientFeedbackParameter(ByVal mhcode As String) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim strflg As String
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Nvl(Opc_Ptbillfeeback,'N') Opc_Ptbillfeeback From VW_OPPARAM " _
                                  & "Where Mh_Code = ?"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(mhcode), DBNull.Value))
            strflg = oleCmd.ExecuteScalar
            Return strflg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetPatientFeedbackParameter = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region

#Region "Get Recalculation Flag For Insurance"
    ''' <summary>
    ''' Returns the insurance's recalculation-required flag from Patinsurance, with Nvl defaulting a
    ''' null to 'N'. It returns Nothing when the insurance serial has no row or the query fails.
    ''' </summary>
    Public Function GetRecalcFlagForInsurance(ByVal insSlno As String) As String
        Dim appSettings As New AppSettings
        Dim ofsCmd As New OleDbCommand
        Dim ofsOracleDBConnection As New OleDbConnection
        Dim strQry As String = ""
        Dim strRetVal As String

        Try
            ofsOracleDBConnection.ConnectionString = appSettings.GetConnectionString()
            ofsOracleDBConnection.Open()
            ofsCmd.Connection = ofsOracleDBConnection
            strQry = "Select Nvl(Ptc_Recalcrequired,'N') Ptc_Recalcrequired From Patinsurance Where Ins_Slno = ?"
            ofsCmd.CommandText = strQry
            ofsCmd.Parameters.AddWithValue("?", If(CObj(insSlno), DBNull.Value))
            strRetVal = ofsCmd.ExecuteScalar
            GetRecalcFlagForInsurance = strRetVal
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetRecalcFlagForInsurance = Nothing
        Finally
            ofsCmd.Dispose()
            ofsOracleDBConnection.Dispose()
        End Try
    End Function

#End Region

#Region "ClinicWise New Old"
    ''' <summary>
    ''' Reads the clinic-wise new/old listing flag from VW_OPPARAM for the given hospital, with the
    ''' same 'N' default for a null column and Nothing for a missing row or an exception.
    ''' </summary>
    Public Function GetClinicWiseNewOld(ByVal mhCode As String) As String
        Dim appSettings As New AppSettings
        Dim oleCmd As New OleDbCommand
        Dim oleDBConnection1 As New OleDbConnection
        Dim strQry As String = ""
        Dim strflg As String
        Try
            oleDBConnection1.ConnectionString = appSettings.GetConnectionString()
            oleDBConnection1.Open()
            oleCmd.Connection = oleDBConnection1
            strQry = "Select Nvl(Opc_Oplistclinicwisenewold,'N') Opc_Oplistclinicwisenewold From VW_OPPARAM " &
                                  "Where Mh_Code = ?"
            oleCmd.CommandText = strQry
            oleCmd.Parameters.AddWithValue("?", If(CObj(mhCode), DBNull.Value))
            strflg = oleCmd.ExecuteScalar
            Return strflg
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            GetClinicWiseNewOld = Nothing
        Finally
            oleCmd.Dispose()
            oleDBConnection1.Dispose()
        End Try
    End Function
#End Region
End Class
