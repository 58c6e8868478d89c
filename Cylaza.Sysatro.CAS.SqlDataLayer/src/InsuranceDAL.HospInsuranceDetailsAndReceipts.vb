' Reads insurance card, patient and cash-receipt data from an Oracle database through OleDb and
' hands it to callers as DataTables or status strings. Every method follows the same path: open a
' connection using the string from AppSettings, build SQL with positional ? placeholders, add
' parameters in the order those placeholders appear in the final text, load the reader into a
' DataTable, and dispose the command and connection in Finally. Several methods read the
' "CentralHospital" value from the current HttpContext session and add a hospital filter only when
' it equals "Y", so they need a live web request. A failure is logged through
' AppSettings.SaveTextToFile and reaches the caller as Nothing or a message string, not as an
' exception.
#Region " Imports "

Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web
Imports System.Web.Mail
Imports Cylaza.Sysatro.CAS.Core.CoreBusinessLayer

#End Region

'This class handles the interface with the database.

Partial Public Class InsuranceDAL


#Region "Get PreAuth Insurance Details List"

    ''' <summary>
    ''' Returns one row per member of the insurance card HicSlno, joined to its master row, hospital
    ''' description and relation; a non-empty hdnSlno narrows the result to that one member. hdnSlno
    ''' must not be Nothing, because its Length is read before any check. Returns Nothing on any
    ''' failure.
    ''' </summary>
    Public Function GetHospInsuranceDetailList(ByVal HicSlno As String, Optional ByVal hdnSlno As String = "") As DataTable

        Dim appSettings As New AppSettings
        Dim dtHospInsuranceDetails As DataTable
        Dim oleDbCommand As New OleDbCommand()
        Dim oleDbConnection As New OleDbConnection()
        Dim returnDataTable As DataTable
        Dim sSql As String = ""
        dtHospInsuranceDetails = New DataTable

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            ' Age, SAVE1 and DELETE1 are constants (0, 1 and 0), so every row carries those
            ' columns with the same starting values. The cancel flag is selected twice: once as
            ' the raw value defaulted to 'N', and once mapped to Active or Inactive.
            sSql = "SELECT HOSPINSURANCEMAST.HIC_SLNO,HOSPINSURANCEMAST.HIC_SLNO INS_SLNO,HOSPINSURANCEMAST.INC_INSUNIQUE,HID_DATE,INITCAP(MHC_DESC) MHC_DESC,INITCAP(HIC_BENEFICIARY) HIC_BENEFICIARY,HIC_POLICYNO,"
            sSql += " INITCAP(HIC_ADD1) HIC_ADD1,INITCAP(HIC_ADD2) HIC_ADD2,INITCAP(HIC_ADD3) HIC_ADD3,INITCAP(HIC_ADD4) HIC_ADD4,NVL(HIN_USEDAMT,0) HIN_USEDAMT,"
            sSql += " NVL(HIN_PREMIUM,0) HIN_PREMIUM,NVL(HIN_MAXLIMIT,0) HIN_MAXLIMIT,NVL(HOSPINSURANCEMAST.HIC_CANCEL,'N') HIC_CANCEL,HOSPINSURANCEMAST.MH_CODE,"
            sSql += " DECODE(NVL(HOSPINSURANCEMAST.HIC_CANCEL,'N'),'N','Active','Inactive') HIC_CANCEL,HDN_SLNO,PT_NO,"
            sSql += " INITCAP(HDC_MEMBERNAME) HDC_MEMBERNAME,NVL(HDC_DEPENDENT,'N') DEPENDENT,NVL(HDC_DEPENDENT,'N') HDC_DEPENDENT,HDC_GENDER GENDER,to_char(HDD_DOB,'DD/MM/YYYY' ) DOB,0 Age,"
            sSql += " HOSPINSURANCEDETL.RE_CODE,NVL(HDC_CANCEL,'N') HDC_CANCEL,DECODE(NVL(HOSPINSURANCEDETL.HDC_CANCEL,'N'),'N','Active','Inactive') STATUS,"
            sSql += " INITCAP(REC_DESC) RELATION,HDN_SLNO SLNO,1 SAVE1,0 DELETE1,HIC_REMARKS,HIC_MOBILE "
            sSql += " FROM HOSPINSURANCEMAST,HOSPINSURANCEDETL,MULTIHOSPITAL,RELATION "
            sSql += " WHERE HOSPINSURANCEMAST.HIC_SLNO=HOSPINSURANCEDETL.HIC_SLNO "
            sSql += " AND HOSPINSURANCEMAST.MH_CODE=MULTIHOSPITAL.MH_CODE "
            ' The (+) is Oracle's outer-join marker, so a member without a matching relation still
            ' appears with RELATION empty. The master, detail and hospital joins are inner joins,
            ' so a card with no detail rows returns no rows at all.
            sSql += " AND HOSPINSURANCEDETL.RE_CODE=RELATION.RE_CODE(+) "
            sSql += " AND HOSPINSURANCEMAST.HIC_SLNO=?  "
            ' A Nothing serial is replaced with an empty string so that AddWithValue always
            ' receives a string.
            oleDbCommand.Parameters.AddWithValue("HicSlno", If(HicSlno, ""))
            ' OleDb binds ? placeholders by position, not by name. The parameter is added in the
            ' same branch that appends its placeholder, which keeps the two lists in step.
            If (hdnSlno.Length > 0) Then
                sSql += " AND HOSPINSURANCEDETL.HDN_SLNO=?  "
                oleDbCommand.Parameters.AddWithValue("hdnSlno", hdnSlno)
            End If
            sSql += " ORDER BY HOSPINSURANCEDETL.HDN_SLNO ASC "

            oleDbCommand.CommandText = sSql

            ' The Using block closes the reader before Finally disposes the connection it reads
            ' from.
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtHospInsuranceDetails.Load(oleDbDataReader)
            End Using
            returnDataTable = dtHospInsuranceDetails
        Catch ex As Exception
            ' Building the message reads HttpContext.Current.Request, so this log line also
            ' depends on running inside a web request.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            returnDataTable = Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()

        End Try
        Return returnDataTable


    End Function

