' Reads and writes rows of the OPPETTYCASH and PHPETTYCASH tables, generates their numbers through
' database functions, and reports whether a PCC_SLNO falls inside a recorded closing range. Every
' public method opens its own OleDbConnection from AppSettings.GetConnectionString, runs
' concatenated SQL text in Oracle syntax, and disposes the command and connection in Finally, so
' calls share no connection or state. Text values pass through SqlText before being placed in
' quoted literals, while the sql arguments of the list and search methods are spliced in as raw
' conditions. Several queries read HoCode or PHCode from the ASP.NET session.
Imports System.Data.OleDb
Imports System.Web
Imports System.Globalization
Imports Cylaza.Sysatro.CAS.Core

Public Class OPPettyCashDAL

    ''' <summary>
    ''' Turns a value into text for a single-quoted SQL literal: Nothing and DBNull become an empty
    ''' string, and each apostrophe is doubled, so O'Neil becomes O''Neil and the literal still ends
    ''' where the surrounding quotes expect. It adds no quotes itself; every caller writes the
    ''' enclosing apostrophes.
    ''' </summary>
    Private Shared Function SqlText(ByVal value As Object) As String
        If value Is Nothing OrElse IsDBNull(value) Then Return ""
        Return value.ToString().Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns the opd_wdate value of the VW_OPPARAM row whose MH_CODE equals the session HoCode,
    ''' converted to String by Visual Basic's implicit conversion of the scalar. When no row
    ''' matches, ExecuteScalar yields Nothing, so the caller sees Nothing both for a missing row and
    ''' for a logged failure.
    ''' </summary>
    Public Function GetDate() As String
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = " select  opd_wdate  from VW_OPPARAM where MH_CODE='" & SqlText(HttpContext.Current.Session("HoCode")) & "'"
            _dbCommand.CommandText = strSql
            strReturn = _dbCommand.ExecuteScalar
            Return strReturn
        Catch ex As Exception
            ' The log entry carries the class and method names from reflection plus the current
            ' request's RawUrl, so it reads HttpContext.Current.Request; every method below
            ' repeats this pattern and then returns Nothing, or False for the two save methods, so
            ' callers must test the result.
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the value of the database function GEN_PCNO for the given HoCode, selected from DUAL
    ''' so the function runs as a one-row query. It uses its own connection, so when SavePettyCash
    ''' calls it, the call is not part of SavePettyCash's transaction and that transaction's
    ''' rollback does not cover it.
    ''' </summary>
    Public Function GePettyCashNo(ByVal HoCode As String) As String
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = "Select GEN_PCNO('" & SqlText(HoCode) & "') from dual"
            _dbCommand.CommandText = strSql
            strReturn = _dbCommand.ExecuteScalar
            Return strReturn
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' SavePettyCash treats this Nothing as its signal to abort the insert.
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns at most 50 active doctors, each DOCTOR row joined to its DOCTOR_MULTI rows, with
    ''' both DOC_STATUS columns required to be 'Y'. A doctor with several DOCTOR_MULTI rows appears
    ''' once per row, and those repeats count toward the 50.
    ''' </summary>
    Public Function GeDoctorList(ByVal sql As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtItem As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = " SELECT  DOCTOR.DO_CODE,DOCTOR.DOC_NAME, initcap(DOCTOR.DOC_NAME)doctorname , "
            strSql += "DOCTOR.DOC_ALIAS ,DOCTOR_MULTI.DOC_RENTYPE, DOCTOR_MULTI.DOC_NONCON, "
            strSql += "DOCTOR_MULTI.DON_CONFIRST,DOCTOR.DT_CODE,doc_qual FROM DOCTOR , DOCTOR_MULTI   "
            strSql += " wHERE ( DOCTOR.DO_CODE = DOCTOR_MULTI.DO_CODE )  and  (  DOCTOR.DOC_STATUS = 'Y') "
            ' The caller's sql is appended verbatim after 'and', so it must be a complete boolean
            ' condition with no leading AND; an empty argument leaves a dangling AND, the query
            ' fails, and the method returns Nothing.
            strSql += " and  (  DOCTOR_MULTI.DOC_STATUS = 'Y')  and " & sql
            strSql += " ORDER BY DOCTOR.DOC_ORDER ,DOCTOR.DOC_NAME ASC "
            ' Oracle assigns ROWNUM before ORDER BY within one query, so the ordered query is
            ' wrapped in an outer SELECT; the limit then keeps the first 50 rows by DOC_ORDER and
            ' name rather than 50 rows taken before sorting.
            strSql = "SELECT * FROM (" & strSql & ") WHERE ROWNUM <= 50"
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtItem.Load(rdr)
            End Using
            Return _dtItem
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the result of the database function GEN_PCCSLNO for a year string and HoCode, on its
    ''' own connection like GePettyCashNo, so it is likewise outside any caller's transaction;
    ''' Nothing means the call failed.
    ''' </summary>
    Public Function GetSlNo(ByVal finyear As String, ByVal HoCode As String) As String
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = "Select GEN_PCCSLNO('" & SqlText(finyear) & "','" & SqlText(HoCode) & "') from dual"
            _dbCommand.CommandText = strSql
            strReturn = _dbCommand.ExecuteScalar
            Return strReturn
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Writes one OPPETTYCASH change inside a single transaction chosen by mode: S inserts a new
    ''' row with generated numbers, E updates the editable columns of the row with the DTO's
    ''' PCC_SLNO, and D sets only PCC_CANCEL on that row. For E and D an APPLOG row is inserted in
    ''' the same transaction, so the change and its log commit or roll back together. Any other
    ''' mode, including the default empty string, runs no statement but still commits and returns
    ''' True.
    ''' </summary>
    Public Function SavePettyCash(ByVal OPPettyCashDto As OPPettyCashDto, _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim count As Integer = 0
        ' Left unassigned until BeginTransaction, which is why the Catch block tests it for
        ' Nothing; a failure while opening the connection reaches the Catch before any transaction
        ' exists.
        Dim _dbTransaction As System.Data.OleDb.OleDbTransaction
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            _dbTransaction = _dbcon.BeginTransaction()
            _dbCommand.Transaction = _dbTransaction
            If mode = "S" Then
                With OPPettyCashDto
                    ' The session HoCode is passed to GePettyCashNo, which opens a second
                    ' connection; a Nothing result means that call failed and was already logged,
                    ' and throwing here sends control to the rollback and a False return.
                    .PC_NO = GePettyCashNo(HttpContext.Current.Session("HoCode"))
                    If .PC_NO Is Nothing Then Throw New ApplicationException("Petty cash number was not generated.")
                    ' The year of the web server's clock is converted implicitly to the year
                    ' string GetSlNo expects.
                    Dim SlNo As String = GetSlNo(DateTime.Now().Year, HttpContext.Current.Session("HoCode").ToString())
                    ' The first two characters of the generated number are replaced by the session
                    ' HoCode: a generated XY0007 with HoCode H1 becomes H10007. A Nothing from
                    ' GetSlNo or a value shorter than two characters throws here, which rolls the
                    ' transaction back and returns False.
                    SlNo = SlNo.Remove(0, 2)
                    SlNo = SlNo.Insert(0, HttpContext.Current.Session("HoCode").ToString())
                    .PCC_SLNO = SlNo
                    strSql = " INSERT INTO ""OPPETTYCASH"" ( ""PCC_TYPE"", ""DO_CODE"", ""PCN_AMOUNT"", ""PCC_DESC"", ""PCC_SLNO"", "
                    strSql = strSql & " ""PCC_CANCEL"", ""PC_NO"", ""PCD_DATE"", ""US_CODE"", ""CN_CODE"", ""PCC_MHCODE"" )  "
                    strSql = strSql & "VALUES ( '" & SqlText(.PCC_TYPE) & "', '" & SqlText(.DoCode) & "', '" & .PCN_AMOUNT & "', '" & SqlText(.PCC_DESC) & "', '" & SqlText(.PCC_SLNO) & "', '" & SqlText(.PCC_CANCEL) & "',  "
                    ' The date is written with the invariant culture and read back with the
                    ' matching dd/mm/yyyy mask, so the server's date settings do not affect it and
                    ' any time part of PCD_DATE is dropped.
                    strSql = strSql & " '" & SqlText(.PC_NO) & "', TO_DATE('" & .PCD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , "
                    strSql = strSql & " '" & SqlText(.US_CODE) & "', '" & SqlText(.CN_CODE) & "', '" & SqlText(.PCC_MHCODE) & "' ) "
                    _dbCommand.CommandText = strSql
                    _dbCommand.ExecuteNonQuery()
                End With
            ElseIf mode = "E" Then
                With OPPettyCashDto
                    ' Edit rewrites only PCC_TYPE, DO_CODE, PCN_AMOUNT, PCC_DESC and CN_CODE;
                    ' PC_NO, the date, PCC_CANCEL, US_CODE and PCC_MHCODE keep their stored
                    ' values, and PCC_SLNO serves as the row key.
                    strSql = " UPDATE ""OPPETTYCASH"" SET ""PCC_TYPE"" = '" & SqlText(.PCC_TYPE) & "', ""DO_CODE"" = '" & SqlText(.DoCode) & "', "
                    strSql = strSql & " ""PCN_AMOUNT"" = '" & .PCN_AMOUNT & "', ""PCC_DESC"" = '" & SqlText(.PCC_DESC) & "', ""CN_CODE"" = '" & SqlText(.CN_CODE) & "' WHERE ""PCC_SLNO"" = '" & SqlText(.PCC_SLNO) & "'  "
                    _dbCommand.CommandText = strSql
                    count = _dbCommand.ExecuteNonQuery()
                End With
                ' The log row is written only when exactly one row was updated; with zero or
                ' several matches no log is written, yet the update is still committed and the
                ' method returns True.
                If count = 1 Then
                    With _ApplogDTO
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql = strSql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        strSql = strSql & ", apc_mhcode,APC_REASON  ) VALUES ( '" & SqlText(.APC_MODULE) & "' , SYSDATE ,  "
                        ' APD_DATE takes the database server's SYSDATE, while APD_DOCDATE comes
                        ' from the DTO in 12-hour form with an AM or PM designator: a time of
                        ' 15:20:09 is sent as 03:20:09 PM, which the hh:mi:ss AM mask reads back
                        ' as the same afternoon time.
                        strSql = strSql & "'" & SqlText(.APC_DOCNO) & "' ,to_date( '" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'), "
                        strSql = strSql & "'" & SqlText(.APC_TYPE) & "' , '" & SqlText(.APC_BEFORE) & "' , '" & SqlText(.APC_ACTION) & "' , '" & SqlText(.APC_AFTER) & "' ,  "
                        strSql = strSql & "'" & SqlText(.PT_NO) & "' , '" & SqlText(.US_CODE) & "' ,  '" & SqlText(.CREATED_US_CODE) & "' , '" & SqlText(.apc_mhcode) & "', '" & SqlText(.APC_REASON) & "'  )  "
                        _dbCommand.CommandText = strSql
                        _dbCommand.ExecuteNonQuery()
                    End With
                End If
            ElseIf mode = "D" Then
                With OPPettyCashDto
                    ' Cancel writes whatever PCC_CANCEL value the DTO carries, so the same path
                    ' can set or clear the flag; no other column is touched.
                    strSql = " UPDATE ""OPPETTYCASH"" SET ""PCC_CANCEL"" = '" & SqlText(.PCC_CANCEL) & "' WHERE ""PCC_SLNO"" = '" & SqlText(.PCC_SLNO) & "'  "
                    _dbCommand.CommandText = strSql
                    count = _dbCommand.ExecuteNonQuery()
                End With
                If count = 1 Then
                    With _ApplogDTO
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql = strSql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        strSql = strSql & ", apc_mhcode,APC_REASON  ) VALUES ( '" & SqlText(.APC_MODULE) & "' , SYSDATE ,  "
                        ' This log row stores SYSDATE as APD_DOCDATE and does not use the DTO's
                        ' APD_DOCDATE, unlike the edit branch and the pharmacy cancel branch.
                        strSql = strSql & "'" & SqlText(.APC_DOCNO) & "' ,SYSDATE, '" & SqlText(.APC_TYPE) & "' , '" & SqlText(.APC_BEFORE) & "' , '" & SqlText(.APC_ACTION) & "' , '" & SqlText(.APC_AFTER) & "' ,  "
                        strSql = strSql & "'" & SqlText(.PT_NO) & "' , '" & SqlText(.US_CODE) & "' ,  '" & SqlText(.CREATED_US_CODE) & "' , '" & SqlText(.apc_mhcode) & "', '" & SqlText(.APC_REASON) & "'  )  "
                        _dbCommand.CommandText = strSql
                        _dbCommand.ExecuteNonQuery()
                    End With
                End If
            End If
            ' Commit is reached only when every statement of the chosen branch succeeded.
            _dbTransaction.Commit()
            _dbcon.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes the statements run on this connection's transaction, but not the
            ' GePettyCashNo and GetSlNo calls, which ran on their own connections.
            If _dbTransaction IsNot Nothing Then _dbTransaction.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Follows the same mode-driven, single-transaction flow as SavePettyCash but against
    ''' PHPETTYCASH. Here both numbers are generated through the transaction's own command, so they
    ''' run on the same connection and inside the transaction instead of on separate connections.
    ''' </summary>
    Public Function SavePettyCashPharmacy(ByVal OPPettyCashDto As OPPettyCashDto, _ApplogDTO As ApplogDto, Optional ByVal mode As String = "") As Boolean
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim count As Integer = 0
        Dim _dbTransaction As System.Data.OleDb.OleDbTransaction
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            _dbTransaction = _dbcon.BeginTransaction()
            _dbCommand.Transaction = _dbTransaction
            If mode = "S" Then
                With OPPettyCashDto
                    ' PC_NO comes from Gen_PhPcNo for the session PHCode; if that scalar is
                    ' Nothing, the Trim call in the VALUES list throws and the transaction is
                    ' rolled back.
                    strSql = "Select Gen_PhPcNo('" & SqlText(HttpContext.Current.Session("PHCode")) & "') from dual"
                    _dbCommand.CommandText = strSql
                    .PC_NO = _dbCommand.ExecuteScalar
                    ' The serial number from GEN_PHPETTYSLNO is stored exactly as returned, with
                    ' no HoCode prefix rewriting as in SavePettyCash.
                    strSql = "select GEN_PHPETTYSLNO('" & DateTime.Now().Year & "','" & SqlText(HttpContext.Current.Session("HoCode").ToString()) & "') from dual "
                    _dbCommand.CommandText = strSql
                    Dim slno As String = _dbCommand.ExecuteScalar
                    .PCC_SLNO = slno
                    strSql = " INSERT INTO ""PHPETTYCASH"" (""PC_NO"", "
                    strSql = strSql + "                           ""PCD_DATE"", "
                    strSql = strSql + "                           ""PCC_SLNO"", "
                    strSql = strSql + "                           ""PCC_TYPE"", "
                    strSql = strSql + "                           ""PCC_DESC"", "
                    strSql = strSql + "                           ""PCN_AMOUNT"", "
                    strSql = strSql + "                           ""PCC_CANCEL"", "
                    strSql = strSql + "                           ""OU_CODE"", "
                    strSql = strSql + "                           ""CN_CODE"", "
                    strSql = strSql + "                           ""US_CODE"", "
                    strSql = strSql + "                           ""PCC_MHCODE"") "
                    strSql = strSql + "     VALUES ('" & SqlText(.PC_NO.Trim()) & "', "
                    strSql = strSql + "              TO_DATE('" & .PCD_DATE.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & "','dd/mm/yyyy') , "
                    strSql = strSql + "             '" & SqlText(.PCC_SLNO) & "', "
                    ' Insert always stores type 'R' and a NULL PCC_CANCEL whatever the DTO's
                    ' PCC_TYPE and PCC_CANCEL hold, takes OU_CODE from the session PHCode, and
                    ' writes no DO_CODE column.
                    strSql = strSql + "             'R', "
                    strSql = strSql + "             '" & SqlText(.PCC_DESC) & "', "
                    strSql = strSql + "             '" & .PCN_AMOUNT & "', "
                    strSql = strSql + "             NULL, "
                    strSql = strSql + "             '" & SqlText(HttpContext.Current.Session("PHCode")) & "', "
                    strSql = strSql + "             '" & SqlText(.CN_CODE) & "', "
                    strSql = strSql + "             '" & SqlText(.US_CODE) & "', "
                    strSql = strSql + "             '" & SqlText(.PCC_MHCODE) & "') "
                    _dbCommand.CommandText = strSql
                    _dbCommand.ExecuteNonQuery()
                End With
            ElseIf mode = "E" Then
                With OPPettyCashDto
                    ' Edit here rewrites PCC_TYPE, PCN_AMOUNT, PCC_DESC and CN_CODE keyed on
                    ' PCC_SLNO; this statement has no DO_CODE column.
                    strSql = " UPDATE ""PHPETTYCASH"" SET ""PCC_TYPE"" = '" & SqlText(.PCC_TYPE) & "', "
                    strSql = strSql & " ""PCN_AMOUNT"" = '" & .PCN_AMOUNT & "', ""PCC_DESC"" = '" & SqlText(.PCC_DESC) & "', ""CN_CODE"" = '" & SqlText(.CN_CODE) & "' WHERE ""PCC_SLNO"" = '" & SqlText(.PCC_SLNO) & "'  "
                    _dbCommand.CommandText = strSql
                    count = _dbCommand.ExecuteNonQuery()
                End With
                ' As in SavePettyCash, the APPLOG row is written only when exactly one row was
                ' updated; otherwise the method still commits and returns True.
                If count = 1 Then
                    With _ApplogDTO
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql = strSql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        strSql = strSql & ", apc_mhcode,APC_REASON  ) VALUES ( '" & SqlText(.APC_MODULE) & "' , SYSDATE ,  "
                        strSql = strSql & "'" & SqlText(.APC_DOCNO) & "' ,to_date( '" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'), "
                        strSql = strSql & "'" & SqlText(.APC_TYPE) & "' , '" & SqlText(.APC_BEFORE) & "' , '" & SqlText(.APC_ACTION) & "' , '" & SqlText(.APC_AFTER) & "' ,  "
                        strSql = strSql & "'" & SqlText(.PT_NO) & "' , '" & SqlText(.US_CODE) & "' ,  '" & SqlText(.CREATED_US_CODE) & "' , '" & SqlText(.apc_mhcode) & "', '" & SqlText(.APC_REASON) & "'  )  "
                        _dbCommand.CommandText = strSql
                        _dbCommand.ExecuteNonQuery()
                    End With
                End If
            ElseIf mode = "D" Then
                With OPPettyCashDto
                    strSql = " UPDATE ""PHPETTYCASH"" SET ""PCC_CANCEL"" = '" & SqlText(.PCC_CANCEL) & "' WHERE ""PCC_SLNO"" = '" & SqlText(.PCC_SLNO) & "'  "
                    _dbCommand.CommandText = strSql
                    count = _dbCommand.ExecuteNonQuery()
                End With
                If count = 1 Then
                    With _ApplogDTO
                        strSql = " INSERT INTO APPLOG ( APC_MODULE , APD_DATE , APC_DOCNO , APD_DOCDATE , APC_TYPE ,  "
                        strSql = strSql & "APC_BEFORE , APC_ACTION , APC_AFTER , PT_NO , US_CODE , CREATED_US_CODE  "
                        strSql = strSql & ", apc_mhcode,APC_REASON  ) VALUES ( '" & SqlText(.APC_MODULE) & "' , SYSDATE ,  "
                        ' This cancel log uses the DTO's APD_DOCDATE with the same 12-hour format
                        ' and mask as the edit branch.
                        strSql = strSql & "'" & SqlText(.APC_DOCNO) & "' ,to_date( '" & .APD_DOCDATE.ToString("dd/MM/yyyy hh:mm:ss tt", CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh:mi:ss AM'), "
                        strSql = strSql & "'" & SqlText(.APC_TYPE) & "' , '" & SqlText(.APC_BEFORE) & "' , '" & SqlText(.APC_ACTION) & "' , '" & SqlText(.APC_AFTER) & "' ,  "
                        strSql = strSql & "'" & SqlText(.PT_NO) & "' , '" & SqlText(.US_CODE) & "' ,  '" & SqlText(.CREATED_US_CODE) & "' , '" & SqlText(.apc_mhcode) & "', '" & SqlText(.APC_REASON) & "'  )  "
                        _dbCommand.CommandText = strSql
                        _dbCommand.ExecuteNonQuery()
                    End With
                End If
            End If
            _dbTransaction.Commit()
            _dbcon.Close()
            Return True
        Catch ex As Exception
            ' The transaction is Nothing only when the failure came before BeginTransaction, for
            ' example when the connection could not be opened.
            If _dbTransaction IsNot Nothing Then _dbTransaction.Rollback()
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the OPPETTYCASH row for one PCC_SLNO in print form, or an empty table when none
    ''' matches. DECODE maps P to Payment and R to Receipt and leaves any other type null, and NVL
    ''' reports a null amount as 0 under the alias totamt.
    ''' </summary>
    Public Function PettyCashPrint(ByVal pccslno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = " select decode(pcc_type,'P','Payment','R','Receipt') cashtype,oppettycash.PCC_SLNO, oppettycash.PCD_DATE, oppettycash.PC_NO,  "
            strSql = strSql & " nvl(oppettycash.PCN_AMOUNT,0) totamt,oppettycash.pcc_desc, OPPETTYCASH.PCC_CANCEL   "
            strSql = strSql & "from oppettycash  "
            strSql = strSql & "where oppettycash.pcc_SLNO = '" & SqlText(pccslno) & "' "
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Print query for PHPETTYCASH with the PHARMACY name added; the inner join on OU_CODE means a
    ''' row whose OU_CODE has no PHARMACY entry is not returned, and a row matching several PHARMACY
    ''' entries appears once for each.
    ''' </summary>
    Public Function PettyCashPrintPharmacy(ByVal pccslno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = "  select decode(pcc_type,'P','Payment','R','Receipt') cashtype,phpettycash.PCC_SLNO, phpettycash.PCD_DATE, phpettycash.PC_NO,   "
            strSql = strSql & " nvl(phpettycash.PCN_AMOUNT,0) totamt,phpettycash.pcc_desc, phpettycash.PCC_CANCEL,PHARMACY.PHC_NAME "
            strSql = strSql & "from phpettycash ,PHARMACY "
            strSql = strSql & "where phpettycash.pcc_SLNO = '" & SqlText(pccslno) & "'  "
            strSql = strSql & "and PHARMACY.OU_CODE=PHPETTYCASH.OU_CODE "
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists OPPETTYCASH rows with their user's name, filtered by the caller's condition. The comma
    ''' join on users is an inner join, so rows whose US_CODE has no users row are left out.
    ''' </summary>
    Public Function SearchPettyCash(ByVal sql As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            ' Any PCC_TYPE other than R, including null, is labelled Payment here; a null
            ' PCC_CANCEL is shown as N, and PCCANCEL is the text true only when PCC_CANCEL is C.
            strSql = " SELECT OPPETTYCASH.PC_NO,to_char(OPPETTYCASH.PCD_DATE,'dd/mm/YYYY')PCD_DATE,OPPETTYCASH.PCC_SLNO,decode(OPPETTYCASH.PCC_TYPE,'R','Reciept','Payment' )PCC_TYPE, "
            strSql = strSql & "OPPETTYCASH.PCC_DESC,OPPETTYCASH.PCN_AMOUNT, NVL(OPPETTYCASH.PCC_CANCEL,'N')PCC_CANCEL,OPPETTYCASH.US_CODE,decode(OPPETTYCASH.PCC_CANCEL,'C', 'true','false')PCCANCEL, "
            strSql = strSql & " OPPETTYCASH.CN_CODE,initcap(users.usc_name)usc_name FROM OPPETTYCASH,users  "
            strSql = strSql & " WHERE OPPETTYCASH.us_code = users.us_code  and "
            ' As in GeDoctorList, sql must be a complete condition without a leading AND.
            strSql = strSql & sql
            ' Newest date first, then PC_NO as a number, so within one date 10 comes before 9;
            ' every PC_NO in the result must be numeric text, otherwise TO_NUMBER fails and the
            ' method returns Nothing.
            strSql = strSql & "  ORDER BY OPPETTYCASH.PCd_date desc ,to_number(OPPETTYCASH.PC_no) desc  "
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' PHPETTYCASH counterpart of SearchPettyCash, with the same columns, labels, users join,
    ''' caller condition and ordering.
    ''' </summary>
    Public Function SearchPettyCashPharmacy(ByVal sql As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = " SELECT PHPETTYCASH.PC_NO, "
            strSql = strSql & "       TO_CHAR (PHPETTYCASH.PCD_DATE, 'dd/mm/YYYY') PCD_DATE, "
            strSql = strSql & "       PHPETTYCASH.PCC_SLNO, "
            strSql = strSql & "       DECODE (PHPETTYCASH.PCC_TYPE, 'R', 'Reciept', 'Payment') PCC_TYPE, "
            strSql = strSql & "       PHPETTYCASH.PCC_DESC, "
            strSql = strSql & "       PHPETTYCASH.PCN_AMOUNT, "
            strSql = strSql & "       NVL(PHPETTYCASH.PCC_CANCEL,'N')PCC_CANCEL, "
            strSql = strSql & "       PHPETTYCASH.US_CODE, "
            strSql = strSql & "       DECODE (PHPETTYCASH.PCC_CANCEL, 'C', 'true', 'false') PCCANCEL, "
            strSql = strSql & "       PHPETTYCASH.CN_CODE, "
            strSql = strSql & "       INITCAP (users.usc_name) usc_name "
            strSql = strSql & "  FROM PHPETTYCASH, users "
            strSql = strSql & " WHERE PHPETTYCASH.us_code = users.us_code and "
            strSql = strSql & sql
            strSql = strSql & " ORDER BY PHPETTYCASH.PCd_date desc ,to_number(PHPETTYCASH.PC_no) desc  "
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Loads one OPPETTYCASH row by PCC_SLNO for editing. PCC_TYPE becomes '1' for P and '0' for
    ''' anything else, the date is returned both as dd/mm/yyyy text and as the raw value ORGDATE,
    ''' and a constant 0 is added as currfield.
    ''' </summary>
    Public Function PettyCashDetails(ByVal pccslno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = " SELECT  decode(OPPETTYCASH.PCC_TYPE,'P','1','0') PCC_TYPE,OPPETTYCASH.DO_CODE ,OPPETTYCASH.PCN_AMOUNT , OPPETTYCASH.PCC_DESC , "
            strSql = strSql & " OPPETTYCASH.PCC_SLNO, OPPETTYCASH.PCC_CANCEL , OPPETTYCASH.PC_NO ,to_char(OPPETTYCASH.PCD_DATE,'dd/mm/YYYY') PCD_DATE,OPPETTYCASH.PCD_DATE ORGDATE ,DOCTOR.DOC_NAME , "
            strSql = strSql & "  OPPETTYCASH.US_CODE , OPPETTYCASH.CN_CODE  ,OPPETTYCASH.pcc_mhcode ,0 currfield       "
            strSql = strSql & "   FROM OPPETTYCASH,doctor      "
            ' The (+) marks DOCTOR as the optional side of an outer join, so a row with no DO_CODE
            ' or an unknown one is still returned, with a null DOC_NAME.
            strSql = strSql & "  WHERE OPPETTYCASH.DO_CODE =DOCTOR.DO_CODE(+)  and ( OPPETTYCASH.PCC_SLNO = '" & SqlText(pccslno) & "' )    "
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same as PettyCashDetails for PHPETTYCASH, without DO_CODE, the DOCTOR lookup or ORGDATE.
    ''' </summary>
    Public Function PettyCashDetailsPharmacy(ByVal pccslno As String) As DataTable
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim _dtListCatgory As New DataTable
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            strSql = "  SELECT  decode(PHPETTYCASH.PCC_TYPE,'P','1','0') PCC_TYPE,PHPETTYCASH.PCN_AMOUNT , PHPETTYCASH.PCC_DESC ,  "
            strSql = strSql & " PHPETTYCASH.PCC_SLNO, PHPETTYCASH.PCC_CANCEL , PHPETTYCASH.PC_NO ,to_char(PHPETTYCASH.PCD_DATE,'dd/mm/YYYY') PCD_DATE ,  "
            strSql = strSql & "  PHPETTYCASH.US_CODE , PHPETTYCASH.CN_CODE  ,PHPETTYCASH.pcc_mhcode ,0 currfield        "
            strSql = strSql & "   FROM PHPETTYCASH       "
            strSql = strSql & "  WHERE "
            strSql = strSql & "  ( PHPETTYCASH.PCC_SLNO = '" & SqlText(pccslno) & "' )"
            _dbCommand.CommandText = strSql
            Using rdr As OleDbDataReader = _dbCommand.ExecuteReader
                _dtListCatgory.Load(rdr)
            End Using
            Return _dtListCatgory
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns, as text, how many closing records cover the given PCC_SLNO, so '0' means none does.
    ''' A nonzero count from the cash-close check is returned directly; otherwise the OPDAYCLOSE
    ''' ranges of the given counter decide. Returns Nothing when a query fails.
    ''' </summary>
    Public Function GetOPdayclose(ByVal pccslno As String, ByVal counter As String, _
                                   Optional ByVal TransDate As Date = Nothing, Optional ByVal UsCode As String = "") As String
        Dim ObjAppSettings As New AppSettings
        Dim _dbCommand As New OleDbCommand
        Dim _dbcon As New OleDbConnection
        Dim strSql As String = ""
        Dim strReturn As String = ""
        Try
            _dbcon.ConnectionString = ObjAppSettings.GetConnectionString()
            _dbcon.Open()
            _dbCommand.Connection = _dbcon
            Dim count As Integer = 0
            ' An omitted TransDate is Nothing, which for Date is the minimum value with zero
            ' ticks, so the cash-close check is skipped and only OPDAYCLOSE is consulted.
            If TransDate.Ticks <> 0 Then
                strSql = "SELECT COUNT(*) "
                strSql += "FROM CASHCLOSEMAST, "
                strSql += "  CASHCLOSEDETL "
                strSql += "WHERE CASHCLOSEMAST.CMC_SLNO    = CASHCLOSEDETL.CMC_SLNO "
                strSql = strSql & "AND CASHCLOSEMAST.US_CODE       = '" & SqlText(UsCode) & "' "
                ' Only the day part of TransDate is sent; a matching CASHCLOSEMAST row must belong
                ' to UsCode and have CMD_DATE on or after that day.
                strSql = strSql & "AND CASHCLOSEMAST.CMD_DATE     >=  to_date( '" & TransDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture()) & "','dd/mm/yyyy hh12:mi:ss AM') "
                strSql += "AND CASHCLOSEDETL.CDC_TRANSTYPE = 'oppetycashpaid' "
                ' The serial number is tested against each CASHCLOSEDETL range from CDC_FROM_SL to
                ' CDC_TO_SL, only for detail rows of type oppetycashpaid.
                strSql = strSql & "AND '" & SqlText(pccslno) & "' BETWEEN CASHCLOSEDETL.CDC_FROM_SL AND CASHCLOSEDETL.CDC_TO_SL"
                _dbCommand.CommandText = strSql
                ' COUNT(*) comes back as a numeric object and is narrowed to Integer by implicit
                ' conversion.
                count = _dbCommand.ExecuteScalar()
            End If
            ' Example: if the cash-close query counts 2, the method returns '2' without reading
            ' OPDAYCLOSE; if it counts 0 or was skipped, the OPDAYCLOSE count, such as '1', is
            ' returned instead.
            If count = 0 Then
                strSql = " select count ( *) from OPDAYCLOSE  "
                strSql = strSql & "where '" & SqlText(pccslno) & "' between OPDAYCLOSE.DAC_FROM_PETTY  "
                ' The OPDAYCLOSE check is limited to rows of the given counter whose
                ' DAC_FROM_PETTY to DAC_TO_PETTY range contains the serial number.
                strSql = strSql & "and OPDAYCLOSE.DAC_TO_PETTY AND OPDAYCLOSE.CN_CODE ='" & SqlText(counter) & "'  "
                _dbCommand.CommandText = strSql
                strReturn = _dbCommand.ExecuteScalar
            Else
                strReturn = count.ToString()
            End If
            Return strReturn
        Catch ex As Exception
            ObjAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            _dbCommand.Dispose()
            _dbcon.Dispose()
        End Try
    End Function

End Class
