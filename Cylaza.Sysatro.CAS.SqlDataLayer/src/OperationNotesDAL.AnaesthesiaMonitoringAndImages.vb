' Saves and reads anaesthesia monitoring rows and operation-note images through OleDb, using
' Oracle SQL syntax such as NVL, to_date, sysdate and the (+) outer join. Each method opens its
' own connection from AppSettings, builds its SQL text, runs it, and disposes the command and
' connection in Finally. Only SaveAnasthesiaMonitoring wraps its statements in a transaction.
' Methods that join schema-qualified tables first set the class-level sClinicalUser prefix from
' AppSettings. Failures are logged through SaveTextToFile with the request URL, and the method
' returns a failure value instead of throwing.
Imports System.Data.SqlClient
Imports System.Web
Imports Cylaza.Sysatro.CAS.Core
Imports System.IO
Imports System.Security.Cryptography
Partial Public Class OperationNotesDAL
#Region "Anasthesia Monitoring"
    ''' <summary>
    ''' Acts as replace-or-insert: it deletes any row matching (AN_CODE, nSlno), then inserts the
    ''' new values under that serial. When nSlno is 0, the delete only matches a row stored with
    ''' serial 0, and a fresh serial is taken as MAX(SLNO)+1 within this AN_CODE. For example, if
    ''' code 5 already has serials 1, 2 and 3, the new row gets 4. Returns the serial used, or 0 on
    ''' failure.
    ''' </summary>
    Public Function SaveAnasthesiaMonitoring(ByVal _AnasthesiaMonitoringDto As AnasthesiaMonitoringDto, Optional ByVal nSlno As Long = 0, Optional ByVal nAnasthCode As Long = 0) As Long
        Dim _AppSettings As New AppSettings
        Dim tran As System.Data.OleDb.OleDbTransaction = Nothing
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            ' The delete and insert share this transaction, so the rollback in Catch restores the
            ' deleted row if the insert fails.
            tran = Conn.BeginTransaction
            cmd.Transaction = tran
            sClinicalUser = _AppSettings.GetClinicalUser
            SQLstring = "delete from " & sClinicalUser & "ANESTHESIA_MONITORING where AN_CODE =" & nAnasthCode & " and slno=" & nSlno & ""
            cmd.CommandText = SQLstring
            cmd.ExecuteNonQuery()
            With _AnasthesiaMonitoringDto
                If nSlno = 0 Then
                    ' NVL makes the first serial for an AN_CODE with no rows equal 1, so a return
                    ' of 0 always means failure.
                    SQLstring = "SELECT NVL(MAX(SLNO),0)+1  MaxSlNo  FROM " & sClinicalUser & "ANESTHESIA_MONITORING where AN_CODE =" & nAnasthCode & ""
                    cmd.CommandText = SQLstring
                    ' ExecuteScalar returns an Object, which is converted implicitly to Long here.
                    nSlno = cmd.ExecuteScalar
                End If
                SQLstring = " INSERT INTO " & sClinicalUser & "ANESTHESIA_MONITORING (AN_CODE,SLNO,AMD_TIMEFROM,AMD_TIMETO,AMC_MEDICATION,AMC_INCISION,AMC_CLOSURE,"
                SQLstring &= "AMC_ECG,AMC_NIBP,AMC_ARTBP,AMC_PULSE,AMC_PNS,AMC_VENTILATOR,AMC_TIDALVOLUME,AMC_FREQUENCY,PO_CODE,AMC_FLUIDS,AMC_TORNIQUET,EDT_DATE,US_CODE,AMC_MHCODE,AMN_URINE) "
                ' Times are formatted with the invariant culture in a pattern that matches the
                ' to_date mask, with HH mapping to hh24. An afternoon time such as 14:05:09 is
                ' therefore kept in 24-hour form, and local culture settings cannot change the
                ' digits.
                SQLstring &= " VALUES (" & nAnasthCode & "," & nSlno & ", to_date('" & .TimeFrom.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss')," & _
                    "to_date('" & .TimeTo.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/mm/yyyy hh24:mi:ss'),"
                ' OleDb placeholders are positional. The 14 markers here fill AMC_MEDICATION
                ' through AMC_TORNIQUET, and the two after sysdate fill US_CODE and AMC_MHCODE, so
                ' the AddWithValue calls below must stay in exactly this column order.
                SQLstring &= "?,?,?, ?, ?,?, ?, ?, "
                SQLstring &= "?,?,?, ?, ?,?,"
                SQLstring &= " sysdate, ?,?," & .URINE & ") "
                cmd.CommandText = SQLstring
                ' If(x, "") replaces Nothing with an empty string, so every placeholder gets a
                ' value.
                cmd.Parameters.AddWithValue("?", If(.Medication, ""))
                cmd.Parameters.AddWithValue("?", If(.INCISION, ""))
                cmd.Parameters.AddWithValue("?", If(.CLOSURE, ""))
                cmd.Parameters.AddWithValue("?", If(.ECG, ""))
                cmd.Parameters.AddWithValue("?", If(.NIBP, ""))
                cmd.Parameters.AddWithValue("?", If(.ARTBP, ""))
                cmd.Parameters.AddWithValue("?", If(.PULSE, ""))
                cmd.Parameters.AddWithValue("?", If(.PNS, ""))
                cmd.Parameters.AddWithValue("?", If(.VENTILATOR, ""))
                cmd.Parameters.AddWithValue("?", If(.TIDALVOLUME, ""))
                cmd.Parameters.AddWithValue("?", If(.FREQUENCY, ""))
                ' PO_CODE is converted to String first so that the same empty-string fallback
                ' applies to it.
                cmd.Parameters.AddWithValue("?", If(CStr(.PO_CODE), ""))
                cmd.Parameters.AddWithValue("?", If(.FLUIDS, ""))
                cmd.Parameters.AddWithValue("?", If(.TORNIQUET, ""))
                ' The user and hoCode values come from the current web session, so this method
                ' needs an active HttpContext with a session.
                cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
                cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("hoCode")), ""))
                cmd.ExecuteNonQuery()
            End With
            tran.Commit()
            Return nSlno
        Catch ex As Exception
            If tran IsNot Nothing Then tran.Rollback()
            ' The log entry combines the class name, method name, exception message and raw
            ' request URL.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return 0
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the monitoring rows for one anaesthesia code, newest AMD_TIMEFROM first, or a single
    ''' row when nSlno is greater than 0. The (+) outer join keeps monitoring rows whose PO_CODE has
    ''' no match in the position master; those rows come back with an empty PO_DESC.
    ''' </summary>
    Public Function GetAnasthesiaMonitoring(ByVal AnCode As String, Optional ByVal nSlno As Long = 0) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            sClinicalUser = _AppSettings.GetClinicalUser
            SQLstring = "select AN_CODE,SLNO,AMD_TIMEFROM,AMD_TIMETO,AMC_MEDICATION,AMC_INCISION,AMC_CLOSURE,"
            SQLstring &= " AMC_ECG,AMC_NIBP,AMC_ARTBP,AMC_PULSE,AMC_PNS,AMC_VENTILATOR,AMC_TIDALVOLUME,AMN_URINE,"
            SQLstring &= " AMC_FREQUENCY,ANESTHESIA_MONITORING.PO_CODE,AMC_FLUIDS,AMC_TORNIQUET,ANESTHESIA_MONITORING.EDT_DATE,PO_DESC from " & sClinicalUser & "ANESTHESIA_MONITORING," & sClinicalUser & "ANASTHESIA_PositionMAST "
            ' Val reads only the leading number of AnCode: "12abc" becomes 12, and an empty or
            ' non-numeric string becomes 0.
            SQLstring &= " where ANESTHESIA_MONITORING.po_code=ANASTHESIA_PositionMAST.po_code(+) and AN_CODE=" & Val(AnCode) & ""
            If nSlno > 0 Then
                SQLstring &= " AND SLNO=" & nSlno & ""
            End If
            SQLstring &= " order by AMD_TIMEFROM desc"
            cmd.CommandText = SQLstring
            Using dr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                ' Load reads every row into the table before the Using block disposes the reader.
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Nothing signals an error, while a query that finds no rows returns an empty table.
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
#End Region
#Region "OperationImages"
    ''' <summary>
    ''' Builds one combined image list. The first part is the operation-note image master, filtered
    ''' by department when sDpCode is given and tagged patFile 'N' with a blank PHY_DESC. When ptno
    ''' is given, UNION ALL adds that patient's IMAGE files that are not yet linked to an operation
    ''' note, tagged 'Y'. The aliases in the second select match the first column for column, so the
    ''' union lines up.
    ''' </summary>
    Public Function GetImages(Optional ByVal sDpCode As String = "", Optional ByVal ptno As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            sClinicalUser = _AppSettings.GetClinicalUser
            SQLstring = "Select OIN_SLNO,OIC_DESC, OIC_FILENAME, OID_EDTDATE,'N' patFile,'' PHY_DESC from OperationnoteImages "
            If sDpCode <> "" Then
                SQLstring &= " where dp_code=? "
                ' Parameters are bound by position, so the dp_code value is added before the pt_no
                ' value to match the order of their markers.
                cmd.Parameters.AddWithValue("?", sDpCode)
            End If
            If ptno <> "" Then
                SQLstring &= " Union all "
                SQLstring &= " Select PFID OIN_SLNO,DESCRIPTION OIC_DESC,FTP_FILENAME OIC_FILENAME, ED_DATE OID_EDTDATE,'Y' patFile,PHYCATEGORYMAST.PHY_DESC from patientfiles," & sClinicalUser & "PHYCATEGORYMAST where pt_no=? "
                cmd.Parameters.AddWithValue("?", ptno)
                ' nvl(OTNOTE_CODE, 0) = 0 treats a null link and a zero link alike as not attached
                ' to any note.
                SQLstring &= " and patientfiles.phy_slno=PHYCATEGORYMAST.phy_slno and upper(FILETYPE)='IMAGE' and nvl(OTNOTE_CODE,0)=0 "
            End If
            ' The ORDER BY applies to the whole union: by description, then newest edit date first
            ' within each description.
            SQLstring &= " order by OIC_DESC,OID_EDTDATE desc"
            cmd.CommandText = SQLstring
            Using dr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the patient files attached to one operation note, optionally only those for one image
    ''' serial, ordered by OIN_SLNO. The outer join keeps files with no category row.
    ''' </summary>
    Public Function GetSavedImages(ByVal OtnotCode As Long, ByVal nOiSlno As Integer) As DataTable
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            sClinicalUser = _AppSettings.GetClinicalUser
            SQLstring = "Select PFID, FILENAME, OTNOTE_CODE, OIN_SLNO,patientfiles.PHY_SLNO ,phycategorymast.PHY_DESC from patientfiles," & sClinicalUser & "phycategorymast "
            SQLstring &= " where patientfiles.phy_slno=phycategorymast.phy_slno(+) and  OTNOTE_CODE=" & OtnotCode & ""
            If nOiSlno > 0 Then
                SQLstring &= " and OIN_SLNO=" & nOiSlno & ""
            End If
            SQLstring &= " order by OIN_SLNO"
            cmd.CommandText = SQLstring
            Using dr As System.Data.OleDb.OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            Return dt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds an operation-note image master row. Its serial is MAX(OIN_SLNO)+1 across the whole
    ''' table, not per department; for example, a current maximum of 7 inserts serial 8. The Integer
    ''' serial is returned implicitly converted to a String such as "8", and an empty string means
    ''' failure.
    ''' </summary>
    Public Function SaveOperationImages(ByVal sFilename As String, ByVal Desc As String, ByVal dpcode As String) As String
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Dim nMaxSlno As Integer = 0
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            SQLstring = "select nvl(max(oin_slno),0)+1 from OperationnoteImages"
            cmd.CommandText = SQLstring
            nMaxSlno = cmd.ExecuteScalar()

            SQLstring = "insert into OperationnoteImages(OIN_SLNO,  OIC_FILENAME,OIC_DESC, US_CODE, OID_EDTDATE,dp_code) values( "
            SQLstring &= "" & nMaxSlno & ",?,?,?,sysdate,?)"
            cmd.CommandText = SQLstring
            cmd.Parameters.AddWithValue("?", If(sFilename, ""))
            ' Apostrophes are stripped from the description, so "Surgeon's view" is stored as
            ' "Surgeons view".
            cmd.Parameters.AddWithValue("?", Desc.Replace("'", ""))
            ' The US_CODE value comes from the session, so this method needs an active web
            ' request.
            cmd.Parameters.AddWithValue("?", If(CStr(HttpContext.Current.Session("UserCode")), ""))
            cmd.Parameters.AddWithValue("?", If(dpcode, ""))
            cmd.ExecuteNonQuery()
            Return nMaxSlno
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return ""
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Deletes the image master row for one serial. It returns True whenever the statement runs,
    ''' including when no row matched, because the affected-row count is not checked.
    ''' </summary>
    Public Function DeleteOperationImages(ByVal nSlno As Integer) As Boolean
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            SQLstring = "Delete from OperationnoteImages  where oin_slno=" & nSlno & ""
            cmd.CommandText = SQLstring
            cmd.ExecuteNonQuery()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns how many patient files reference the given image serial; a nonzero result means
    ''' files still point at that OperationnoteImages row.
    ''' </summary>
    Public Function CheckTransactionExist(ByVal nSlno As Integer) As Integer
        Dim _AppSettings As New AppSettings
        Dim dt As New DataTable()
        Dim Conn As New System.Data.OleDb.OleDbConnection
        Dim cmd As New System.Data.OleDb.OleDbCommand
        Dim SQLstring As String = ""
        Dim nCnt As Integer
        Try
            Conn.ConnectionString = _AppSettings.GetConnectionString
            Conn.Open()
            cmd.Connection = Conn
            SQLstring = "select count(pfid) cnt from patientfiles  where oin_slno=" & nSlno & ""
            cmd.CommandText = SQLstring
            ' The count comes back from ExecuteScalar as an Object and is converted implicitly to
            ' Integer.
            nCnt = cmd.ExecuteScalar()
            Return nCnt
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' If the query throws, nCnt still holds its default value, so the method returns 0.
            Return nCnt
        Finally
            cmd.Dispose()
            Conn.Dispose()
        End Try
    End Function
#End Region
End Class