#End Region

#Region "CashReceipt"

    ''' <summary>
    ''' Searches PATIENT for a case-insensitive substring of the patient number or name and returns
    ''' at most 50 rows ordered by number. A blank or all-space sWord skips the filter and returns
    ''' the first 50 patients. A Nothing sWord makes Trim throw, and the Catch then returns Nothing.
    ''' </summary>
    Public Function GetPatient(ByVal sWord As String) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtPatient As New DataTable()
        Dim sSql As String = ""
        Dim CommandText As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            sSql = " SELECT PT_NO,PTC_PTNAME,PTC_EMAIL,PTC_LOPHONE,PTC_MOBILE,PTC_SEX,TO_CHAR(PTD_DOB,'dd/MM/yyyy') PTD_DOB,PTN_YEARAGE,PTN_DAYAGE,PTN_MONTHAGE,PTC_CIVILCARDNO FROM PATIENT "
            ' The always-true 1=1 lets the optional filter below begin with AND whether or not it
            ' is added.
            sSql += "  WHERE 1=1 "

            If sWord.Trim().Length > 0 Then
                ' The same term is bound twice because each ? is a separate positional parameter.
                ' For example, "ab" matches patient number "XAB12" and also a name containing "Ab"
                ' in any case.
                sSql += " AND ( UPPER(PT_NO) LIKE '%' || UPPER(?) || '%' OR UPPER(PTC_PTNAME) LIKE '%' || UPPER(?) || '%' ) "
                oleDbCommand.Parameters.AddWithValue("sWord1", sWord)
                oleDbCommand.Parameters.AddWithValue("sWord2", sWord)
            End If
            sSql += " ORDER BY PT_NO "
            ' The query is wrapped so that ROWNUM applies to rows that are already sorted. In
            ' Oracle, ROWNUM in the same query as ORDER BY would cut rows off before the sort.
            sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            oleDbCommand.CommandText = sSql
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dtPatient.Load(oleDbDataReader)
            End Using
            ' The connection is closed before returning; Finally still runs afterwards and
            ' disposes both objects.
            oleDbConnection.Close()
            Return dtPatient
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Works in two steps on one command. First it finds the request serial whose e-auth ID matches
    ''' FileID. Then it returns that request's detail rows (serial and pd_code). ExecuteScalar reads
    ''' only the first column of the first row returned.
    ''' </summary>
    Public Function GetInsproreqdetl(ByVal FileID As String) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtMedicationprofile As New DataTable()
        Dim CommandText As String = ""
        Dim sSql As String = ""
        Dim inc_slno As String = ""

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection

            CommandText = "select inc_slno from insprocreqmst where INC_EAUTHID=? "
            oleDbCommand.CommandText = CommandText
            oleDbCommand.Parameters.AddWithValue("FileID", If(FileID, ""))
            ' If no master row matches, ExecuteScalar returns Nothing, and the second query then
            ' runs with an empty-string parameter.
            inc_slno = oleDbCommand.ExecuteScalar

            CommandText = " select inc_slno,pd_code from insprocreqdetl where inc_slno=? "
            oleDbCommand.CommandText = CommandText
            ' The command is reused, so the FileID parameter must be cleared. Otherwise it would
            ' stay bound to the first ? of the detail query.
            oleDbCommand.Parameters.Clear()
            oleDbCommand.Parameters.AddWithValue("inc_slno", If(inc_slno, ""))
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtMedicationprofile.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            Return dtMedicationprofile
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function


