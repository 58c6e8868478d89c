' Reads and writes procedure bills in an Oracle database over OLE DB. It covers patient and scheme
' lookups, bill and refund numbers produced by database functions, saving a bill header with its
' detail lines, replacing the lines of an existing bill, cancelling bills with an audit row, and a
' few status checks. Each public method opens its own connection from
' AppSettings.GetConnectionString, binds values by position through AddParameter and disposes its
' command and connection in Finally. Many methods read the hospital or user code from the ASP.NET
' session, so they need HttpContext.Current with a live session. Save and update run in one
' transaction and throw on failure. Cancel also runs in one transaction but returns False instead
' of throwing. The read methods log errors through SaveTextToFile and return Nothing, an empty
' string, zero or False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web
Imports System.Reflection
Imports System.Globalization
''' <summary>
''' Holds no fields; every method builds its own AppSettings, connection and command, so instances
''' share no state and the methods can be called in any order.
''' </summary>
Public Class CAProcedureBillingDAL

   ''' <summary>
   ''' Returns one row per visit of the patient, newest visit first by visitdetl.vsd_date.
   ''' Salutation, visitdetl and doctor are inner joins, so a patient with no visit row, or whose
   ''' salutation or doctor is missing, yields an empty table. Pattype and SCHEMEMAST are outer
   ''' joins (+), so a missing type or scheme leaves those columns null and keeps the row.
   ''' </summary>
   Public Function Patientinfo(ByVal ptno As String) As DataTable

      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim dt As New DataTable
      Dim strsql As String = ""

      Try


         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection
         strsql = "  SELECT patient.ptc_ptname,  "
         strsql += "       patient.pt_code,  "
         strsql += "       patient.sa_code,  "
         strsql += "       patient.or_code,  "
         strsql += "       patient.PTC_TYPE,  "
         ' A missing ptc_mlc is returned as 'N', so callers never see null in this column.
         strsql += "       NVL (patient.ptc_mlc, 'N'),  "
         strsql += "       patient.SC_CODE,  "
         strsql += "       salutation.SAC_ALIAS,  "
         strsql += "       pattype.PTC_DESC,  "
         ' Falls back to the patient's own PT_NO when no credit-limit patient number is stored, so
         ' this column always has a value.
         strsql += " NVL(PTC_CRLIMITPTNO, patient.PT_NO) PTC_CRLIMITPTNO,"
         strsql += "       SCHEMEMAST.SCC_DESC,doc_name,visitdetl.do_code  "
         strsql += "  FROM patient ,salutation,pattype,SCHEMEMAST,visitdetl,doctor  "
         strsql += "  WHERE SALUTATION.SA_CODE =PATIENT.SA_CODE  and PATTYPE.PT_CODE(+) =PATIENT.PT_CODE  "
         strsql += "  and patient.pt_no=visitdetl.pt_no and visitdetl.do_code=doctor.do_code "
         ' The status filter carries (+), so it is part of the outer join: a type whose PTC_STATUS
         ' is not 'Y' gives a null PTC_DESC rather than dropping the patient.
         strsql += "  and SCHEMEMAST.SC_CODE(+) =PATIENT.SC_CODE  and PATTYPE.PTC_STATUS(+) ='Y'  "
         strsql += "   and patient.PT_NO = ? order by visitdetl.vsd_date desc "
         ' The provider binds '?' by position, so it does not matter that the parameter is added
         ' before CommandText is set. Only the order of AddParameter calls must match the order of
         ' '?' in the final text.
         AddParameter(_Command, ptno)
         _Command.CommandText = strsql
         ' DataTable.Load reads the whole result before the reader is disposed, so the table stays
         ' usable after the connection closes.
         Using _DataReader As OleDbDataReader = _Command.ExecuteReader
            dt.Load(_DataReader)
         End Using
         _Connection.Close()
         Return dt
      Catch ex As Exception
         ' The log text takes the request URL from HttpContext.Current, so this handler also
         ' depends on running inside a web request.
         _AppSettings.SaveTextToFile("Method : " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " _
                & HttpContext.Current.Request.RawUrl & " - " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
         ' Callers must tell Nothing (query failed) apart from an empty table (no visits found).
         Return Nothing
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Returns the insurance serial, scheme code and scheme description for the patient's visits on
   ''' one calendar day at the session's hospital. The time part of _VisitDate is ignored. For a
   ''' visit at 14:30 the bounds become 00:00:00 and 23:59:59 of that same day, so every visit that
   ''' day matches.
   ''' </summary>
   Public Function PatientScheme(ByVal _ptno As String, ByVal _VisitDate As Date) As DataTable
      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim dt As New DataTable
      Dim strsql As String = ""

      Try


         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection
         strsql = " SELECT INS_SLNO, VISITKEY.SC_CODE,SCHEMEMAST.SCC_DESC "
         strsql += "  FROM VISITKEY,SCHEMEMAST "
         ' Only two '?' appear in the final text, PT_NO and VSC_MHCODE. The date bounds are
         ' spliced in as literals, so the parameter order is patient number, then hospital code.
         strsql += " WHERE     PT_NO = ? "
         AddParameter(_Command, _ptno)
         ' InvariantCulture keeps the '/' separators and digit order fixed whatever the server
         ' culture is, so the text matches the 'dd/MM/yyyy' mask passed to TO_DATE.
         strsql += "       AND VSD_DATE between TO_DATE ('" & _VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00', 'dd/MM/yyyy hh24:mi:ss') "
         strsql += "       AND TO_DATE ('" & _VisitDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59', 'dd/MM/yyyy hh24:mi:ss') "
         strsql += "       AND VSC_MHCODE = ? "
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         ' This is an inner join, so a visit whose SC_CODE has no SCHEMEMAST row is left out of
         ' the result.
         strsql += "        AND VISITKEY.SC_CODE=SCHEMEMAST.SC_CODE "
         _Command.CommandText = strsql
         Using _DataReader As OleDbDataReader = _Command.ExecuteReader
            dt.Load(_DataReader)
         End Using
         _Connection.Close()
         Return dt
      Catch ex As Exception
         _AppSettings.SaveTextToFile("Method : " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " _
                & HttpContext.Current.Request.RawUrl & " - " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return Nothing
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try
   End Function

   ''' <summary>
   ''' Asks the database function gen_rpno for a bill number from BLCODE, RPCCACR, RPCPatient and
   ''' the session hospital code. SaveProcedureBill does not use this result; it calls gen_rpno
   ''' again inside its own transaction with the DTO's MH_CODE. On error the empty string set at the
   ''' start is returned.
   ''' </summary>
   Public Function GetProcedurBillno(ByVal BLCODE As String, ByVal RPCCACR As String, ByVal RPCPatient As String) As String
      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim dt As New DataTable
      Dim _selectQuery As String = ""
      Dim _RPno As String = ""
      Try
         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection
         ' Selecting from DUAL calls the scalar function once and returns its value as a single
         ' cell for ExecuteScalar.
         _selectQuery = " SELECT   gen_rpno(?,?,?,?) FROM DUAL "
         AddParameter(_Command, BLCODE)
         AddParameter(_Command, RPCCACR)
         AddParameter(_Command, RPCPatient)
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         _Command.CommandText = _selectQuery
         ' The object from ExecuteScalar is converted to String by late binding.
         _RPno = _Command.ExecuteScalar()
         _Connection.Close()
         Return _RPno
      Catch ex As Exception
         _AppSettings.SaveTextToFile("Method : " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " _
                & HttpContext.Current.Request.RawUrl & " - " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return _RPno
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try
   End Function
   ''' <summary>
   ''' Same pattern as GetProcedurBillno, but calls GEN_RECEIPT_REFUND_NO with the bill code,
   ''' RPCCACR and the session hospital code. It returns the empty string on error.
   ''' </summary>
   Public Function GetProcedurRefundno(ByVal BLCODE As String, ByVal RPCCACR As String) As String
      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim dt As New DataTable
      Dim _selectQuery As String = ""
      Dim _RPno As String = ""
      Try
         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection
         _selectQuery = " SELECT   GEN_RECEIPT_REFUND_NO(?,?,?) FROM DUAL "
         AddParameter(_Command, BLCODE)
         AddParameter(_Command, RPCCACR)
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         _Command.CommandText = _selectQuery
         _RPno = _Command.ExecuteScalar()
         _Connection.Close()
         Return _RPno
      Catch ex As Exception
         _AppSettings.SaveTextToFile("Method : " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " _
                & HttpContext.Current.Request.RawUrl & " - " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return _RPno
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try
   End Function
   ''' <summary>
   ''' Calls GEN_RECEIPTRFSLNO for the current year and the session hospital. It returns the empty
   ''' string on error.
   ''' </summary>
   Public Function GetProcedurRefundSlno() As String
      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim dt As New DataTable
      Dim _selectQuery As String = ""
      Dim _RPSLno As String = ""
      Try
         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection
         ' The year comes from the web server's clock (DateTime.Today), not the database's. It is
         ' spliced in as plain digits, so only the hospital code is bound.
         _selectQuery = " SELECT   GEN_RECEIPTRFSLNO(" & DateTime.Today.Year & ",?) FROM DUAL "
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         _Command.CommandText = _selectQuery
         _RPSLno = _Command.ExecuteScalar()
         _Connection.Close()
         Return _RPSLno
      Catch ex As Exception
         _AppSettings.SaveTextToFile("Method : " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                & ex.Message & " Exception Path : " _
                & HttpContext.Current.Request.RawUrl & " - " _
                & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return _RPSLno
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try
   End Function

	''' <summary>
	''' Saves one bill as a single transaction. It gets a bill number from gen_rpno and a serial
	''' from gen_rpcslno, inserts the RECEIPTMAST header, then inserts one RECEIPTDETL row per list
	''' item carrying the same RP_NO and RPC_SLNO. When crdLmtPntNo is given it passes the
	''' non-scheme discount total to DISC_CHECK. It returns the generated RPC_SLNO, which
	''' UpdateProcedureBill later takes as its RPSLNO key.
	''' </summary>
	Public Function SaveProcedureBill(ByVal _ProcedureDto As CAProcedureBillingDto, ByVal _BillDetailsList As List(Of CAProcedureBillDetlsDto), Optional ByVal crdLmtPntNo As String = "") As String
		Dim _AppSettings As New AppSettings
		Dim _Connection As New OleDbConnection
		Dim _Command As New OleDbCommand
		' Stays Nothing until BeginTransaction succeeds, which lets the Catch block know whether
		' there is anything to roll back.
		Dim _dbTransaction As OleDbTransaction = Nothing
		Dim _ErrorMessage As String = ""
		Dim insertQuery As String = ""
		Dim iResult As Integer
		Dim _RPNO As String = ""
		Dim _RPSLNO As String = ""
		' Running total of RPN_DISAMT over detail lines whose RPC_SCHEME is "N". It is the amount
		' handed to DISC_CHECK after the loop.
		Dim disAmt As Double = 0
		Dim strsql As String = ""
		Try

			_Connection.ConnectionString = _AppSettings.GetConnectionString()
			_Connection.Open()
			_Command.Connection = _Connection

			' The number generators, header insert, detail inserts and DISC_CHECK all run on this
			' one connection and transaction, and are committed together at the end.
			_dbTransaction = _Connection.BeginTransaction()
			_Command.Transaction = _dbTransaction

			insertQuery = " SELECT   gen_rpno(?,?,?,?) FROM DUAL "
			' The command object is reused for every statement. Without clearing, old parameters
			' would stay in front of the new ones and shift the positional binding.
			_Command.Parameters.Clear()
			AddParameter(_Command, _ProcedureDto.BL_CODE)
			AddParameter(_Command, _ProcedureDto.RPCCACR)
			AddParameter(_Command, _ProcedureDto.RPC_PATIENT)
			AddParameter(_Command, _ProcedureDto.MH_CODE)
			_Command.CommandText = insertQuery
			' This RP_NO is written to the header and to every detail row. The two tables are
			' linked by it together with RPC_SLNO.
			_RPNO = _Command.ExecuteScalar()

			' The year is spliced from the server clock as in GetProcedurRefundSlno. Here the
			' hospital code comes from the DTO's MH_CODE, not the session.
			insertQuery = " SELECT   gen_rpcslno(" & DateTime.Today.Year & ", ?) FROM DUAL "
			_Command.Parameters.Clear()
			AddParameter(_Command, _ProcedureDto.MH_CODE)
			_Command.CommandText = insertQuery
			_RPSLNO = _Command.ExecuteScalar()

			_Command.Parameters.Clear()
			' Each column in this list is paired with one '?' in the VALUES part, in the same
			' order, except RPD_DATE, which is a TO_DATE literal. Adding or moving a column means
			' moving its '?' and its AddParameter call together.
			insertQuery = " INSERT INTO RECEIPTMAST (BL_CODE, "
			insertQuery += "                         RPC_TYPE, "
			insertQuery += "                         PT_NO, "
			insertQuery += "                         SA_CODE, "
			insertQuery += "                         PTC_NAME, "
			insertQuery += "                         RPC_CACR, "
			insertQuery += "                         CU_CODE, "
			insertQuery += "                         DO_CODE, "
			insertQuery += "                         RPN_NETAMT, "
			insertQuery += "                         RPD_DATE, "
			insertQuery += "                         RP_NO, "
			insertQuery += "                         RPC_ENT, "
			insertQuery += "                         CN_CODE, "
			insertQuery += "                         RPC_SLNO, "
			insertQuery += "                         RPN_GROAMT, "
			insertQuery += "                         RPN_DISAMT, "
			insertQuery += "                         RPN_REFUND, "
			insertQuery += "                         RPN_COLLECTED, "
			insertQuery += "                         RPN_ADJPAID, "
			insertQuery += "                         RPN_ADJRECV, "
			insertQuery += "                         RPN_BALANCE, "
			insertQuery += "                         RPN_OUTSTAND, "
			insertQuery += "                         RPC_CANCEL, "
			insertQuery += "                         US_CODE, "
			insertQuery += "                         RPC_PATIENT, "
			insertQuery += "                         RPC_FINYEAR, "
			insertQuery += "                         RPC_WESTBILL, "
			insertQuery += "                         RPC_COLLPRINT, "
			insertQuery += "                         RPC_CASHTYPE, "
			insertQuery += "                         RPC_NAME, "
			insertQuery += "                         RPC_ACCNO, "
			insertQuery += "                         RPC_CARDNO, "
			insertQuery += "                         RPC_CARDNAME, "
			insertQuery += "                         RPC_NO, "
			insertQuery += "                         VSC_SLNO, "
			insertQuery += "                         RPN_TOTDEDUCT, "
			insertQuery += "                         RPN_TOTCOPAYMENT, "
			insertQuery += "                         RPN_PTPAYABLE, "
			insertQuery += "                         RPN_CREDIT, "
            insertQuery += "                         RPN_CASH, "
            insertQuery += "                         RPN_CARD, "
            insertQuery += "                         RPN_CHEQUE, "
			insertQuery += "                         INS_SLNO, "
			insertQuery += "                         SC_CODE, "
			insertQuery += "                         RPN_ROUND, "
			insertQuery += "                         RPC_ESIBILLNO, "
			insertQuery += "                         RPC_ESINO, "
			insertQuery += "                         MH_CODE, "
			insertQuery += "                         RPC_MACHINE, "
			insertQuery += "                         RPC_OSUSER, "
			insertQuery += "                         RPC_MODULE, "
			insertQuery += "                         RPC_INHOUSE) "
			insertQuery += "     VALUES (?, "
			AddParameter(_Command, _ProcedureDto.BL_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RpcType)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.PtNo)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.SaCode)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.PtcName)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPCCACR)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.CU_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.DO_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_NETAMT)
			' The .NET pattern uses a 12-hour clock with an AM/PM marker to match Oracle's HH
			' (12-hour) and AM mask. For example, 14:05:09 is written as "02:05:09 PM" and read
			' back as 14:05:09. InvariantCulture makes sure the marker is "AM" or "PM".
			insertQuery += "             TO_DATE ('" + _ProcedureDto.RPD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy HH:MI:SS AM'),"
			insertQuery += "             ?, "
			AddParameter(_Command, _RPNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_ENT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.CN_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _RPSLNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_GROAMT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_DISAMT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_REFUND)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_COLLECTED)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_ADJPAID)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_ADJRECV)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_BALANCE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_OUTSTAND)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_CANCEL)
			insertQuery += "             ?, "
			' The user code is taken from the session, not from the DTO. A missing session entry
			' is stored as NULL through AddParameter.
			AddParameter(_Command, HttpContext.Current.Session("UserCode"))
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_PATIENT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_FINYEAR)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_WESTBILL)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_COLLPRINT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_CASHTYPE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_NAME)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_ACCNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_CARDNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_CARDNAME)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_NO)
			insertQuery += "            ?, "
			AddParameter(_Command, _ProcedureDto.VSC_SLNO)
			insertQuery += "            ?, "
			AddParameter(_Command, _ProcedureDto.RPN_TOTDEDUCT)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_TOTCOPAYMENT)
			insertQuery += "            ?, "
			AddParameter(_Command, _ProcedureDto.RPN_PTPAYABLE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_CREDIT)
            insertQuery += "             ?, "
            AddParameter(_Command, _ProcedureDto.RPN_CASH)
            insertQuery += "             ?, "
            AddParameter(_Command, _ProcedureDto.RPN_CARD)
            insertQuery += "             ?, "
            AddParameter(_Command, _ProcedureDto.RPN_CHEQUE)
			insertQuery += "            ?, "
			AddParameter(_Command, _ProcedureDto.INS_SLNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.SC_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPN_ROUND)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_ESIBILLNO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_ESINO)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.MH_CODE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_MACHINE)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_OSUSER)
			insertQuery += "             ?, "
			AddParameter(_Command, _ProcedureDto.RPC_MODULE)
			insertQuery += "             ?) "
			AddParameter(_Command, _ProcedureDto.RPC_INHOUSE)

			_Command.CommandText = insertQuery
			iResult = _Command.ExecuteNonQuery()

			' With an empty list only the header is saved; disAmt stays 0, so DISC_CHECK is not
			' called.
			For Each _BillDetailDto As CAProcedureBillDetlsDto In _BillDetailsList

				_Command.Parameters.Clear()
				insertQuery = " INSERT INTO RECEIPTDETL (PD_CODE, "
				insertQuery += "                         DO_CODE,PT_NO, "
				insertQuery += "                         RPN_QTY, "
				insertQuery += "                         RPN_RATE, "
				insertQuery += "                         RPN_DISPER, "
				insertQuery += "                         RPN_DISAMT, "
				insertQuery += "                         DA_CODE, "
				insertQuery += "                         RPN_NETAMT, "
				insertQuery += "                         RPN_GROAMT, "
				insertQuery += "                         RP_NO, "
				insertQuery += "                         RPD_DATE, "
				insertQuery += "                         RPC_SLNO, "
				insertQuery += "                         RPC_CNT, "
				insertQuery += "                         RPC_CACR, "
				insertQuery += "                         RPC_CODE, "
				insertQuery += "                         RPN_REFUND, "
				insertQuery += "                         RPC_CANCEL, "
				insertQuery += "                         US_CODE, "
				insertQuery += "                         BL_CODE, "
				insertQuery += "                         RPC_PATIENT, "
				insertQuery += "                         RPN_ACTUAL, "
				insertQuery += "                         RPC_SCHEME, "
				insertQuery += "                         RPN_COPAYMENT, "
				insertQuery += "                         RPN_COPAYMENTPER, "
				insertQuery += "                         MH_CODE) "
				insertQuery += "     VALUES (?, "
				AddParameter(_Command, _BillDetailDto.PD_CODE)
				' This text holds two placeholders, DO_CODE from the line and PT_NO from the
				' header DTO. Every line is therefore stored under the header's patient.
				insertQuery += "             ?,? ,"
				AddParameter(_Command, _BillDetailDto.DO_CODE)
				AddParameter(_Command, _ProcedureDto.PtNo)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_QTY)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_RATE)
				insertQuery += "            ?, "
				AddParameter(_Command, _BillDetailDto.RPN_DISPER)
				insertQuery += "            ?, "
				AddParameter(_Command, _BillDetailDto.RPN_DISAMT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.DA_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_NETAMT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_GROAMT)
				insertQuery += "             ?, "
				AddParameter(_Command, _RPNO)
				' Each line is stamped with its own RPD_DATE, using the same 12-hour AM/PM
				' conversion as the header.
				insertQuery += "             TO_DATE ('" + _BillDetailDto.RPD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy HH:MI:SS AM'),"
				insertQuery += "             ?, "
				AddParameter(_Command, _RPSLNO)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CNT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CACR)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_REFUND)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CANCEL)
				insertQuery += "             ?, "
				AddParameter(_Command, HttpContext.Current.Session("UserCode"))
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.BL_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_PATIENT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_ACTUAL)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_SCHEME)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_COPAYMENT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_COPAYMENTPER)
				insertQuery += "             ?) "
				AddParameter(_Command, _BillDetailDto.MH_CODE)
				_Command.CommandText = insertQuery
				iResult = _Command.ExecuteNonQuery()
				' Only an exact "N" counts; lines with any other scheme value, including an empty
				' one, add nothing. Example: lines with discounts 50 (N), 25 (N) and 100 (Y) give
				' disAmt = 75.
				If _BillDetailDto.RPC_SCHEME = "N" Then
					disAmt = disAmt + Convert.ToDouble(_BillDetailDto.RPN_DISAMT)
				End If

			Next
			' DISC_CHECK is called only when a credit-limit patient number is supplied and the
			' counted discount is not zero.
			If crdLmtPntNo <> "" AndAlso disAmt <> 0 Then
				_Command.Parameters.Clear()
				strsql = " declare"
				strsql += "  result number;"
				strsql += "  begin"
				' The anonymous PL/SQL block calls DISC_CHECK with 0 in the second argument and
				' the new discount in the third, and throws the result away. UpdateProcedureBill
				' puts the old discount in the second slot when it reverses it. disAmt and today's
				' date are spliced into the text; only the patient number is bound.
				strsql += "  result := DISC_CHECK(?,0," & disAmt & ",to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
				AddParameter(_Command, crdLmtPntNo)
				strsql += "  end;"
				_Command.CommandText = strsql
				Dim iResult1 As String = _Command.ExecuteNonQuery()
			End If

			' The commit comes after the DISC_CHECK call, so a failure in any step, DISC_CHECK
			' included, rolls back the header and all lines.
			_dbTransaction.Commit()
			_Connection.Close()
			Return _RPSLNO

		Catch ex As Exception
			' Rollback runs only when a transaction was started. A failure while opening the
			' connection reaches here with _dbTransaction still Nothing.
			If _dbTransaction IsNot Nothing Then _dbTransaction.Rollback()
			_AppSettings.SaveTextToFile("Method : " _
			   & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
			   & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
			   & ex.Message & " Exception Path : " _
			   & HttpContext.Current.Request.RawUrl & " - " _
			   & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

			' Unlike the read methods, a failed save is rethrown, wrapped with the original
			' exception as InnerException, so the caller cannot mistake it for success.
			Throw New System.Exception("Failed to Save SaveProcedureBill", ex)

		Finally
			_Command.Dispose()
			_Connection.Dispose()
		End Try


	End Function

   ''' <summary>
   ''' Rewrites an existing bill in one transaction. If crdLmtPntNo is given, it reads the old
   ''' non-scheme discount. It then updates four header amounts, deletes every detail line of
   ''' RPNO/RPSLNO and reverses the old discount through DISC_CHECK. Next it inserts the new lines
   ''' and applies the new non-scheme discount, then commits. The caller's RPSLNO is returned
   ''' unchanged; no numbers are generated here.
   ''' </summary>
   Public Function UpdateProcedureBill(ByVal _ProcedureDto As CAProcedureBillingDto, ByVal _BillDetailsList As List(Of CAProcedureBillDetlsDto), ByVal RPNO As String, ByVal RPSLNO As String, Optional ByVal crdLmtPntNo As String = "") As String
      Dim _AppSettings As New AppSettings
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim _dbTransaction As OleDbTransaction = Nothing
      Dim _ErrorMessage As String = ""
      Dim insertQuery As String = ""
      Dim iResult As String
      Dim _RPSLNO As String = ""
      ' Holds the scalar read below as a String. The later test "disAmt <> 0" converts it to a
      ' number, which would fail on the initial "" value. AndAlso avoids that, because disAmt is
      ' only read when crdLmtPntNo is non-empty, the same condition that fills it.
      Dim disAmt As String = ""
      Dim newDisAmt As Double = 0
      Dim strsql As String = ""
      Dim iResult1 As String
      Try

         _Connection.ConnectionString = _AppSettings.GetConnectionString()
         _Connection.Open()
         _Command.Connection = _Connection

			_dbTransaction = _Connection.BeginTransaction()
			_Command.Transaction = _dbTransaction
			' The old discount has to be read before the DELETE below removes the lines, because
			' it is the amount reversed through DISC_CHECK. It is the sum over the lines with
			' RPC_SCHEME = 'N', as counted by SaveProcedureBill. Only an uncancelled bill with
			' this serial is read.
			If crdLmtPntNo <> "" Then
				_Command.Parameters.Clear()
				insertQuery = "SELECT NVL(SUM(RECEIPTDETL.RPN_DISAMT),0) AS RPN_DISAMT FROM RECEIPTDETL WHERE RECEIPTDETL.RP_NO = ? AND RECEIPTDETL.RPC_SLNO = ? AND RECEIPTDETL.RPC_SCHEME = 'N' AND EXISTS (SELECT 1 FROM RECEIPTMAST WHERE RECEIPTMAST.RP_NO = RECEIPTDETL.RP_NO AND RECEIPTMAST.RPC_SLNO = RECEIPTDETL.RPC_SLNO AND NVL(RECEIPTMAST.RPC_CANCEL,'N') = 'N')"
				AddParameter(_Command, RPNO)
				AddParameter(_Command, RPSLNO)
				_Command.CommandText = insertQuery
				' NVL in the query returns 0 instead of NULL when no line matches, so the string
				' holds a number whenever this branch runs.
				disAmt = _Command.ExecuteScalar()
         End If


         _Command.Parameters.Clear()
         ' Only DO_CODE and the net, gross and discount amounts change. All other header columns,
         ' such as the payment split, keep their saved values.
         insertQuery = " UPDATE RECEIPTMAST SET DO_CODE=? , "
         AddParameter(_Command, _ProcedureDto.DO_CODE)
         insertQuery += "RPN_NETAMT=?,"
         AddParameter(_Command, _ProcedureDto.RPN_NETAMT)
         insertQuery += "RPN_GROAMT=?,"
         AddParameter(_Command, _ProcedureDto.RPN_GROAMT)
         insertQuery += "RPN_DISAMT=? "
         AddParameter(_Command, _ProcedureDto.RPN_DISAMT)
         ' The header row is matched on RPC_SLNO alone, so every RECEIPTMAST row with this serial
         ' receives the new values.
         insertQuery += "WHERE RECEIPTMAST.RPC_SLNO =? "
         AddParameter(_Command, RPSLNO)
         _Command.CommandText = insertQuery
         iResult = _Command.ExecuteNonQuery()

         _Command.Parameters.Clear()
         ' Removes all lines of the bill, whatever their cancel flag. The inserts below then
         ' rebuild the full set from _BillDetailsList.
         insertQuery = " DELETE FROM RECEIPTDETL "
         insertQuery += "      WHERE RECEIPTDETL.RP_NO = ? AND RECEIPTDETL.RPC_SLNO = ? "
         AddParameter(_Command, RPNO)
         AddParameter(_Command, RPSLNO)
         _Command.CommandText = insertQuery
         iResult = _Command.ExecuteNonQuery()
			' Reverses the old discount by passing it in DISC_CHECK's second argument with 0 in
			' the third. This is the opposite slot from the one used to apply a discount.
			If crdLmtPntNo <> "" AndAlso disAmt <> 0 Then
				_Command.Parameters.Clear()
				strsql = " declare"
				strsql += "  result number;"
				strsql += "  begin"
				strsql += "  result := DISC_CHECK(?,?,0,to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
				AddParameter(_Command, crdLmtPntNo)
				' The old total is bound as the string read from the database. The provider and
				' Oracle convert it to a number for DISC_CHECK.
				AddParameter(_Command, disAmt)
				strsql += "  end;"
				_Command.CommandText = strsql
				iResult1 = _Command.ExecuteNonQuery()
			End If

			For Each _BillDetailDto As CAProcedureBillDetlsDto In _BillDetailsList

				_Command.Parameters.Clear()
				insertQuery = " INSERT INTO RECEIPTDETL (PD_CODE, "
				insertQuery += "                         DO_CODE,PT_NO, "
				insertQuery += "                         RPN_QTY, "
				insertQuery += "                         RPN_RATE, "
				insertQuery += "                         RPN_DISPER, "
				insertQuery += "                         RPN_DISAMT, "
				insertQuery += "                         DA_CODE, "
				insertQuery += "                         RPN_NETAMT, "
				insertQuery += "                         RPN_GROAMT, "
				insertQuery += "                         RP_NO, "
				insertQuery += "                         RPD_DATE, "
				insertQuery += "                         RPC_SLNO, "
				insertQuery += "                         RPC_CNT, "
				insertQuery += "                         RPC_CACR, "
				insertQuery += "                         RPC_CODE, "
				insertQuery += "                         RPN_REFUND, "
				insertQuery += "                         RPC_CANCEL, "
				insertQuery += "                         US_CODE, "
				insertQuery += "                         BL_CODE, "
				insertQuery += "                         RPC_PATIENT, "
				insertQuery += "                         RPN_ACTUAL, "
				insertQuery += "                         RPC_SCHEME, "
				insertQuery += "                         RPN_COPAYMENT, "
				insertQuery += "                         RPN_COPAYMENTPER, "
				insertQuery += "                         MH_CODE) "
				insertQuery += "     VALUES (?, "
				AddParameter(_Command, _BillDetailDto.PD_CODE)
				insertQuery += "             ?,? ,"
				AddParameter(_Command, _BillDetailDto.DO_CODE)
				AddParameter(_Command, _ProcedureDto.PtNo)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_QTY)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_RATE)
				insertQuery += "            ?, "
				AddParameter(_Command, _BillDetailDto.RPN_DISPER)
				insertQuery += "            ?, "
				AddParameter(_Command, _BillDetailDto.RPN_DISAMT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.DA_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_NETAMT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_GROAMT)
				insertQuery += "             ?, "
				' The caller's RPNO and RPSLNO are reused, so the new lines attach to the same
				' bill the header update targeted.
				AddParameter(_Command, RPNO)
				insertQuery += "             TO_DATE ('" + _BillDetailDto.RPD_DATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) + "', 'dd/MM/yyyy HH:MI:SS AM'),"
				insertQuery += "             ?, "
				AddParameter(_Command, RPSLNO)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CNT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CACR)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_REFUND)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_CANCEL)
				insertQuery += "             ?, "
				AddParameter(_Command, HttpContext.Current.Session("UserCode"))
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.BL_CODE)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_PATIENT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_ACTUAL)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPC_SCHEME)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_COPAYMENT)
				insertQuery += "             ?, "
				AddParameter(_Command, _BillDetailDto.RPN_COPAYMENTPER)
				insertQuery += "             ?) "
				AddParameter(_Command, _BillDetailDto.MH_CODE)
				_Command.CommandText = insertQuery
				iResult = _Command.ExecuteNonQuery()
				If _BillDetailDto.RPC_SCHEME = "N" Then
					newDisAmt = newDisAmt + Convert.ToDouble(_BillDetailDto.RPN_DISAMT)
				End If
			Next
			' The new discount is applied from the sum over the lines with RPC_SCHEME = "N", as in
			' SaveProcedureBill.
			If crdLmtPntNo <> "" AndAlso newDisAmt <> 0 Then
				_Command.Parameters.Clear()
				strsql = " declare"
				strsql += "  result number;"
				strsql += "  begin"
				strsql += "  result := DISC_CHECK(?,0,?,to_date('" & Date.Now.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/MM/yyyy'));"
				AddParameter(_Command, crdLmtPntNo)
				' Example: an old N-discount of 75 and a new one of 40 produce DISC_CHECK(pt, 75,
				' 0, today) and then DISC_CHECK(pt, 0, 40, today), both inside this transaction.
				AddParameter(_Command, newDisAmt)
				strsql += "  end;"
				_Command.CommandText = strsql
				Dim iResult2 As String = _Command.ExecuteNonQuery()
			End If
			_dbTransaction.Commit()
			_Connection.Close()
			Return RPSLNO
		Catch ex As Exception
			' Any failure, including a DISC_CHECK call, undoes the header update, the delete and
			' the reinsert together.
			If _dbTransaction IsNot Nothing Then _dbTransaction.Rollback()
			_AppSettings.SaveTextToFile("Method : " _
			   & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
			   & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
			   & ex.Message & " Exception Path : " _
			   & HttpContext.Current.Request.RawUrl & " - " _
			   & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

			Throw New System.Exception("Failed to Save UpdateProcedureBill", ex)
		Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try


   End Function

   
   ''' <summary>
   ''' Marks bills as cancelled ('C') for the session hospital, the DTO's counter and patient, and
   ''' optionally one serial. It then cancels their detail lines and writes one APPLOG row, all in
   ''' one transaction. It returns True on commit. On any error it rolls back, logs and returns
   ''' False rather than throwing.
   ''' </summary>
   Public Function CancelBills(ByVal procedureBillDTO As CAProcedureBillingDto) As Boolean

      Dim _Appsettings As New AppSettings
      Dim dt As New DataTable
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim _dbTransaction As OleDbTransaction = Nothing
      Dim _strSql As String = ""

      Try


         _Connection.ConnectionString = _Appsettings.GetConnectionString
         _Connection.Open()
         _Command.Connection = _Connection

			_dbTransaction = _Connection.BeginTransaction()
			_Command.Transaction = _dbTransaction
         _Command.Parameters.Clear()
         ' The cancel time uses the 24-hour HH pattern, matched by hh24 in the mask. BMC_CANUSCODE
         ' is the first bound parameter.
         _strSql = "UPDATE RECEIPTMAST SET RPC_CANCEL='C',BMC_CANUSCODE=? ,BMD_CANDATE= TO_DATE ('" & System.DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')"
         ' ASP.NET session keys are looked up case-insensitively, so "USERCODE" here reads the
         ' same entry as "UserCode" in the save methods.
         AddParameter(_Command, HttpContext.Current.Session("USERCODE"))
         _strSql = _strSql + " WHERE "
         _strSql = _strSql + "          mh_code = ? "
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         _strSql = _strSql + "         AND cn_code = ? "
         AddParameter(_Command, procedureBillDTO.CN_CODE)
         _strSql = _strSql + "         AND PT_NO = ? "
         AddParameter(_Command, procedureBillDTO.PtNo)
			' A blank serial, and Nothing, which VB compares as equal to "", drops this filter.
			' Every bill of that patient at that counter and hospital is then cancelled.
			If procedureBillDTO.RPC_SLNO <> "" Then
				_strSql = _strSql + "         AND RPC_SLNO = ? "
				AddParameter(_Command, procedureBillDTO.RPC_SLNO)
			End If

         _Command.CommandText = _strSql
         _Command.ExecuteNonQuery()

         _Command.Parameters.Clear()
         ' Detail lines are matched to the bills selected above by RP_NO and RPC_SLNO.
         ' RPC_CANCELFROM 'CA' records where the cancel came from.
         _strSql = "UPDATE RECEIPTDETL SET RPC_CANCEL='C' ,RPC_CANCELFROM='CA' WHERE (RP_NO, RPC_SLNO) IN (SELECT RP_NO, RPC_SLNO FROM RECEIPTMAST WHERE mh_code = ? AND cn_code = ? AND PT_NO = ?"
         AddParameter(_Command, HttpContext.Current.Session("hoCode"))
         AddParameter(_Command, procedureBillDTO.CN_CODE)
         AddParameter(_Command, procedureBillDTO.PtNo)
         ' This optional filter has to mirror the one on the header update, so both statements
         ' cover the same set of bills.
         If procedureBillDTO.RPC_SLNO <> "" Then
            _strSql = _strSql + " AND RPC_SLNO = ?"
            AddParameter(_Command, procedureBillDTO.RPC_SLNO)
         End If
         _strSql = _strSql + ")"
         _Command.CommandText = _strSql
         _Command.ExecuteNonQuery()
         _Command.Parameters.Clear()
         ' Maps to APC_MODULE 'CA', now, RP_NO, the bill date, 'BILLING', net amount text, action
         ' 'C', gross amount text, PT_NO, session user, the DTO's RPC_OSUSER, the process user
         ' name, client IP, session hospital and 'CA'. Only one row is logged, for the DTO's
         ' RP_NO, even when a blank serial cancels several bills.
         _strSql = "INSERT INTO APPLOG(APC_MODULE,APD_DATE,APC_DOCNO,APD_DOCDATE,APC_TYPE,APC_BEFORE,APC_ACTION,APC_AFTER,PT_NO,US_CODE,CREATED_US_CODE,APC_OSUSER,APC_MACHINE,APC_MHCODE,APC_MODULEFROM)"
         _strSql = _strSql + "VALUES('CA'," & "TO_DATE ('" & System.DateTime.Now.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')," + "?," & "TO_DATE ('" & procedureBillDTO.RPD_DATE.ToString("dd/MM/yyyy HH:mm:ss", CultureInfo.InvariantCulture) & "', 'dd/MM/yyyy hh24:mi:ss')," + "'BILLING'," + "?," + "'C'," + "?," + "?,"
         AddParameter(_Command, procedureBillDTO.RP_NO)
         AddParameter(_Command, "OPPATIENT CREDIT " & procedureBillDTO.RPN_NETAMT)
         AddParameter(_Command, "OPPATIENT CREDIT " & procedureBillDTO.RPN_GROAMT)
         AddParameter(_Command, procedureBillDTO.PtNo)
         _strSql = _strSql + "?," + "?," + "?," + "?," + "?,"
         AddParameter(_Command, HttpContext.Current.Session("USERCODE"))
         AddParameter(_Command, procedureBillDTO.RPC_OSUSER)
         ' Environment.UserName is the account the web server process runs under, not the
         ' signed-in application user.
         AddParameter(_Command, Environment.UserName)
         AddParameter(_Command, _Appsettings.GetClientIPAddress)
         AddParameter(_Command, HttpContext.Current.Session("HOCODE"))
         _strSql = _strSql + "'CA'"
         _strSql = _strSql + ")"
         _Command.CommandText = _strSql
         _Command.ExecuteNonQuery()

         ' The header cancel, detail cancel and log row are committed together, so a log failure
         ' leaves no bill half-cancelled.
         _dbTransaction.Commit()
         _Connection.Close()
         Return True

      Catch ex As Exception
         If _dbTransaction IsNot Nothing Then _dbTransaction.Rollback()
         _Appsettings.SaveTextToFile("Method : " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
            & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
            & ex.Message & " Exception Path : " _
            & HttpContext.Current.Request.RawUrl & " - " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")


         Return False
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Returns True only when VISITKEY.VSD_BILLGENERATED is 'Y' for the visit serial. A null flag
   ''' reads as 'N'. When no row exists, ExecuteScalar gives Nothing, which is not "Y", so the
   ''' result is False. An error also returns False, so callers cannot tell it apart from "not
   ''' billed".
   ''' </summary>
   Public Function GetVisitDetails(ByVal VisitSlno As String) As Boolean


      Dim _Appsettings As New AppSettings
      Dim dt As New DataTable
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim strsql As String = ""
      Try


         _Connection.ConnectionString = _Appsettings.GetConnectionString
         _Connection.Open()
         _Command.Connection = _Connection
         strsql = "   SELECT  nvl(VSD_BILLGENERATED,'N') Billed "
         strsql += "    FROM VISITKEY  "
         strsql += "   WHERE VSC_SLNO=?"
         AddParameter(_Command, VisitSlno)
         _Command.CommandText = strsql
         Dim _billedVal As String = _Command.ExecuteScalar()
         If _billedVal = "Y" Then
            Return True
         Else
            Return False
         End If

      Catch ex As Exception
         _Appsettings.SaveTextToFile("Method : " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
            & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
            & ex.Message & " Exception Path : " _
            & HttpContext.Current.Request.RawUrl & " - " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return False
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try

   End Function

   ''' <summary>
   ''' Counts OPDAYCLOSE rows for the counter whose DAC_FROM_RP to DAC_TO_RP range contains the
   ''' given serial. A non-zero result means a day close already covers that bill. BETWEEN includes
   ''' both ends, so a serial equal to DAC_TO_RP is counted. On error 0 is returned, the same value
   ''' as "not closed".
   ''' </summary>
   Public Function CheckdayClose(ByVal CounterCode As String, ByVal RpcSlNo As String) As Integer
      Dim _Appsettings As New AppSettings
      Dim dt As New DataTable
      Dim _Connection As New OleDbConnection
      Dim _Command As New OleDbCommand
      Dim strsql As String = ""
      Dim dayclosecount As Integer = 0
      Try


         _Connection.ConnectionString = _Appsettings.GetConnectionString
         _Connection.Open()
         _Command.Connection = _Connection
         strsql = "  select count(*) from OPDAYCLOSE"
         strsql += " where ? between OPDAYCLOSE.DAC_FROM_RP and OPDAYCLOSE.DAC_TO_RP  AND "
         AddParameter(_Command, RpcSlNo)
         strsql += " OPDAYCLOSE.CN_CODE =?"
         AddParameter(_Command, CounterCode)
         _Command.CommandText = strsql
         dayclosecount = _Command.ExecuteScalar()
         Return dayclosecount
      Catch ex As Exception
         _Appsettings.SaveTextToFile("Method : " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
            & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
            & ex.Message & " Exception Path : " _
            & HttpContext.Current.Request.RawUrl & " - " _
            & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")

         Return 0
      Finally
         _Command.Dispose()
         _Connection.Dispose()
      End Try
   End Function

    ''' <summary>
    ''' Reads pod_date from the 'OPP' row of post for the session hospital, taking the first row if
    ''' several match. With no row, ExecuteScalar gives Nothing, which becomes the default Date
    ''' value. The error path's Return Nothing gives that same default, so callers see identical
    ''' results for "no posted date" and "failed".
    ''' </summary>
    Public Function GetPostedDate() As DateTime
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim selectQuery As String = ""
        Dim blk_podate As Date
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection

            selectQuery = "select pod_date  from post where poc_flag = 'OPP' and mh_code=?"
            AddParameter(_Command, HttpContext.Current.Session("HoCode"))
            _Command.CommandText = selectQuery
            blk_podate = _Command.ExecuteScalar()
            Return blk_podate
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " _
                    & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                    & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                    & ex.Message & " Exception Path : " _
                    & HttpContext.Current.Request.RawUrl & " - " _
                    & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns True only when faparam.PAC_BLKPOSTEDDATA is 'Y' for the session hospital. A null
    ''' value reads as 'N'. A missing row, a value other than 'Y', or an error all give False.
    ''' </summary>
    Public Function GetFAParamValue() As Boolean
        Dim _Connection As New OleDbConnection
        Dim _Command As New OleDbCommand
        Dim _AppSettings As New AppSettings
        Dim selectQuery As String = ""
        Try
            _Connection.ConnectionString = _AppSettings.GetConnectionString()
            _Connection.Open()
            _Command.Connection = _Connection

            selectQuery = "select nvl(PAC_BLKPOSTEDDATA,'N') blkposteddata from faparam where mh_code=?"
            AddParameter(_Command, HttpContext.Current.Session("HoCode"))
            _Command.CommandText = selectQuery
            Dim fa_param As Object = _Command.ExecuteScalar()
            ' fa_param is an Object, so this comparison is late-bound. Nothing compares unequal to
            ' "Y" and falls through to False.
            If (fa_param = "Y") Then
                Return True
            End If
            Return False
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " _
                    & MethodInfo.GetCurrentMethod().DeclaringType.Name & " : " _
                    & MethodInfo.GetCurrentMethod().Name & " , Exception: " _
                    & ex.Message & " Exception Path : " _
                    & HttpContext.Current.Request.RawUrl & " - " _
                    & MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _Command.Dispose()
            _Connection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Appends an unnamed parameter to the command. The OLE DB provider binds such parameters by
    ''' position, so every caller must add them in the exact order their '?' markers appear in the
    ''' final SQL text, however the text is built up.
    ''' </summary>
    Private Shared Sub AddParameter(ByVal command As OleDbCommand, ByVal value As Object)
        Dim parameter As New OleDbParameter()
        ' Nothing is turned into DBNull.Value so that the column or function argument receives SQL
        ' NULL. Any other value is passed as is, and its .NET type decides the parameter type.
        If value Is Nothing Then
            parameter.Value = DBNull.Value
        Else
            parameter.Value = value
        End If
        command.Parameters.Add(parameter)
    End Sub


End Class
