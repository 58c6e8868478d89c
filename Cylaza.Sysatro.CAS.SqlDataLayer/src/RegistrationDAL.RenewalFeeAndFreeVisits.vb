' Reads registration renewal fees, free-visit settings and patient insurance rows from an Oracle
' database over OleDb, and separately moves a receipt's payment details into an advance record in
' memory. Each query method opens its own connection from the AppSettings connection string and
' binds positional "?" parameters in the order they appear in the SQL. It then loads a DataTable
' or a scalar and disposes the command and connection in Finally. On failure every method logs
' through SaveTextToFile, and all of them except GetInsurances rethrow. Several methods read the
' session keys BLCode, HoCode and OpCounter, so they must run inside a web request where those
' keys are set.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb
Imports System.Data.SqlClient
Imports System.Data.OracleClient
Imports System.Configuration
Imports System.Web
Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Both arguments are ByRef and both are changed. Payment fields are first copied from the
    ''' receipt into the advance, and then the same fields are cleared on the receipt. The copy must
    ''' come before the clearing, or the advance would receive zeros and Nothing.
    ''' </summary>
    Public Function GetAdvanceDetails(ByRef OPBillingsDTO As ReceiptDTO, ByRef OpadvanceDto As OPAdvanceDto) As Object 'for CR
        OpadvanceDto.PT_NO = OPBillingsDTO.Pt_No
        OpadvanceDto.CashAmount = OPBillingsDTO.Rpn_Cash
        OpadvanceDto.CheqAmount = OPBillingsDTO.Rpn_Cheque
        OpadvanceDto.CheqNo = OPBillingsDTO.Rpc_No
        OpadvanceDto.CheqDate = OPBillingsDTO.Rpd_ChqDate
        OpadvanceDto.AdvDescription = "Patient pay settled as advance from visit/registration"
        OpadvanceDto.Bank = OPBillingsDTO.Rpc_Name
        OpadvanceDto.Chqref = OPBillingsDTO.Rpc_AccNo
        OpadvanceDto.CardAmount = OPBillingsDTO.Rpn_Card
        OpadvanceDto.CardNo = OPBillingsDTO.Rpc_CardNo
        OpadvanceDto.CardName = OPBillingsDTO.Rpc_CardName
        OpadvanceDto.AdvReciept = OPBillingsDTO.Rpc_CcAuthCode
        OpadvanceDto.CardExpDate = OPBillingsDTO.Rpd_ExpiryDate
        Dim sAdvText As Object
        ' The total advance is the sum of the three payment modes, for example cash 100 + cheque
        ' 50 + card 0 = 150.
        Dim CAdvAmt As Decimal = OpadvanceDto.CashAmount + OpadvanceDto.CheqAmount + OpadvanceDto.CardAmount
        OpadvanceDto.TotAdvAmount = CAdvAmt
        ' Every advance built here gets type "C" and ARD_SETTLED 0, whatever the receipt holds.
        OpadvanceDto.AdvType = "C"
        OpadvanceDto.FinYear = OPBillingsDTO.Rpc_FinYear
        OpadvanceDto.AdvDate = OPBillingsDTO.Rpd_Date
        OpadvanceDto.US_CODE = OPBillingsDTO.Us_Code
        OpadvanceDto.ARD_SETTLED = 0
        OpadvanceDto.CN_CODE = OPBillingsDTO.Cn_Code 'for CR
        ' BLCode, HoCode and OpCounter must exist in the session: a missing key returns Nothing,
        ' and ToString on it throws a NullReferenceException.
        OpadvanceDto.BL_CODE = HttpContext.Current.Session("BLCode").ToString()
        OpadvanceDto.MH_CODE = HttpContext.Current.Session("HoCode").ToString()
        OpadvanceDto.Sw_Code = OPBillingsDTO.Sw_Code
        OpadvanceDto.Bp_Code = OPBillingsDTO.Bp_Code
        OpadvanceDto.Bkc_Code = OPBillingsDTO.Bkc_Code
        OpadvanceDto.Opc_Banktranstype = OPBillingsDTO.Rpc_Banktranstype
        ' The flags mark the advance as coming from OP registration only ("Y" for OP, "N" for the
        ' rest), and the three counter codes below are set to Nothing to match.
        OpadvanceDto.OPC_OP = "Y"   'for Advance from opreg
        OpadvanceDto.OPC_IP = "N"
        OpadvanceDto.OPC_BILL = "N"
        OpadvanceDto.OPC_PHARM = "N"
        OpadvanceDto.OU_CODE = HttpContext.Current.Session("OpCounter").ToString()
        OpadvanceDto.OPC_IPCNCODE = Nothing 'for Advance from opreg
        OpadvanceDto.OPC_BLCNCODE = Nothing
        OpadvanceDto.OPC_PHCNCODE = Nothing
        'for cancel
        OPBillingsDTO.Rpn_Cash = 0
        ' After these assignments the receipt no longer carries the cash, cheque or card amounts
        ' or their bank and card details, which now sit only on the advance.
        OPBillingsDTO.Rpn_Cheque = 0
        OPBillingsDTO.Rpn_Card = 0
        OPBillingsDTO.Rpc_No = Nothing
        OPBillingsDTO.Rpd_ChqDate = Nothing
        OPBillingsDTO.Rpc_Name = Nothing
        OPBillingsDTO.Rpc_AccNo = Nothing
        OPBillingsDTO.Rpc_CardNo = Nothing
        OPBillingsDTO.Rpc_CardName = Nothing
        OPBillingsDTO.Rpc_CcAuthCode = Nothing
        OPBillingsDTO.Rpd_ExpiryDate = Nothing
        OPBillingsDTO.Sw_Code = Nothing
        OPBillingsDTO.Bp_Code = Nothing
        OPBillingsDTO.Bkc_Code = Nothing
        OPBillingsDTO.Rpc_Banktranstype = Nothing
        Return sAdvText
    End Function

    ''' <summary>
    ''' Returns a one-column table of Ins_Slno for receipt rows matching the patient, receipt serial
    ''' and hospital code; the table is empty when nothing matches.
    ''' </summary>
    Public Function GetInsuranceFromReceipt(ByVal ptno As String, ByVal mhcode As String, ByVal rpcSlno As String) As DataTable
        Dim appConfig As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim summaryDT As New DataTable()

        Dim sqlState As String = ""
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            command.Connection = connection
            sqlState = "Select Ins_Slno From Receiptmast Where Pt_No = ? "
            sqlState += "And Rpc_Slno = ? And Mh_Code = ?"
            command.CommandText = sqlState
            ' OleDb binds "?" by position, so the order here (ptno, rpcSlno, mhcode) follows the
            ' SQL, not the method's parameter order. If() sends a Nothing argument as an empty
            ' string.
            command.Parameters.AddWithValue("?", If(ptno, ""))
            command.Parameters.AddWithValue("?", If(rpcSlno, ""))
            command.Parameters.AddWithValue("?", If(mhcode, ""))

            summaryDT.Clear()
            ' The Using block closes the reader before the connection is closed below.
            Using reader As OleDbDataReader = command.ExecuteReader()
                summaryDT.Load(reader)
            End Using
            connection.Close()
            Return summaryDT
        Catch ex As Exception
            ' The log entry holds the class and method names, the message and the request's
            ' RawUrl, so HttpContext.Current must also be available on this error path.
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' The original exception is kept as InnerException under the fixed message "Failed ".
            Throw New Exception("Failed ", ex)


        Finally
            ' Finally disposes the command and connection on both success and failure, including
            ' after the rethrow above.
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the doctor's renewal and registration fees defined for a scheme at a hospital, in
    ''' the columns Do_Code, Don_Renfee and Doctor_Regfee. The table has no rows when the
    ''' combination of scheme, doctor and hospital is not configured.
    ''' </summary>
    Public Function GetDoctorFeeForRenewalFromScheme(ByVal scCode As String, ByVal doCode As String, ByVal mhCode As String) As DataTable
        Dim appConfig As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim summaryDT As DataTable
        Dim colGroup As New List(Of UserGroupDto)
        summaryDT = New DataTable()
        Dim sqlState As String = ""
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            command.Connection = connection


            ' Nvl with '0' turns a null fee into '0', so a row that exists never carries a null
            ' fee in these two columns.
            sqlState = " Select Do_Code,Nvl(Don_Regrenfee,'0') As Don_Renfee, "
            sqlState += " Nvl(Don_Regfee,'0') As Doctor_Regfee "
            sqlState += " From Schemeopdocfee "
            sqlState += " Where Sc_Code = ? And Do_Code = ?"
            sqlState += " And Doc_Mhcode = ?"

            command.CommandText = sqlState
            ' The binding order is scCode, doCode, mhCode, the same as the order of the "?"
            ' placeholders in the WHERE clause.
            command.Parameters.AddWithValue("?", If(scCode, ""))
            command.Parameters.AddWithValue("?", If(doCode, ""))
            command.Parameters.AddWithValue("?", If(mhCode, ""))

            Using reader As OleDbDataReader = command.ExecuteReader()
                summaryDT.Load(reader)
            End Using
            connection.Close()
            Return summaryDT
        Catch ex As Exception
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)

        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Gets the fee from the database function Registrationfeecal by selecting it from Dual. Dual
    ''' yields exactly one row, so the call always returns a single value.
    ''' </summary>
    Public Function RegistrationRenewalFee(ByVal ptNo As String, ByVal doCode As String, ByVal vsdDate As DateTime, ByVal scCode As String, ByVal ptCode As String, ByVal mhCode As String) As Double
        Dim appConfig As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()

        Dim colGroup As New List(Of UserGroupDto)
        Dim sqlState As String = ""
        Dim RegRenewFee As Double
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            command.Connection = connection

            ' The third function argument is a fixed empty literal in the SQL, so only six "?"
            ' remain, bound to ptNo, doCode, the date, scCode, ptCode and mhCode.
            sqlState = "Select Registrationfeecal(?,?,'',to_date(?,'dd/MM/yyyy'),?,?,?) From Dual"

            command.CommandText = sqlState
            command.Parameters.AddWithValue("?", If(ptNo, ""))
            command.Parameters.AddWithValue("?", If(doCode, ""))
            ' The date is sent as text and parsed back by to_date with the same day-first mask.
            ' The invariant culture keeps "/" as the separator whatever the server culture is, so
            ' both sides agree on the format.
            command.Parameters.AddWithValue("?", vsdDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture))
            command.Parameters.AddWithValue("?", If(scCode, ""))
            command.Parameters.AddWithValue("?", If(ptCode, ""))
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' A null result from the function becomes 0; any other value is converted implicitly
            ' to Double.
            RegRenewFee = IIf(IsDBNull(command.ExecuteScalar()), 0, command.ExecuteScalar())
            connection.Close()
            Return RegRenewFee
        Catch ex As Exception
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)

        Finally
            command.Dispose()
            connection.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns the hospital's free-visit billing setting. Nvl gives 'N' when the column is null.
    ''' </summary>
    Public Function FreeVisitBill(ByVal mhCode As String) As String
        Dim appConfig As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()

        Dim sqlState As String = ""
        Dim FreeVsBill As String
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            command.Connection = connection

            sqlState = "Select Nvl(Opc_Freevisitbill,'N') Opc_Freevisitbill From VW_OPPARAM Where Mh_Code = ?"
            command.CommandText = sqlState
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            ' ExecuteScalar returns Nothing when VW_OPPARAM has no row for the hospital, so the
            ' method can return Nothing as well as a flag. With several rows, the first row's
            ' value is used.
            FreeVsBill = command.ExecuteScalar()
            connection.Close()
            Return FreeVsBill
        Catch ex As Exception
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)


        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Resolves a free-consultation code in two levels: first the doctor's own code from
    ''' Doctor_Multi, then the hospital-wide Opc_Concode from VW_OPPARAM. Either query may yield 'N'
    ''' through Nvl.
    ''' </summary>
    Public Function FreeVisitConsProcedure(ByVal doCode As String, ByVal mhCode As String) As String
        Dim appConfig As New AppSettings()
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()

        Dim sqlState As String = ""
        Dim FreeVis As String
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            command.Connection = connection

            sqlState = "Select Nvl(Doc_Freeconsult_Pdcode,'N') Doc_Freeconsult_Pdcode "
            sqlState += "From Doctor_Multi Where Mh_Code = ? And Do_Code = ?"
            command.CommandText = sqlState
            command.Parameters.AddWithValue("?", If(mhCode, ""))
            command.Parameters.AddWithValue("?", If(doCode, ""))
            FreeVis = command.ExecuteScalar()

            ' The fallback runs only when the doctor row exists and its code is null, which Nvl
            ' turns into 'N'. If there is no Doctor_Multi row, FreeVis is Nothing; VB compares it
            ' as an empty string, so it is not equal to "N", no fallback runs and Nothing is
            ' returned.
            If FreeVis = "N" Then
                sqlState = "Select Nvl(Opc_Concode,'N') Opc_Concode From VW_OPPARAM Where Mh_Code = ?"
                command.CommandText = sqlState
                ' Clearing is needed because the first query's two parameters would otherwise
                ' still be bound when the second query has only one placeholder.
                command.Parameters.Clear()
                command.Parameters.AddWithValue("?", If(mhCode, ""))
                FreeVis = command.ExecuteScalar()
            End If
            connection.Close()
            Return FreeVis
        Catch ex As Exception
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Throw New Exception("Failed ", ex)


        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's insurance rows joined to insurer, policy, scheme and customer, with TPA
    ''' details where present. The query shape depends on the "Multi" app setting and the hospital's
    ''' central flag. ValidOnly restricts the result to policies that have not yet expired.
    ''' </summary>
    Public Function GetInsurances(ByVal PatientNo As String, ByVal ValidOnly As Boolean) As DataTable
        Dim appConfig As New AppSettings
        Dim connection As New OleDbConnection()
        Dim command As New OleDbCommand()
        Dim summaryDT As New DataTable()
        Dim squery As String = ""
        Dim sWebCash As String = ""
        Dim sMulti As String = ""
        Try
            connection.ConnectionString = appConfig.GetConnectionString()
            connection.Open()
            sClinicalUser = appConfig.GetClinicalUser()
            command.Connection = connection
            ' This scalar has no filter, so it takes the first HOSPITAL row. Convert.ToString
            ' turns Nothing or DBNull into an empty string, which then does not match "Y" below.
            sWebCash = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            command.CommandText = sWebCash
            Dim oCentralHo As Object = Convert.ToString(command.ExecuteScalar)
            ' A missing "Multi" key counts as "N". Any other value selects the UNION branch.
            sMulti = System.Configuration.ConfigurationManager.AppSettings("Multi")
            If IsNothing(sMulti) = True Then
                sMulti = "N"
            End If

            ' The single-query branch outer-joins TPAMASTER with (+), so insurances without a TPA
            ' still appear, with null TPA columns.
            If sMulti = "N" Then   'for Change Request
                squery = " SELECT PT_NO PATIENTNO, TPAMASTER.TPA_NAME TPANAME,INSURANCEMASTER.INC_DESC INSURANCENAME,POLICYMASTER.POC_NAME POLICYNAME,POLICYMASTER.PO_CODE PO_CODE,INS_POLICYNO POLICYNUMBER,  "
                squery = squery & "IND_PFDATE FROMDATE , IND_PTO TODATE, INS_SLNO INSURANCESERIALNO,  "
                squery = squery & "POLICYMASTER.SC_CODE SCHEMECODE, SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION,  "
                squery = squery & "NVL(OP_DEDUCTAMT,0) OPDEDUCTAMT, NVL(OP_COPAYMENTPER,0) OPCOPAYMENTPER,NVL(OPN_DEDUCTPER,0) DEDUCTPER, NVL(PH_COPAYMENTPER,0) PHCOPAYMENTPER,NVL(OP_CONCOPAYMENTPER,0) OPCONSULTCOPAYMENTPER,  "
                squery = squery & "OP_COPAYFORALL OPCOPAYFORALL, NVL(OP_COPERBASEDON,'N') OPCOPERBASEDON, "
                squery = squery & "TPAMASTER.TPC_RECEIVERID  TPARECEIVERID,INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                squery = squery & "INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                squery = squery & "NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID,INS_CARDFILENAME,PATINSURANCE.IN_CODE,customer.CU_CODE, customer.cuc_name, NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO "
                squery = squery & "FROM PATINSURANCE,INSURANCEMASTER,POLICYMASTER,SCHEMEMAST , TPAMASTER,customer "
                squery = squery & "WHERE   "
                squery = squery & "PATINSURANCE.IN_CODE=INSURANCEMASTER.IN_CODE AND   "
                squery = squery & "customer.CU_CODE = INSURANCEMASTER.cu_code AND "
                squery = squery & "PATINSURANCE.IN_CODE = POLICYMASTER.IN_CODE AND   "
                squery = squery & "PATINSURANCE.PO_CODE = POLICYMASTER.PO_CODE AND  "
                squery = squery & "PATINSURANCE.TP_CODE = TPAMASTER.TP_CODE (+)  AND "
                squery = squery & "POLICYMASTER.SC_CODE= SCHEMEMAST.SC_CODE AND   "
                squery = squery & "PATINSURANCE.PT_NO =? "
                ' Each parameter is added right after its "?" is appended to squery. This keeps
                ' positional binding aligned however many optional clauses are added.
                command.Parameters.AddWithValue("?", If(PatientNo, ""))

                ' trunc(sysdate) drops the time of day, so a policy whose end date is today is
                ' still included.
                If ValidOnly Then
                    squery = squery & " and IND_PTO>= trunc(sysdate) "
                End If

                ' Only when HOSPITAL reports a central hospital are the patient insurance and the
                ' policy both limited to the session's HoCode, using two parameters with the same
                ' value.
                If oCentralHo = "Y" Then
                    squery = squery & "   AND PATINSURANCE.PTC_MHCODE=? "
                    command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                    squery = squery & "AND POLICYMASTER.MH_CODE    = ? "
                    command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                End If

                ' Sorting is by insurance serial, ascending.
                squery = squery & "  order by INS_SLNO asc "



            Else
                ' The Multi branch is a UNION ALL of two selects. The first takes insurances with
                ' no TPA and fills the TPA name and receiver columns with '' placeholders, so both
                ' selects have the same column count and order. This branch always filters by
                ' HoCode, whatever the central flag says.
                squery = squery & "SELECT PT_NO PATIENTNO, "
                squery = squery & "  '' TPANAME, "
                squery = squery & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
                squery = squery & "  POLICYMASTER.POC_NAME POLICYNAME, "
                squery = squery & "  POLICYMASTER.PO_CODE PO_CODE, "
                squery = squery & "  INS_POLICYNO POLICYNUMBER, "
                squery = squery & "  IND_PFDATE FROMDATE , "
                squery = squery & "  IND_PTO TODATE, "
                squery = squery & "  INS_SLNO INSURANCESERIALNO, "
                squery = squery & "  POLICYMASTER.SC_CODE SCHEMECODE, "
                squery = squery & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
                squery = squery & "  NVL(OP_DEDUCTAMT,0) OPDEDUCTAMT, "
                squery = squery & "  NVL(OP_COPAYMENTPER,0) OPCOPAYMENTPER, "
                squery = squery & "  NVL(OPN_DEDUCTPER,0) DEDUCTPER, "
                squery = squery & "  NVL(PH_COPAYMENTPER,0) PHCOPAYMENTPER, "
                squery = squery & "  NVL(OP_CONCOPAYMENTPER,0) OPCONSULTCOPAYMENTPER, "
                squery = squery & "  OP_COPAYFORALL OPCOPAYFORALL, "
                squery = squery & "  NVL(OP_COPERBASEDON,'N') OPCOPERBASEDON, "
                squery = squery & "  '' TPARECEIVERID, "
                squery = squery & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
                squery = squery & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                squery = squery & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
                squery = squery & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                squery = squery & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
                squery = squery & "  INS_CARDFILENAME, "
                squery = squery & "  PATINSURANCE.IN_CODE, "
                squery = squery & "  customer.CU_CODE, "
                squery = squery & "    customer.cuc_name, "
                squery = squery & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO "
                squery = squery & "FROM PATINSURANCE, "
                squery = squery & "  INSURANCEMASTER, "
                squery = squery & "  POLICYMASTER, "
                squery = squery & "  SCHEMEMAST, "
                squery = squery & "  customer "
                squery = squery & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                squery = squery & "AND PATINSURANCE.IN_CODE    = POLICYMASTER.IN_CODE "
                squery = squery & "AND customer.CU_CODE = INSURANCEMASTER.cu_code "
                squery = squery & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                ' This condition keeps the first half to insurances without a TPA; the second half
                ' takes only those with a TPA, so the two halves do not overlap.
                squery = squery & "AND PATINSURANCE.TP_CODE   IS NULL "
                squery = squery & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                squery = squery & "AND PATINSURANCE.PT_NO      =? "
                command.Parameters.AddWithValue("?", If(PatientNo, ""))
                squery = squery & "AND PATINSURANCE.PTC_MHCODE = ? "
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                squery = squery & "AND POLICYMASTER.MH_CODE    = ? "
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())

                ' Each SELECT has its own WHERE clause, so the validity filter has to be appended
                ' to each half separately.
                If ValidOnly Then
                    squery = squery & " and IND_PTO>= trunc(sysdate) "
                End If


                ' UNION ALL keeps every row from both halves without removing duplicates; six
                ' parameters are bound in total across the two halves.
                squery = squery & "UNION ALL "
                squery = squery & "SELECT PT_NO PATIENTNO, "
                squery = squery & "  TPAMASTER.TPA_NAME TPANAME, "
                squery = squery & "  INSURANCEMASTER.INC_DESC INSURANCENAME, "
                squery = squery & "  POLICYMASTER.POC_NAME POLICYNAME, "
                squery = squery & "  POLICYMASTER.PO_CODE PO_CODE, "
                squery = squery & "  INS_POLICYNO POLICYNUMBER, "
                squery = squery & "  IND_PFDATE FROMDATE , "
                squery = squery & "  IND_PTO TODATE, "
                squery = squery & "  INS_SLNO INSURANCESERIALNO, "
                squery = squery & "  POLICYMASTER.SC_CODE SCHEMECODE, "
                squery = squery & "  SCHEMEMAST.SCC_DESC SCHEMEDISCRIPTION, "
                squery = squery & "  NVL(OP_DEDUCTAMT,0) OPDEDUCTAMT, "
                squery = squery & "  NVL(OP_COPAYMENTPER,0) OPCOPAYMENTPER, "
                squery = squery & "  NVL(OPN_DEDUCTPER,0) DEDUCTPER, "
                squery = squery & "  NVL(PH_COPAYMENTPER,0) PHCOPAYMENTPER, "
                squery = squery & "  NVL(OP_CONCOPAYMENTPER,0) OPCONSULTCOPAYMENTPER, "
                squery = squery & "  OP_COPAYFORALL OPCOPAYFORALL, "
                squery = squery & "  NVL(OP_COPERBASEDON,'N') OPCOPERBASEDON, "
                squery = squery & "  TPAMASTER.TPC_RECEIVERID TPARECEIVERID, "
                squery = squery & "  INSURANCEMASTER.INC_PAYERID INSURANCEPAYERID, "
                squery = squery & "  PATINSURANCE.IND_MAXLIMIT IND_MAXLIMIT, "
                squery = squery & "  INSURANCEMASTER.INC_RECEIVERID INSURANCERECEIVERID, "
                squery = squery & "  POLICYMASTER.POC_PAYERID POLICYPAYERID, "
                squery = squery & "  NVL(PATINSURANCE.INC_MEMBERID ,' ') INSURANCEMEMBERID, "
                squery = squery & "  INS_CARDFILENAME, "
                squery = squery & "  PATINSURANCE.IN_CODE, "
                squery = squery & "  customer.CU_CODE, "
                squery = squery & "    customer.cuc_name, "
                squery = squery & "  NVL(PATINSURANCE.PTC_COPAYDED_INSSLNO,'N') PTC_COPAYDED_INSSLNO "
                squery = squery & "FROM PATINSURANCE, "
                squery = squery & "  INSURANCEMASTER, "
                squery = squery & "  POLICYMASTER, "
                squery = squery & "  SCHEMEMAST , "
                squery = squery & "  TPAMASTER, "
                squery = squery & "  customer "
                squery = squery & "WHERE PATINSURANCE.IN_CODE  =INSURANCEMASTER.IN_CODE "
                squery = squery & "AND PATINSURANCE.PO_CODE    = POLICYMASTER.PO_CODE "
                squery = squery & "AND customer.CU_CODE = INSURANCEMASTER.cu_code "
                ' The second half matches the policy on the TPA code and inner-joins TPAMASTER.
                ' Unlike the first half, it has no IN_CODE condition between PATINSURANCE and
                ' POLICYMASTER.
                squery = squery & "AND PATINSURANCE.TP_CODE    = POLICYMASTER.TP_CODE "
                squery = squery & "AND PATINSURANCE.TP_CODE    = TPAMASTER.TP_CODE "
                squery = squery & "AND PATINSURANCE.TP_CODE   IS NOT NULL "
                squery = squery & "AND POLICYMASTER.SC_CODE    = SCHEMEMAST.SC_CODE "
                squery = squery & "AND PATINSURANCE.PT_NO      =? "
                command.Parameters.AddWithValue("?", If(PatientNo, ""))
                squery = squery & "AND PATINSURANCE.PTC_MHCODE = ? "
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())
                squery = squery & "AND POLICYMASTER.MH_CODE    = ? "
                command.Parameters.AddWithValue("?", HttpContext.Current.Session("HoCode").ToString().Trim())

                If ValidOnly Then
                    squery = squery & " and IND_PTO>= trunc(sysdate) "

                End If
                ' This ORDER BY applies to the combined result, so it uses the column alias
                ' INSURANCESERIALNO rather than INS_SLNO.
                squery = squery & "ORDER BY INSURANCESERIALNO ASC"

            End If

            ' The command text is assigned only after every branch has finished building the
            ' string and adding the matching parameters.
            command.CommandText = squery

            Using reader As OleDbDataReader = command.ExecuteReader()
                summaryDT.Load(reader)
            End Using
            connection.Close()
            Return summaryDT
        Catch ex As Exception
            appConfig.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other methods here, this one returns Nothing after logging instead of
            ' throwing, so callers must check the result for Nothing.
            Return Nothing

        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