#Region "PrintCashReceipt"

    ''' <summary>
    ''' Returns the header of one non-cancelled receipt. It holds the amounts for each payment mode,
    ''' the cashier and counter, the customer, patient details, refund details and bank names. The
    ''' hospital filter applies only in central-hospital mode; otherwise mhCode is ignored.
    ''' </summary>
    Public Function PrintCashReceipt(receiptno As String, mhCode As String) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtDenialCategory As New DataTable()
        Dim returnDataTable As DataTable
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            ' The session value is read once here and decides below whether a third positional
            ' parameter is added.
            Dim CentralHosp As Object = HttpContext.Current.Session("CentralHospital")
            sSql = sSql & "SELECT 'BILL' BILL_TYPE, "
            sSql = sSql & "NVL(recpcollectionmast.RCN_CASH,0) RCN_CASH, "
            sSql = sSql & " NVL(recpcollectionmast.RCN_CHK,0) RCN_CHK, "
            sSql = sSql & " NVL(recpcollectionmast.RCN_DD,0) RCN_DD, "
            sSql = sSql & " NVL(recpcollectionmast.rcn_neft,0) rcn_neft, "
            sSql = sSql & "  NVL(recpcollectionmast.RCN_CARD,0) RCN_CARD, "
            sSql = sSql & " users.USC_ALIAS, "
            sSql = sSql & " RECPCOLLECTIONMAST.RCC_SLNO, "
            sSql = sSql & "  TO_CHAR(RECPCOLLECTIONMAST.RCD_DATE,'dd/MM/yyyy') RCD_DATE , "
            sSql = sSql & " RECPCOLLECTIONMAST.RC_NO, "
            sSql = sSql & " RECPCOLLECTIONMAST.RCC_CHQDDNO, "
            sSql = sSql & " recpcollectionmast.rcc_cancel, "
            sSql = sSql & " customer.cuc_name , "
            ' This subquery's ? is the first placeholder in the final SQL text, so receiptno1 must
            ' be added before receiptno2. MAX reduces the receipt's non-cancelled detail remarks
            ' to one value per row.
            sSql = sSql & " (SELECT MAX(trim(initcap(recpcollectiondetl.rcc_remarks))) "
            sSql = sSql & " FROM recpcollectiondetl "
            sSql = sSql & " WHERE NVL(recpcollectiondetl.rcc_cancel,'N') = 'N' "
            sSql = sSql & " AND recpcollectiondetl.RCC_SLNO              = ?  "
            oleDbCommand.Parameters.AddWithValue("receiptno1", If(receiptno, ""))
            sSql = sSql & "  ) remarks, "
            ' The bank description is returned only for a bank whose BKC_STATUS is 'Y'; otherwise
            ' hosbank is empty.
            sSql = sSql & " (SELECT BKC_DESC "
            sSql = sSql & "  FROM BANKMAST "
            sSql = sSql & "  WHERE BKC_STATUS='Y' "
            sSql = sSql & " AND BKC_CODE    = recpcollectionmast.rcc_hosbkccode "
            sSql = sSql & "  ) hosbank, "
            sSql = sSql & " recpcollectionmast.rcc_accno, "
            sSql = sSql & "   TO_CHAR(recpcollectionmast.rcd_chqdddate,'dd/MM/yyyy') rcd_chqdddate, "
            sSql = sSql & "  recpcollectionmast.rcc_bank, "
            sSql = sSql & "  TO_CHAR(recpcollectionmast.rcd_neftdate,'dd/MM/yyyy') rcd_neftdate, "
            sSql = sSql & "  recpcollectionmast.rcc_neftrefno, "
            sSql = sSql & " recpcollectionmast.rcc_neftbank, "
            sSql = sSql & " recpcollectionmast.rcc_crname ,USERS.USC_NAME ,OPCOUNTER.CNC_DESC, "
            ' Dots are stripped from the salutation alias before ". " is appended, so the alias
            ' "Mr." and the name "A B" become "Mr. A B" after InitCap.
            sSql = sSql & "   RECPCOLLECTIONMAST.RCC_PTNO,InitCap(replace(SALUTATION.SAC_ALIAS,'.','') || '. ' || PATIENT.PTC_PTNAME) AS PtFullName,PATIENT.PTC_SEX,PATIENT.PTC_LOADD1,"
            sSql = sSql & " PTC_LOADD2,"
            sSql = sSql & " PTC_LOADD3,"
            ' Each age part appears only when it is non-zero. For example, 34 years, 0 months and
            ' 5 days give "34Y 5D ", with a trailing space.
            sSql = sSql & " PTC_LOADD4,PATIENT.PTC_MOBILE,   DECODE (NVL (PTN_YEARAGE, 0), 0, '', PTN_YEARAGE || 'Y ') "
            sSql = sSql & "  || DECODE (NVL (PTN_MONTHAGE, 0), 0, '', PTN_MONTHAGE || 'M ') "
            sSql = sSql & "   || DECODE (NVL (PTN_DAYAGE, 0), 0, '', PTN_DAYAGE || 'D ') "
            sSql = sSql & "    AS PtAge,NVL(RECPCOLLECTIONMAST.RCN_TDS,0) RCN_TDS , RFD_DATE,RFC_USER,NVL(RFN_CHK,0) RFN_CHK,"
            sSql = sSql & " NVL(RFN_CARD,0) RFN_CARD,NVL(RFN_CASH,0) RFN_CASH ,NVL(RFN_DD,0) RFN_DD ,"
            sSql = sSql & " RFC_ACCNO,RFC_BANK, RFC_CHQDDNO,RFC_CRNAME, RFD_CHQDDDATE ,refuser.usc_name refunduser ,nvl(RCC_PATIENTADVANCE,'N') patientadvance, "
            sSql = sSql & " RCF_REMARKS, "
            sSql = sSql & " (SELECT BKC_DESC "
            sSql = sSql & "  FROM BANKMAST "
            sSql = sSql & "  WHERE BKC_STATUS='Y' "
            sSql = sSql & " AND BKC_CODE    = recpcollectionmast.rfc_hosbkccode "
            sSql = sSql & "  ) refhosbank "
            sSql = sSql & " FROM users , "
            sSql = sSql & " RECPCOLLECTIONMAST, "
            ' The users table is joined twice: as users for the cashier (inner join) and as
            ' refuser for the refund user (outer join). This lets receipts without a refund still
            ' be returned.
            sSql = sSql & " customer,OPCOUNTER ,PATIENT,salutation,users refuser"
            sSql = sSql & " WHERE RECPCOLLECTIONMAST.us_code           = users.us_code "
            sSql = sSql & " AND customer.cu_code                       = RECPCOLLECTIONMAST.cu_code "
            ' Cancelled receipts are excluded, so asking for a cancelled receipt yields an empty
            ' table rather than Nothing.
            sSql = sSql & " AND NVL(recpcollectionmast.rcc_cancel,'N') = 'N' "
            sSql = sSql & " AND RECPCOLLECTIONMAST.RCC_SLNO            =? "
            oleDbCommand.Parameters.AddWithValue("receiptno2", If(receiptno, ""))
            sSql = sSql & "  AND RECPCOLLECTIONMAST.CN_CODE=OPCOUNTER.CN_CODE(+) "

            ' The comparison works on the Object from the session. When the mode is not "Y", no
            ' third placeholder is appended and mhCode is not bound.
            If (CentralHosp = "Y") Then
                sSql = sSql & "  AND RECPCOLLECTIONmast.MH_CODE                     = ? "
                oleDbCommand.Parameters.AddWithValue("mhCode", If(mhCode, ""))
            End If
            ' Patient and salutation are outer-joined, so a receipt whose RCC_PTNO matches no
            ' patient still returns its customer and payment data.
            sSql = sSql & "  AND RECPCOLLECTIONMAST.RCC_PTNO=PATIENT.PT_NO(+) "
            sSql = sSql & " AND  PATIENT.SA_CODE=SALUTATION.SA_CODE(+) "
            sSql = sSql & " and RECPCOLLECTIONMAST.RFC_USER=refuser.us_code(+)"
            sSql = sSql & " order by RECPCOLLECTIONmast.RC_NO "

            oleDbCommand.CommandText = sSql
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dtDenialCategory.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            returnDataTable = dtDenialCategory
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            returnDataTable = Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
        Return returnDataTable
    End Function
#End Region

#Region "CheckForPosting"

    ''' <summary>
    ''' Decides whether receipt rccSlno may still be cancelled. It returns a refusal message when
    ''' the latest CBP posting date read is on or after the receipt's date, and the string "Safe"
    ''' otherwise. Any failure returns a third message. Callers must compare the returned text,
    ''' because no exception is raised.
    ''' </summary>
    Public Function CheckForPosting(rccSlno As String) As String
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim clsFun As New ClassDbFunctions
        Dim podDate As Date
        Dim sSql As String = ""
        Dim dtPosting As New DataTable()
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            Dim CentralHosp As Object = HttpContext.Current.Session("CentralHospital")

            ' Trunc drops the time of day, so the check compares whole days. A receipt taken at
            ' 10:30 on the same day as the posting date counts as already posted.
            sSql = "Select Trunc(Rcd_Date) Rcd_Date From Recpcollectionmast Where Rcc_Slno = ? "
            oleDbCommand.CommandText = sSql
            oleDbCommand.Parameters.AddWithValue("rccSlno", If(rccSlno, ""))
            ' When no receipt matches, the table stays empty, and the Rows(0) read below throws
            ' into the Catch.
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader()
                dtPosting.Load(oleDbDataReader)
            End Using

            ' The command is reused, so the receipt parameter is cleared before the posting query
            ' binds its own.
            oleDbCommand.Parameters.Clear()
            sSql = "SELECT POD_DATE "
            sSql = sSql & "FROM post "
            sSql = sSql & "WHERE POC_FLAG = 'CBP' "
            If (CentralHosp = "Y") Then
                sSql = sSql & "AND MH_CODE = ? "
                ' In central mode, the posting row is chosen by the HoCode value in the session,
                ' not by any hospital column of the receipt.
                oleDbCommand.Parameters.AddWithValue("HoCode", If(CStr(HttpContext.Current.Session("HoCode")), ""))
            End If
            oleDbCommand.CommandText = sSql
            ' ExecuteScalar returns the first column of the first matching post row, and CDate
            ' converts it for the comparison.
            podDate = CDate(oleDbCommand.ExecuteScalar)

            ' For example, a posting date of the 15th and a receipt dated the 15th or earlier give
            ' the refusal; a receipt dated the 16th gives the success string.
            If (podDate >= dtPosting.Rows(0).Item("Rcd_Date")) Then
                Return "Cannot cancel this Receipt. FA posting had done"
            Else
                Return "Safe"
            End If

        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return "Error while checking FA Posting"
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
    End Function

#End Region

#Region "GetDenialCategory"

    ''' <summary>
    ''' Returns the distinct first four characters of every denial code as the column category. For
    ''' example, codes "ABCD-01" and "ABCD-02" produce a single "ABCD". No return type is declared,
    ''' so callers receive the DataTable as Object.
    ''' </summary>
    Public Function GetDenialCategory()
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtDenialCategory As New DataTable()
        Dim returnDataTable As DataTable
        Dim ds As New DataSet()

        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            Dim CommandText As String = "select distinct substr(DENIAL_CODE,1,4) category from eclaimdenialcode"
            oleDbCommand.CommandText = CommandText
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dtDenialCategory.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            returnDataTable = dtDenialCategory
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
        Return returnDataTable
    End Function

