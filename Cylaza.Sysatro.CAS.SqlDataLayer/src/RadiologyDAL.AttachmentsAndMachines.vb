' Reads and writes radiology data: attachment records, doctor lists, a user's doctor link with the
' hospital's verification flag, scan results found by bill or by procedure, equipment lists and
' bill header data for a bar code. Each method opens its own OleDb connection from the AppSettings
' connection string, builds the SQL text by concatenation with single quotes doubled, and loads
' the rows into a new DataTable. The methods share no state, so they can be called in any order.
' On an error inside the Try, a method logs through AppSettings.SaveTextToFile and returns
' Nothing, or False for the insert, and the Finally block always disposes the command and
' connection. Only InsertAttachment writes, and it does so inside a transaction.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Partial Public Class RadiologyDAL

    ''' <summary>
    ''' Lists the file name and serial of the attachments stored for one patient and procedure.
    ''' Passing an empty modulename drops the module filter and an empty bmcslno drops the bill
    ''' filter, so ("P1", "X", "", "") returns attachments from every module and bill. There is no
    ''' ORDER BY, so callers should not rely on the row order.
    ''' </summary>
    Public Function GetUploadedData(ByVal ptno As String, ByVal pdcode As String, Optional ByVal modulename As String = "RD", Optional ByVal bmcslno As String = "") As DataTable
        Dim oAppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim OraTran As OleDbTransaction
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        con.ConnectionString = oAppSettings.GetConnectionString()
        ' Open runs before the Try, so a failure to connect reaches the caller as an exception
        ' instead of a logged Nothing.
        con.Open()
        cmd.Connection = con
        Try
            Dim iReturn As Integer = 0
            strSQL = " SELECT RAC_FILENAME, RAN_SLNO "
            strSQL = strSQL & "  FROM RADIOLOGYATTACHMENTS "
            ' Each value has its single quotes doubled, so a quote typed in a patient number stays
            ' inside the SQL string literal.
            strSQL = strSQL & " WHERE PT_NO = '" & Replace(ptno, "'", "''") & "' AND PD_CODE = '" & Replace(pdcode, "'", "''") & "' "
            ' The module filter is added only for a non-empty name; the default "RD" limits
            ' results to that module unless the caller overrides it.
            If Len(modulename) > 0 Then
                strSQL = strSQL & " AND CMODULE = '" & Replace(modulename, "'", "''") & "' "
            End If
            If Len(bmcslno) > 0 Then
                strSQL = strSQL & " AND BMC_SLNO = '" & Replace(bmcslno, "'", "''") & "' "
            End If
            cmd.CommandText = strSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader()
                dt.Load(dr)
            End Using
            con.Close()
            Return dt
        Catch ex As Exception
            If OraTran IsNot Nothing Then OraTran.Rollback()
            ' The log text reads the current web request's URL, so this method and the others
            ' below expect to run inside an HTTP request.
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Adds one attachment row with a newly computed serial and returns True after commit or False
    ''' after rollback. The return type is not declared, so callers receive these Booleans as
    ''' Object.
    ''' </summary>
    Public Function InsertAttachment(ByVal RadAttachDto As RadiologyAttachmentDTO, Optional ByVal modulename As String = "RD")
        Dim oAppSettings As New AppSettings
        Dim strSQL As String = ""
        Dim OraTran As OleDbTransaction
        Dim dt As New DataTable
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        con.ConnectionString = oAppSettings.GetConnectionString()
        con.Open()
        cmd.Connection = con
        ' The transaction is started before the Try; the lock, the serial read and the insert
        ' below all run on this one transaction through cmd.Transaction.
        OraTran = con.BeginTransaction()
        cmd.Transaction = OraTran
        Try
            Dim iReturn As Integer = 0
            With RadAttachDto
                strSQL = ""
                ' Takes the next serial as the highest RAN_SLNO plus one, and 1 when the table is
                ' empty. With a current maximum of 41 the new row gets 42. It runs inside the same
                ' transaction as the insert, so a failure rolls both back together.
                ' The table lock is held until commit or rollback, so uploads read and use the
                ' serial one at a time.
                cmd.CommandText = "LOCK TABLE RADIOLOGYATTACHMENTS IN EXCLUSIVE MODE"
                cmd.ExecuteNonQuery()
                strSQL = " SELECT NVL(MAX(RAN_SLNO),0) + 1  FROM RADIOLOGYATTACHMENTS"
                cmd.CommandText = strSQL
                Dim oResult = cmd.ExecuteScalar
                ' The computed serial is stored on the DTO first and then written unquoted into
                ' the INSERT as a number.
                .Slno = oResult
                strSQL = "INSERT INTO RADIOLOGYATTACHMENTS "
                strSQL = strSQL & "(RAN_SLNO,PT_NO,BMC_SLNO,PD_CODE,RAC_FILENAME,CMODULE)"
                strSQL = strSQL & " VALUES ( "
                strSQL = strSQL & "" & .Slno & ",'" & Replace(.Ptno, "'", "''") & "','" & Replace(.BmcSlno, "'", "''") & "', "
                ' The file name is the only value sent as a parameter; OleDb binds parameters by
                ' position, so the single "?" takes pFilename whatever its name is.
                strSQL = strSQL & "'" & Replace(.PdCode, "'", "''") & "',?,'" & Replace(modulename, "'", "''") & "') "
                cmd.CommandText = strSQL
                ' The command object was reused for the lock and the MAX query, so its parameter
                ' list is cleared before the one file name parameter is added.
                cmd.Parameters.Clear()
                Dim pFilename As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                pFilename.Value = .FileName
                cmd.Parameters.Add(pFilename)
                iReturn = cmd.ExecuteNonQuery()
            End With
            ' Commit ends the transaction and releases the table lock taken above.
            OraTran.Commit()
            con.Close()
            Return True
        Catch ex As Exception
            ' Rollback undoes the insert and releases the lock, so a failed upload consumes no
            ' serial.
            OraTran.Rollback()
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns active doctors whose name contains SearchVal, sorted by name. Which tables are read
    ''' depends on the hospital's central flag, and the two branches return different columns, so
    ''' callers must handle both shapes.
    ''' </summary>
    Public Function GetDoctorsListByType(ByVal DocType As String, ByVal HoCode As String, Optional ByVal SearchVal As String = "") As DataTable
        Dim dresult As New DataTable
        Dim oAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSQL As String = ""
        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con

            Dim oCntHoResult
            strSQL = "SELECT HOC_CENTRALHOSPITAL FROM HOSPITAL"
            cmd.CommandText = strSQL
            ' ExecuteScalar takes the first column of the first row; with no HOSPITAL row it
            ' yields Nothing, Convert.ToString turns that into an empty string, and the
            ' non-central branch is used.
            oCntHoResult = Convert.ToString(cmd.ExecuteScalar)
            If oCntHoResult = "Y" Then
                ' Central hospitals get a display name built from salutation and name in initial
                ' capitals, with "Dr." when the outer join finds no salutation, so a doctor named
                ' "ABC" without a salutation shows as "Dr. Abc".
                strSQL = "SELECT DOCTOR.DO_CODE,INITCAP(NVL(SALUTATION.SAC_ALIAS,'Dr.')) ||' ' || INITCAP(DOCTOR.DOC_NAME) DOC_NAME,INITCAP(SPECIALITY.SPC_DESC) SPECIALITY "
                strSQL = strSQL & "  FROM  DOCTOR,SPECIALITY,DOCTOR_MULTI ,SALUTATION "
                strSQL = strSQL & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "

                strSQL = strSQL & "          AND DOCTOR.DO_CODE=DOCTOR_MULTI.DO_CODE "
                strSQL = strSQL & "AND DOCTOR.SA_CODE = SALUTATION.SA_CODE(+) "
                ' In the central branch a doctor is listed only when DOCTOR_MULTI links them to
                ' the given hospital code with status 'Y'.
                strSQL = strSQL & "          AND DOCTOR_MULTI.MH_CODE='" & Replace(HoCode, "'", "''") & "' "
                ' Only DocType "A" narrows by speciality type; any other value, including empty,
                ' leaves every speciality type in the result.
                Select Case DocType
                    Case "A"
                        strSQL = strSQL & "  AND SPECIALITY.SPC_TYPE='" & DocType & "' "
                End Select
                strSQL = strSQL & "          AND  DOCTOR_MULTI.DOC_STATUS='Y' "
                ' An empty SearchVal gives LIKE '%%', which matches every non-null doctor name.
                strSQL = strSQL & "          AND (DOC_NAME LIKE '%" & Replace(SearchVal, "'", "''") & "%')"

                strSQL = strSQL & "  ORDER BY  DOC_NAME ASC "
            Else
                ' The non-central branch returns the raw name and SPC_TYPE instead of the
                ' formatted name and speciality description, and does not use HoCode.
                strSQL = "SELECT  DO_CODE, DOC_NAME,SPC_TYPE  "
                strSQL = strSQL & "  FROM  DOCTOR,SPECIALITY  "
                strSQL = strSQL & "  WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE "

                Select Case DocType
                    Case "A"
                        strSQL = strSQL & "  AND SPECIALITY.SPC_TYPE='" & DocType & "' "
                End Select

                strSQL = strSQL & "  AND  DOC_STATUS='Y' "

                strSQL = strSQL & " AND (DOC_NAME LIKE '%" & Replace(SearchVal, "'", "''") & "%')"

                strSQL = strSQL & "  ORDER BY  DOC_NAME ASC "
            End If
            cmd.CommandText = strSQL
            Using dar As OleDbDataReader = cmd.ExecuteReader()
                dresult.Load(dar)
            End Using
            Return dresult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the user's DO_CODE together with the hospital's MHC_SHOWVERI_DRONLY flag, one row
    ''' per matching user and none for an unknown user.
    ''' </summary>
    Public Function GetDrWiseViewStatus(ByVal HoCode As String, ByVal UsCode As String) As DataTable
        Dim dresult As New DataTable
        Dim oAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSQL As String = ""

        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            ' NVL sits inside the scalar subquery, so 'N' replaces only a null flag on an existing
            ' hospital row; an unknown hospital code gives a null column, and more than one
            ' matching hospital row makes the query fail and the method return Nothing.
            strSQL = " SELECT DO_CODE, (SELECT nvl(MHC_SHOWVERI_DRONLY,'N') FROM MULTIHOSPITAL WHERE MH_CODE='" & Replace(Trim(HoCode), "'", "''") & "') " & _
                     "MHC_SHOWVERI_DRONLY FROM USERS WHERE US_CODE='" & Replace(Trim(UsCode), "'", "''") & "'"

            cmd.CommandText = strSQL
            Using dar As OleDbDataReader = cmd.ExecuteReader()
                dresult.Load(dar)
            End Using
            Return dresult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Finds scan results either by procedure and patient (the daybook case) or by bill serial and
    ''' count. A non-blank sPdcode selects the first mode and ignores the bill arguments; otherwise
    ''' ptno and the dates are ignored.
    ''' </summary>
    Public Function GetDataUsingBillNo(ByVal BmcSlno As String, ByVal BmcCnt As String, Optional ByVal sPdcode As String = "", Optional ByVal ptno As String = "", Optional ByVal dFromDate As Date = Nothing, Optional ByVal dToDate As Date = Nothing) As DataTable
        Dim dresult As New DataTable
        Dim oAppSettings As New AppSettings
        Dim cmd As New OleDbCommand
        Dim con As New OleDbConnection
        Dim strSQL As String = ""

        Try
            con.ConnectionString = oAppSettings.GetConnectionString()
            con.Open()
            cmd.Connection = con
            strSQL = " SELECT SCANRESULT.PD_CODE PdCode, "
            strSQL = strSQL & "       SCANRESULT.TSC_PDCODESUB pdsubcode, "
            strSQL = strSQL & "       SCANRESULT.BMC_SLNO BmcSlno, "
            strSQL = strSQL & "       SCANRESULT.BMC_CNT BmcCnt, "
            ' REPTYPE is a constant 'R' on every row, marking these rows as coming from
            ' SCANRESULT.
            strSQL = strSQL & "       'R' REPTYPE, "
            strSQL = strSQL & "       '' BmNo, "
            strSQL = strSQL & "       PRODESCRIPTION.PG_CODE "
            strSQL = strSQL & "  FROM SCANRESULT, PRODESCRIPTION "
            strSQL = strSQL & " WHERE     SCANRESULT.PD_CODE = PRODESCRIPTION.PD_CODE "
            If sPdcode.Trim <> "" Then ' Daybook case
                strSQL = strSQL & "       AND SCANRESULT.PD_CODE = '" & Replace(sPdcode, "'", "''") & "' "
                strSQL = strSQL & "       AND SCANRESULT.PT_NO = '" & Replace(ptno, "'", "''") & "' "
                ' A Date argument left at its default equals Nothing, so the date range is added
                ' only when a from-date is supplied.
                If dFromDate <> Nothing Then
                    ' The range covers whole days from 00:00:00 on the from-date to 23:59:59 on
                    ' the to-date, so from day 5 to day 7 includes three full days.
                    ' Invariant-culture formatting matches the dd/MM/yyyy mask, so the server's
                    ' parse does not depend on the machine's culture.
                    strSQL = strSQL & "   AND SCANRESULT.SCAN_DATE BETWEEN TO_DATE ('" & dFromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00', " & " 'dd/MM/yyyy hh24:mi:ss') "
                    strSQL = strSQL & "  AND TO_DATE ('" & dToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59',  " & " 'dd/MM/yyyy hh24:mi:ss') "
                End If
            Else
                ' Bill serial and count are trimmed before quoting, so padded values from a bar
                ' code still match.
                strSQL = strSQL & "       AND SCANRESULT.BMC_SLNO = '" & Replace(BmcSlno.Trim, "'", "''") & "' "
                strSQL = strSQL & "       AND SCANRESULT.BMC_CNT = '" & Replace(BmcCnt.Trim, "'", "''") & "' "
            End If
            cmd.CommandText = strSQL
            Using dar As OleDbDataReader = cmd.ExecuteReader()
                dresult.Load(dar)
            End Using
            Return dresult
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            con.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active equipment of the category given by Type, sorted by name. With AllData "Y"
    ''' every such machine is listed and PdCode is ignored; any other value keeps only machines
    ''' mapped to PdCode with PROCMARKED 'Y'.
    ''' </summary>
    Public Function GetMachines(ByVal Type As Char, ByVal Filter As String, ByVal PdCode As String, ByVal AllData As Char) As DataTable
        Dim oAppSettings As New AppSettings
        Dim resultdt As New DataTable
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSQL As String = ""
        Try
            connection.ConnectionString = oAppSettings.GetConnectionString()
            connection.Open()
            command.Connection = connection
            If AllData = "Y" Then
                strSQL = " SELECT  "
                strSQL = strSQL & "    A.EQ_CODE,  "
                strSQL = strSQL & "    A.EQ_NAME,  "
                strSQL = strSQL & "    A.EQ_MANUFACTURER,   "
                strSQL = strSQL & "    A.EQ_STATUS,  "
                strSQL = strSQL & "    A.HRSDURATION,  "
                strSQL = strSQL & "    A.MINSDURATION, "
                strSQL = strSQL & "    B.CATEGORY, "
                strSQL = strSQL & "    B.EQ_TYPE_CODE, "
                strSQL = strSQL & "    B.EQ_TYPE "
                strSQL = strSQL & "FROM EQUIPMENTS  A,  EQUIPMENT_TYPES B "
                strSQL = strSQL & "WHERE  "
                strSQL = strSQL & "    A.EQ_TYPE_CODE=B.EQ_TYPE_CODE "
                strSQL = strSQL & "    AND  A.EQ_STATUS='Y' "
                strSQL = strSQL & "    AND  B.CATEGORY ='" & Replace(Type, "'", "''") & "' "
                ' Both the column and the filter are upper-cased, so a filter of "ct" matches "CT
                ' SCAN 1".
                If Filter <> "" Then
                    strSQL = strSQL & "       AND UPPER(A.EQ_NAME) LIKE '%" & Replace(Filter.ToUpper, "'", "''") & "%' "
                End If
                strSQL = strSQL & " order by A.EQ_NAME  "
            Else
                strSQL = " SELECT   "
                strSQL = strSQL & "    A.EQ_CODE,   "
                strSQL = strSQL & "    A.EQ_NAME,   "
                strSQL = strSQL & "    A.EQ_MANUFACTURER,    "
                strSQL = strSQL & "    A.EQ_STATUS,   "
                strSQL = strSQL & "    A.HRSDURATION,   "
                strSQL = strSQL & "    A.MINSDURATION,  "
                strSQL = strSQL & "    B.CATEGORY,  "
                strSQL = strSQL & "    B.EQ_TYPE_CODE,  "
                strSQL = strSQL & "    B.EQ_TYPE  "
                strSQL = strSQL & "FROM EQUIPMENTS  A,  EQUIPMENT_TYPES B ,EQUIPMENT_PROCEDUREMAPPING C "
                strSQL = strSQL & "WHERE   "
                strSQL = strSQL & "    A.EQ_TYPE_CODE=B.EQ_TYPE_CODE  "
                strSQL = strSQL & "    AND  A.EQ_STATUS='Y'  "
                strSQL = strSQL & "    AND  B.CATEGORY ='" & Replace(Type, "'", "''") & "'  "
                strSQL = strSQL & "    and A.EQ_CODE=C.EQ_CODE "
                ' The inner join to EQUIPMENT_PROCEDUREMAPPING drops machines without a marked
                ' mapping for this procedure; a machine mapped more than once would appear once
                ' per mapping row.
                strSQL = strSQL & "    and C.PD_CODE='" & Replace(PdCode.Trim(), "'", "''") & "' and C.PROCMARKED='Y' "
                If Filter <> "" Then
                    strSQL = strSQL & "       AND UPPER(A.EQ_NAME) LIKE '%" & Replace(Filter.ToUpper, "'", "''") & "%' "
                End If
                strSQL = strSQL & " order by A.EQ_NAME  "
            End If

            command.CommandText = strSQL
            Using datareader As OleDbDataReader = command.ExecuteReader()
                resultdt.Load(datareader)
            End Using
            connection.Close()
            Return resultdt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Loads the label data for one bill line: patient name, radiology order number, patient
    ''' number, doctor name, procedure description and bill date, returning one row per BILLDETL row
    ''' with that serial and count.
    ''' </summary>
    Public Function GetBarCodeDataForRadiology(ByVal BmcSlno As String, ByVal BmcCnt As String) As DataTable
        Dim oAppSettings As New AppSettings
        Dim resultdt As New DataTable
        Dim command As New OleDbCommand
        Dim connection As New OleDbConnection
        Dim strSQL As String = ""
        Try
            connection.ConnectionString = oAppSettings.GetConnectionString()
            connection.Open()
            command.Connection = connection

            ' The salutation alias is prefixed to the upper-cased name; Oracle treats a null in ||
            ' as empty, so a missing salutation leaves just the name.
            strSQL = " SELECT (SELECT UPPER (SALUTATION.SAC_ALIAS) "
            strSQL = strSQL & "          FROM salutation "
            strSQL = strSQL & "         WHERE salutation.sa_code = PATIENT.SA_CODE) "
            strSQL = strSQL & "       || UPPER (PATIENT.PTC_PTNAME) "
            strSQL = strSQL & "          AS PatName, "
            strSQL = strSQL & "       BILLDETL.BDC_RADORDERNO, "
            strSQL = strSQL & "       BILLMAST.PT_NO, "
            strSQL = strSQL & "       (SELECT UPPER (SALUTATION.SAC_ALIAS) "
            strSQL = strSQL & "          FROM salutation "
            strSQL = strSQL & "         WHERE salutation.sa_code = DOCTOR.SA_CODE) "
            strSQL = strSQL & "       || UPPER (DOCTOR.DOC_NAME) "
            strSQL = strSQL & "          DocName, "
            ' The bill date comes back as dd/MM/yyyy text rather than as a date value.
            strSQL = strSQL & "       UPPER (PRodescription.PDC_DESC) PdDesc, to_char(BILLMAST.BMD_DATE,'dd/MM/yyyy') BillDate "
            strSQL = strSQL & "  FROM BILLMAST, "
            strSQL = strSQL & "       BILLDETL, "
            strSQL = strSQL & "       PRodescription, "
            strSQL = strSQL & "       DOCTOR, "
            strSQL = strSQL & "       PATIENT "
            ' The outer joins keep the bill line when the bill has no doctor or no patient record;
            ' those name columns are then null or hold only the prefix.
            strSQL = strSQL & " WHERE     BILLMAST.DO_CODE = DOCTOR.DO_CODE(+) "
            strSQL = strSQL & "       AND BILLMAST.BMC_SLNO = BILLDETL.BMC_SLNO "
            strSQL = strSQL & "       AND BILLDETL.PD_CODE = PRODESCRIPTION.PD_CODE "
            strSQL = strSQL & "       AND BILLMAST.PT_NO = PATIENT.PT_NO(+) "
            strSQL = strSQL & "       AND BILLDETL.BMC_SLNO = '" & Replace(BmcSlno.Trim, "'", "''") & "' "
            strSQL = strSQL & "       AND BILLDETL.BMC_CNT = '" & Replace(BmcCnt.Trim, "'", "''") & "' "

            command.CommandText = strSQL
            Using datareader As OleDbDataReader = command.ExecuteReader()
                resultdt.Load(datareader)
            End Using
            connection.Close()
            Return resultdt
        Catch ex As Exception
            oAppSettings.SaveTextToFile("Method : " + System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name + " : " & System.Reflection.MethodInfo.GetCurrentMethod().Name.ToString() + " , Exception: " & ex.Message & " Exception Path : " & Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            command.Dispose()
            connection.Dispose()
        End Try
    End Function

End Class
