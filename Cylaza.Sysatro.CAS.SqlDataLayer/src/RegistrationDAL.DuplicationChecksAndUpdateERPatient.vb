' Reads and writes patient registration data in an Oracle database through OLE DB, building each
' SQL statement as text and escaping caller values with EscapeSqlLiteral, except the
' duplicate-search filters, which are appended as given. Each method opens its own connection from
' AppSettings, runs its statements and disposes the command and connection in a Finally block. The
' read methods return DataTables for insurance visit limits, outpatient payment types, a receipt's
' per-mode amounts, and patient or passport duplicate searches. UpdateERPatient writes an edit
' log, the patient row, an optional bill row and the foreign passport form inside one transaction.
' Failures are logged through SaveTextToFile; most read methods then rethrow, while
' GetPaymentModewiseAmount returns Nothing and UpdateERPatient returns False.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core

Partial Public Class RegistrationDAL

    ''' <summary>
    ''' Turns any value into text that can sit between single quotes in the built SQL by doubling
    ''' each quote, so it's becomes it''s; a Nothing value gives an empty string instead of failing
    ''' at Replace.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As Object) As String
        Dim text As String = CStr(value)
        If text Is Nothing Then Return ""
        Return text.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns, for each department row in PATINSURANCEDEPT matching the patient and insurance
    ''' serial, how many visits remain as cnt, with a null limit or count read as 0; a limit of 10
    ''' with 7 used gives cnt 3, and a negative cnt means the count has passed the limit. An empty
    ''' sDpCode drops the department condition, so every department row for that patient and
    ''' insurance comes back.
    ''' </summary>
    Public Function CheckDeptwiseInsMaxLimitVisit(ByVal sPatientID As String, ByVal sInsSlno As String, ByVal sDpCode As String) As DataTable
        Dim objDatabase As New AppSettings
        Dim dtOLs As New DataTable
        Dim cmdOLs As New OleDbCommand
        Dim cnOLs As New OleDbConnection
        Dim sSql As String = ""
        Try
            cnOLs.ConnectionString = objDatabase.GetConnectionString
            Call cnOLs.Open()
            With cmdOLs
                .Connection = cnOLs
                sSql = ("select nvl(DPN_VISTLIMIT,0)-nvl(DPN_VISITCOUNT,0) cnt,DP_CODE from PATINSURANCEDEPT where " _
                            + ("pt_no='" + (EscapeSqlLiteral(sPatientID) + "' ")))
                If (sDpCode <> "") Then
                    sSql = (sSql + (" and dp_code='" _
                                    + (EscapeSqlLiteral(sDpCode) + "' ")))
                End If
                sSql = (sSql + (" and ins_slno='" _
                                + (EscapeSqlLiteral(sInsSlno) + "'")))
                .CommandText = sSql
                Using objdata As OleDbDataReader = .ExecuteReader()
                    dtOLs.Load(objdata)
                End Using
            End With
            Return dtOLs
        Catch ex As Exception
            ' Logs the class, method, message and the current web request's raw URL, so this path
            ' expects to run within a web request; the error is then wrapped so the caller sees a
            ' failure instead of an empty table.
            Call objDatabase.SaveTextToFile(("Method : " + (((Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : ") _
                            + (Reflection.MethodBase.GetCurrentMethod().Name + (" , Exception: " + (ex.Message + (" Exception Path : " _
                            + (Web.HttpContext.Current.Request.RawUrl + (" - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            ' Runs on both return and throw, so the command and connection are released on every
            ' path.
            cmdOLs.Dispose()
            cnOLs.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the outpatient payment type, as column Paytype, of the patient's insurance record
    ''' with this serial; an unmatched pair yields an empty table, not an error.
    ''' </summary>
    Public Function GetInsurancePaymentType(ByVal sPatientID As String, ByVal sInsSlno As String) As DataTable
        Dim objDatabase As New AppSettings
        Dim dtOLs As New DataTable
        Dim cmdOLs As New OleDbCommand
        Dim cnOLs As New OleDbConnection
        Dim sSql As String = ""
        Try
            cnOLs.ConnectionString = objDatabase.GetConnectionString
            Call cnOLs.Open()
            With cmdOLs
                .Connection = cnOLs
                sSql = ((("Select PTC_OP_PAYTYPE Paytype From Patinsurance Where Ins_Slno = '" _
                            + (EscapeSqlLiteral(sInsSlno) + "' and pt_no='")) + (EscapeSqlLiteral(sPatientID) + "' ")))
                .CommandText = sSql
                Using objdata As OleDbDataReader = .ExecuteReader()
                    dtOLs.Load(objdata)
                End Using
            End With
            Return dtOLs
        Catch ex As Exception
            Call objDatabase.SaveTextToFile(("Method : " + (((Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : ") _
                            + (Reflection.MethodBase.GetCurrentMethod().Name + (" , Exception: " + (ex.Message + (" Exception Path : " _
                            + (Web.HttpContext.Current.Request.RawUrl + (" - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name))))))))), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmdOLs.Dispose()
            cnOLs.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Splits one receipt's net amount by payment mode. The single Rpn_Cheque value is reported as
    ''' cheque when the bank transaction type is 'D' and as Bank when it is 'B', so a 500 cheque of
    ''' type 'B' gives cheque 0 and Bank 500; credit is shown only when RPC_CACR is 'R'.
    ''' </summary>
    Public Function GetPaymentModewiseAmount(ByVal rpcSlno As String) As DataTable
        Dim objDatabase As New AppSettings
        Dim cmdOLs As New OleDbCommand
        Dim cnOLs As New OleDbConnection
        Dim dtOLs As New DataTable
        Dim sSql As String = ""
        Try
            cnOLs.ConnectionString = objDatabase.GetConnectionString
            Call cnOLs.Open()
            cmdOLs.Connection = cnOLs

            sSql = "SELECT nvl(RPN_CASH,0) cash, "
            sSql += " nvl(RPN_CARD,0) card," & vbTab & "Decode(Receiptmast.Rpc_Banktranstype,'D',Nvl(Receiptmast.Rpn_Cheque,0),0) cheque, "
            sSql += " DECODE(RECEIPTMAST.RPC_CACR,'R',RPN_CREDIT,0) credit, "
            sSql += " Decode(Receiptmast.Rpc_Banktranstype,'B',Nvl(Receiptmast.Rpn_Cheque,0),0) As Bank,Nvl(RPN_ROUND,0) RoundOff, "
            ' BPC_PAYTYPES falls back to the swipe machine description when the receipt has no
            ' bank payment type.
            sSql += " (nvl(RPN_NETAMT,0)) AMOUNT,RECEIPTMAST.BP_CODE,RECEIPTMAST.BKC_CODE ,BKC_DESC,nvl(BPC_PAYTYPES,SWC_DESC) BPC_PAYTYPES "
            sSql += " FROM RECEIPTMAST, USERS, Bankpaymenttypes, bankmast, SWIPEMACHINES "
            sSql += " WHERE RECEIPTMAST.US_CODE = USERS.US_CODE "
            ' The (+) outer joins keep receipts that have no bank payment type, bank or swipe
            ' machine, but the plain join to USERS drops a receipt whose user code has no match.
            sSql += " AND RECEIPTMAST.bp_code = Bankpaymenttypes.bp_code(+) "
            sSql += " AND RECEIPTMAST.BKC_CODE = bankmast.BKC_CODE(+) AND RECEIPTMAST.SW_CODE = SWIPEMACHINES.SW_CODE(+) "
            ' A null cancel flag counts as not cancelled; cancelled receipts and those with zero
            ' net amount give no row, so callers may get an empty table.
            sSql += " AND (nvl(RECEIPTMAST.RPC_CANCEL,'N') = 'N')AND RECEIPTMAST.RPC_SLNO='" + EscapeSqlLiteral(rpcSlno) + "'"
            sSql += " and nvl(RPN_NETAMT,0) <> 0 "


            cmdOLs.CommandText = sSql
            Using ObjDec As OleDbDataReader = cmdOLs.ExecuteReader
                dtOLs.Load(ObjDec)
            End Using
            cnOLs.Close()
            Return dtOLs
        Catch ex As Exception
            objDatabase.SaveTextToFile("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " _
            + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " _
             + System.Web.HttpContext.Current.Request.RawUrl + " - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Unlike the other readers, the failure is swallowed after logging and Nothing is
            ' returned, so callers must check for Nothing before using the table.
            Return Nothing
        Finally
            cmdOLs.Dispose()
            cnOLs.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists patients with salutation, formatted dates, a joined address and a compact age,
    ''' narrowed by sfilter and sorted by patient number. Patients whose SA_CODE has no SALUTATION
    ''' row are left out by the inner join.
    ''' </summary>
    Public Function GetPatientDuplication(Optional ByVal sfilter As String = "") As DataTable
        Dim objDataBase As New AppSettings
        Dim dtOLs As New DataTable
        Dim cmdOLs As New OleDbCommand
        Dim cnOLs As New OleDbConnection
        Dim sSql As String = ""
        Dim dBaseFunctions As New ClassDbFunctions
        Try
            cnOLs.ConnectionString = objDataBase.GetConnectionString()
            cnOLs.Open()
            cmdOLs.Connection = cnOLs

            sSql = " SELECT  PATIENT.PT_NO ,       "
            ' hh with AM gives a 12-hour time, so the meridiem marker is what tells morning from
            ' evening.
            sSql += "     TO_CHAR (PATIENT.PTD_DATE, 'dd/mm/yyyy hh:mi:ss AM') PTD_DATE,      "
            sSql += "      PATIENT.PTC_PTNAME ,       "
            sSql += "     PATIENT.PTC_SEX ,           "
            sSql += " PATIENT.PTC_LOADD1 ,      "
            sSql += "      PATIENT.PTC_LOADD2 ,       "
            sSql += "     PATIENT.PTC_LOADD3 ,         "
            sSql += "   PATIENT.PTC_LOADD4 ,         "
            sSql += "   PATIENT.PTC_LOPIN ,          "
            sSql += "  PATIENT.PTC_LOPHONE ,    "
            sSql += "        SALUTATION.SAC_ALIAS ,    "
            sSql += "        PATIENT.SA_CODE ,PTC_CIVILCARDNO,     "
            ' Each address part is followed by a comma only when it is non-null, so parts A, null,
            ' C, D give 'A, C, D'.
            sSql += "       PATIENT.PTC_LOADD1 || decode(PATIENT.PTC_LOADD1,null,'',', ') || PATIENT.PTC_LOADD2 ||decode(PATIENT.PTC_LOADD2,null,'',', ')|| PATIENT.PTC_LOADD3 ||decode(PATIENT.PTC_LOADD3,null,'',', ')|| PATIENT.PTC_LOADD4 PtAddress "
            sSql += "       , TO_CHAR(PATIENT.PTD_DOB,'dd/mm/yyyy') PTD_DOB , "
            ' Zero or null age parts are dropped: 5 years, 0 months and 3 days give '5Y 3D ' with
            ' a trailing space.
            sSql += "          DECODE (NVL (PATIENT.PTN_YEARAGE, 0), 0, '', PATIENT.PTN_YEARAGE || 'Y ') "
            sSql += "       || DECODE (NVL (PATIENT.PTN_MONTHAGE, 0), 0, '',PATIENT.PTN_MONTHAGE || 'M ') "
            sSql += "       || DECODE (NVL (PATIENT.PTN_DAYAGE, 0), 0, '', PATIENT.PTN_DAYAGE || 'D ') "
            sSql += "          AS PtAge, "
            sSql += "  PATIENT.PTC_MOBILE "
            sSql += "        FROM PATIENT ,      "
            sSql += "      SALUTATION      "
            sSql += "        WHERE ( SALUTATION.SA_CODE = PATIENT.SA_CODE )    "
            ' The filter is appended verbatim after the join condition and before ORDER BY, so it
            ' must start with a connector such as AND and must not carry its own ORDER BY.
            If sfilter.Trim.Length > 0 Then
                sSql += sfilter
            End If
            sSql += "        ORDER BY PATIENT.PT_NO          ASC   "
            cmdOLs.CommandText = sSql.ToString()
            Using objdata As OleDbDataReader = cmdOLs.ExecuteReader
                dtOLs.Load(objdata)
            End Using
            cnOLs.Close()
            Return dtOLs
        Catch ex As Exception
            Call objDataBase.SaveTextToFile(("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                      + (ex.Message + (" Exception Path : " _
                      + (Web.HttpContext.Current.Request.RawUrl + (" - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name))))), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmdOLs.Dispose()
            cnOLs.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns patient numbers that have a CFORM passport row, narrowed by sfilter; with an empty
    ''' filter every such patient is returned, in no set order.
    ''' </summary>
    Public Function GetPatientPassportNumDuplication(Optional ByVal sfilter As String = "") As DataTable
        Dim objDataBase As New AppSettings
        Dim dtOLs As New DataTable
        Dim cmdOLs As New OleDbCommand
        Dim cnOLs As New OleDbConnection
        Dim sSql As String = ""
        Dim dBaseFunctions As New ClassDbFunctions
        Try
            cnOLs.ConnectionString = objDataBase.GetConnectionString
            cnOLs.Open()
            cmdOLs.Connection = cnOLs

            sSql = " SELECT p.pt_no FROM CFORM C,PATIENT P WHERE C.PT_NO = P.PT_NO "
            ' Same rule as the patient search: the filter text follows the join condition
            ' directly, so it must begin with AND.
            If sfilter.Trim.Length > 0 Then
                sSql += sfilter
            End If
            cmdOLs.CommandText = sSql.ToString()
            Using objdata As OleDbDataReader = cmdOLs.ExecuteReader
                dtOLs.Load(objdata)
            End Using
            cnOLs.Close()
            Return dtOLs
        Catch ex As Exception
            Call objDataBase.SaveTextToFile(("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " _
                      + (ex.Message + (" Exception Path : " _
                      + (Web.HttpContext.Current.Request.RawUrl + (" - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name))))), ex, "", "")
            Throw New Exception("Failed ", ex)
        Finally
            cmdOLs.Dispose()
            cnOLs.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves an edit to a registered patient in one transaction: edit log master and details, the
    ''' PATIENT row, the bill row when bmcslno is given, and the CFORM passport row for foreigners.
    ''' Returns an empty string on commit and False after rollback, so callers must tell the two
    ''' apart by value and type.
    ''' </summary>
    Public Function UpdateERPatient(ByVal _patientDto As PatientDto, ByVal _patienteditDto As patienteditlog, Optional ByVal bmcslno As String = "") As Object

        Dim sresult As String = ""
        Dim ds As New DataSet
        Dim dBFunctions As New ClassDbFunctions
        Dim objDatabase As New AppSettings
        Dim cn As New OleDbConnection
        Dim cm As New OleDbCommand
        Dim tran As OleDbTransaction
        Dim sSql As String = ""
        ' Connection and transaction are opened before the Try, so a failure here propagates to
        ' the caller instead of returning False.
        cn.ConnectionString = objDatabase.GetConnectionString
        cn.Open()
        cm.Connection = cn
        tran = cn.BeginTransaction
        cm.Transaction = tran
        Dim spcType As String = ""
        Try
            ' The exclusive lock is held until commit or rollback, so two concurrent edits cannot
            ' read the same maximum and reuse an EDN_SLNO.
            cm.CommandText = " LOCK TABLE EDITLOGMAST IN EXCLUSIVE MODE "
            cm.ExecuteNonQuery()
            sSql = " Select nvl(Max ( EDN_SLNO ),'0') From EDITLOGMAST   "
            cm.CommandText = sSql
            ' The next serial is the current maximum plus one, e.g. 41 gives 42 and an empty table
            ' gives 1; the master and every detail row share it.
            Dim slnoEditmast As String = cm.ExecuteScalar + 1
            ' A master row is written only when there are changed columns; with an empty list the
            ' detail loop also does nothing, so no log entry is made.
            If _patienteditDto.pateditdetlist.Count > 0 Then


                sSql = " INSERT INTO ""EDITLOGMAST"" (""EDN_SLNO"", "
                sSql += "                           ""EDC_PARENTKEY"", "
                sSql += "                           ""EDC_PARENTTABLE"", "
                sSql += "                           ""EDC_USER"", "
                sSql += "                           ""EDD_DATE"", "
                sSql += "                           ""EDC_REMARK"") "
                sSql += "     VALUES ('" & slnoEditmast & "', "
                sSql += "             '" & EscapeSqlLiteral(_patientDto.PtNo) & "', "
                sSql += "             'PATIENT', "
                sSql += "             '" & EscapeSqlLiteral(_patientDto.UserCode) & "', "
                ' Edit time comes from the application server clock, formatted in 24-hour form to
                ' match the hh24 mask.
                sSql += "             TO_DATE('" & dBFunctions.GetDateString(Date.Now(), "dd/MM/yyyy HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                sSql += "             NULL) "

                cm.CommandText = sSql
                cm.ExecuteScalar()
            End If

            For Each patiendetEditmast As patienteditdetllog In _patienteditDto.pateditdetlist
                sSql = " INSERT INTO ""EDITLOGDETL"" (""EDN_SLNO"", "
                sSql += "                           ""EDC_COLUMN"", "
                sSql += "                           ""EDC_VALUEOLD"", "
                sSql += "                           ""EDC_VALUENEW"", "
                sSql += "                           ""EDC_COLUMNDESC"") "
                sSql += "     VALUES ('" & slnoEditmast & "', "
                sSql += "             '" & EscapeSqlLiteral(patiendetEditmast.EDC_COLUMN) & "', "
                sSql += "             '" & EscapeSqlLiteral(patiendetEditmast.EDC_VALUEOLD) & "', "
                sSql += "             '" & EscapeSqlLiteral(patiendetEditmast.EDC_VALUENEW) & "', "
                sSql += "             '" & EscapeSqlLiteral(patiendetEditmast.EDC_COLUMNDESC) & "') "

                cm.CommandText = sSql
                cm.ExecuteScalar()
            Next

            ' ExecuteScalar keeps only the first column of the first row, the default patient type
            ' from OPPARAM with null read as 'C'; it replaces whatever Ptc_Type the caller set,
            ' and the caller's DTO is changed too.
            sSql = " SELECT NVL(PTC_TYPE,'C') PTC_TYPE, OPC_PTCODE  FROM OPPARAM, PATTYPE "
            sSql += " WHERE OPPARAM.OPC_PTCODE = PATTYPE.PT_CODE "
            cm.CommandText = sSql
            spcType = cm.ExecuteScalar
            _patientDto.Ptc_Type = spcType
            sSql = "UPDATE PATIENT SET "
            ' Names are trimmed and stored in upper case; the same full name is reused for
            ' BILLMAST below so bill and patient agree.
            sSql += " PTC_PTNAME='" + EscapeSqlLiteral(Trim(_patientDto.PtFullName).ToUpper) + "',"
            sSql += " FIRSTNAME='" + EscapeSqlLiteral(Trim(_patientDto.PtFirstName).ToUpper) + "', "
            sSql += " MIDDLENAME='" + EscapeSqlLiteral(Trim(_patientDto.PtMiddleName).ToUpper) + "', "
            sSql += " LASTNAME='" + EscapeSqlLiteral(Trim(_patientDto.PtLastName).ToUpper) + "', "
            sSql += " SA_CODE='" & EscapeSqlLiteral(_patientDto.SalutationCode) & "', "

            sSql += " PTC_TYPE='" & EscapeSqlLiteral(_patientDto.Ptc_Type) & "', "
            sSql += " ptc_sex='" & EscapeSqlLiteral(_patientDto.PtGender) & "', "
            ' Date of birth is formatted as dd/MM/yyyy to match the TO_DATE mask, so any time of
            ' day is dropped.
            sSql += " PTD_DOB= TO_DATE('" & New ClassDbFunctions().GetDateString(_patientDto.PtDOB, "dd/MM/yyyy") & "', 'dd/mm/yyyy'), "
            sSql += " PTN_DAYAGE='" + EscapeSqlLiteral(_patientDto.DayAge) + "', "
            sSql += " PTN_MONTHAGE='" + EscapeSqlLiteral(_patientDto.MonthAge) + "', "
            sSql += " PTN_YEARAGE='" + EscapeSqlLiteral(_patientDto.YearAge) + "', "

            sSql += " ptc_loadd3='" & EscapeSqlLiteral(_patientDto.PrAdd1) & "', "
            sSql += " ptc_mobile='" & EscapeSqlLiteral(_patientDto.PtMobile) & "', "
            sSql += " ptc_email='" & EscapeSqlLiteral(_patientDto.PtEmail) & "', "
            sSql += " NC_CODE='" & EscapeSqlLiteral(_patientDto.PtNationalityCode) & "', "
            sSql += " ptc_nationality='" + EscapeSqlLiteral(_patientDto.PtNationality) + "', "
            sSql += " PTC_LOADD2='" & EscapeSqlLiteral(_patientDto.PtAddress2) & "', "

            sSql += " PTC_DTCODE='" & EscapeSqlLiteral(_patientDto.DistEmiratesCode) & "', "
            sSql += " ms_code='" & EscapeSqlLiteral(_patientDto.MartalStatus) & "', "
            sSql += " rl_code='" & EscapeSqlLiteral(_patientDto.PtReligionCode) & "', "
            sSql += " PTC_CNCODE='" & EscapeSqlLiteral(_patientDto.ptc_cncode) & "', "
            sSql += " LG_CODE='" & EscapeSqlLiteral(_patientDto.PtLanguage) & "', "
            sSql += " PTC_CIVILCARDNO='" & EscapeSqlLiteral(_patientDto.PtCivilCardNo) & "', "
            sSql += " pt_code='" & EscapeSqlLiteral(_patientDto.PatientType) & "', "
            sSql += " PTC_REFCLINICPTNO  = '" & EscapeSqlLiteral(Trim(_patientDto.RefClinicMRNNo)) & "', "
            sSql += "  PTC_FOREIGNER = '" & EscapeSqlLiteral(Trim(_patientDto.Foreigner)) & "' "

            sSql += " WHERE PT_NO='" & EscapeSqlLiteral(_patientDto.PtNo) & "' "
            cm.CommandText = sSql
            cm.ExecuteNonQuery()

            ' The bill update matches both the bill serial and the patient number, so a serial
            ' belonging to another patient changes nothing.
            If bmcslno.Trim <> "" Then
                sSql = "UPDATE BILLMAST SET "
                sSql += " PTC_NAME='" + EscapeSqlLiteral(Trim(_patientDto.PtFullName).ToUpper) + "',"
                sSql += " SA_CODE='" & EscapeSqlLiteral(_patientDto.SalutationCode) & "', "
                sSql += " PTC_SEX='" & EscapeSqlLiteral(_patientDto.PtGender) & "', "
                sSql += " PTN_DAYAGE='" & EscapeSqlLiteral(_patientDto.DayAge) & "', "
                sSql += " PTN_MONTHAGE='" & EscapeSqlLiteral(_patientDto.MonthAge) & "', "
                sSql += " PTN_YEARAGE='" & EscapeSqlLiteral(_patientDto.YearAge) & "', "
                sSql += " BMC_NATIONALITY='" + EscapeSqlLiteral(_patientDto.PtNationality) + "', "
                sSql += " bmc_email='" + EscapeSqlLiteral(_patientDto.PtEmail) + "' "
                sSql += " WHERE BMC_SLNO='" & EscapeSqlLiteral(bmcslno.Trim) & "' and PT_NO='" & EscapeSqlLiteral(_patientDto.PtNo) & "'  "
                cm.CommandText = sSql
                cm.ExecuteNonQuery()
            End If

            ' Passport details are written only for foreigners with a non-blank passport number;
            ' otherwise any existing CFORM row is left as it is.
            If (_patientDto.Foreigner = "Y") And (Trim(_patientDto.PassportNo) <> "") Then
                sSql = "Select PT_NO FROM CFORM WHERE PT_NO='" & EscapeSqlLiteral(_patientDto.PtNo) & "'"
                cm.CommandText = sSql
                Dim sres As Object = cm.ExecuteScalar()
                ' When no CFORM row exists ExecuteScalar gives Nothing, which VB compares as equal
                ' to an empty string, so the Else branch inserts a new row; otherwise the existing
                ' row is updated.
                If sres <> "" Then
                    sSql = "UPDATE CFORM "
                    sSql += " SET CFC_NATIONALTY = '" & EscapeSqlLiteral(Trim(_patientDto.FNationality)) & "', CFC_PASSPORTNO = '" & EscapeSqlLiteral(Trim(_patientDto.PassportNo)) & "',"
                    sSql += "CFC_ISSUEPLACE = '" & EscapeSqlLiteral(Trim(_patientDto.IssuePlace)) & "',"
                    ' Invariant culture keeps the dd/MM/yyyy text independent of server regional
                    ' settings, matching the dd/mm/yyyy mask.
                    sSql += " CFD_ISSUEDDATE = TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                    sSql += " CFD_PASSPORTEXPIRY = TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                    sSql += " CFD_DOCDATE = TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                    sSql += " CFD_DOCEXPIRY = TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'),"
                    sSql += " CFC_DOCISSUE = '" & EscapeSqlLiteral(Trim(_patientDto.IssuesDetails)) & "',CFC_REMARKS = '" & EscapeSqlLiteral(Trim(_patientDto.PassRemarks)) & "', CFC_DOCNO ='" & EscapeSqlLiteral(Trim(_patientDto.DocNo)) & "', "
                    sSql += " CFD_EDDATE= SYSDATE "
                    sSql += " WHERE PT_NO = '" & EscapeSqlLiteral(_patientDto.PtNo) & "'"
                Else
                    sSql = "INSERT INTO CFORM"
                    sSql += "(PT_NO,CFC_NATIONALTY, CFC_PASSPORTNO, CFC_ISSUEPLACE,CFD_ISSUEDDATE,"
                    sSql += "CFD_PASSPORTEXPIRY,CFC_DOCNO,CFC_DOCISSUE,CFD_DOCDATE,"
                    sSql += " CFD_DOCEXPIRY, CFC_REMARKS, CFD_EDDATE)"
                    sSql += " VALUES ('" & EscapeSqlLiteral(Trim(_patientDto.PtNo)) & "','" & EscapeSqlLiteral(Trim(_patientDto.FNationality)) & "','" & EscapeSqlLiteral(Trim(_patientDto.PassportNo)) & "','" & EscapeSqlLiteral(Trim(_patientDto.IssuePlace)) & "',"
                    sSql += " TO_DATE('" & _patientDto.PassIssueDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "', 'dd/mm/yyyy'),"
                    sSql += " TO_DATE('" & _patientDto.PassExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , '" & EscapeSqlLiteral(Trim(_patientDto.DocNo)) & "', '" & EscapeSqlLiteral(_patientDto.IssuesDetails) & "',"
                    sSql += " TO_DATE('" & _patientDto.DocIssuedDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy'), "
                    sSql += " TO_DATE('" & _patientDto.DocExpiryDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy') ,"
                    sSql += "'" & EscapeSqlLiteral(Trim(_patientDto.PassRemarks)) & "',SYSDATE)"
                End If
                cm.CommandText = sSql
                cm.ExecuteNonQuery()
            End If

            ' Commit makes the log, patient, bill and passport changes visible together and
            ' releases the table lock.
            tran.Commit()
            cn.Close()
            Return sresult
        Catch ex As Exception
            ' Rollback undoes every statement above, including the edit log rows, before the error
            ' is logged and False returned.
            tran.Rollback()
            Call objDatabase.SaveTextToFile(("Method : " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + (ex.Message + (" Exception Path : " _
                + (Web.HttpContext.Current.Request.RawUrl + (" - " + Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name))))), ex, "", "")
            Return False
        Finally
            cm.Dispose()
            cn.Dispose()
        End Try
    End Function


End Class