#End Region

#Region "GetMultihospital"

    ''' <summary>
    ''' Lists clinics for a selector. In central mode it reads multihospital; otherwise it reads
    ''' hospital. Both queries alias their columns to clinicname and mhcode, so callers can bind the
    ''' same two names either way.
    ''' </summary>
    Public Function GetMultiHospital()
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtMultiHospital As New DataTable()
        Dim returnDataTable As DataTable
        Dim ds As New DataSet()
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            Dim Commandtext As String
            Dim CentralHosp As Object = HttpContext.Current.Session("CentralHospital")
            If (CentralHosp = "Y") Then
                Commandtext = "select initcap(MHC_DESC)clinicname, mh_code mhcode from multihospital"
            Else
                Commandtext = "select initcap(hoc_name)clinicname, ho_code mhcode from hospital"
            End If
            oleDbCommand.CommandText = Commandtext
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dtMultiHospital.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            returnDataTable = dtMultiHospital
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
        Return returnDataTable
    End Function

#End Region

#Region "PrintCashReceiptDetail"

    ''' <summary>
    ''' Returns the non-cancelled line items of receipt receiptno. Unlike the header query, it
    ''' always filters by mhCode, whatever the central-hospital setting.
    ''' </summary>
    Public Function PrintCashReceiptDetail(receiptno As String, mhCode As String) As DataTable
        Dim appSettings As New AppSettings
        Dim oleDbConnection As New OleDbConnection()
        Dim oleDbCommand As New OleDbCommand()
        Dim dtDenialCategory As New DataTable()
        Dim returnDataTable As DataTable
        Dim ds As New DataSet()
        Dim sSql As String = ""
        Try
            oleDbConnection.ConnectionString = appSettings.GetConnectionString()
            oleDbConnection.Open()
            oleDbCommand.Connection = oleDbConnection
            Dim CentralHosp As Object = HttpContext.Current.Session("CentralHospital")

            ' DECODE maps four module codes to readable names. Any other code has no default
            ' branch, so BILLDESC comes back empty for it.
            sSql = "SELECT DECODE(MODULES,'BIL','Billing','PBL','Pharmacy','IPC','IP Bill','OPR','OP Bill') BILLDESC,RCN_AMOUNT,BILLNO, "
            ' Discount and TDS default to 0 when empty, so callers can total them without null
            ' checks.
            sSql += "bILlDATE,nvl(RDN_DISCOUNT,0) RDN_DISCOUNT,nvl(RSN_TDS,0) RSN_TDS,  "
            sSql += "Recpcollectiondetl.Pt_No,Recpcollectiondetl.Ptc_Ptname "
            sSql = sSql + " FROM RECPCOLLECTIONDETL WHERE RCC_SLNO=?"
            ' The parameters are added in the same order as the two placeholders: receipt first,
            ' then hospital code.
            oleDbCommand.Parameters.AddWithValue("receiptno", If(receiptno, ""))
            sSql = sSql + " AND NVL(RCC_CANCEL,'N')='N' AND MH_CODE=?"
            oleDbCommand.Parameters.AddWithValue("mhCode", If(mhCode, ""))

            oleDbCommand.CommandText = sSql
            Using oleDbDataReader As OleDbDataReader = oleDbCommand.ExecuteReader
                dtDenialCategory.Load(oleDbDataReader)
            End Using
            oleDbConnection.Close()
            returnDataTable = dtDenialCategory
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            oleDbCommand.Dispose()
            oleDbConnection.Dispose()
        End Try
        Return returnDataTable
    End Function

#End Region

End Class
