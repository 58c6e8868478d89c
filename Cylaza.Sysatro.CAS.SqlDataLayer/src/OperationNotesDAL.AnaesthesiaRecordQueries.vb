' Reads anaesthesia records, their child detail lists and the master lookup lists, and deletes a
' whole record, all against an Oracle-style schema through OleDb. Each method opens its own
' connection from AppSettings and refreshes the shared sClinicalUser field, which prefixes most
' table names. It then builds one SQL string and loads the reader into a DataTable, or runs a set
' of deletes inside a transaction. Record queries are always limited to the patient and the HoCode
' value held in the ASP.NET session. Master lookups return only rows whose status is 'Y'. Any
' exception is logged through SaveTextToFile, and the method returns Nothing, or False for the
' delete.
Imports System
Imports System.Data
Imports System.Data.OleDb

Imports Cylaza.Sysatro.CAS.Core
Imports Cylaza.Sysatro.CAS.Core.Clinical

Partial Public Class OperationNotesDAL

#Region "Anaesthesia notes"

    ''' <summary>
    ''' Returns anaesthesia record headers for a patient, each joined to its theatre description. If
    ''' An_code is passed as 0, it is first resolved to the patient's highest AN_CODE for DoCode.
    ''' For example, if that doctor has codes 4 and 9 for the patient, An_code becomes 9 and only
    ''' record 9 is returned. If nothing matches, nvl yields 0, so the AN_CODE filter is skipped and
    ''' every matching record for the patient is returned.
    ''' </summary>
    Public Function GetAnaesthesiaRecord(ByVal PatientNo As String, ByVal An_code As Long, Optional ByVal DoCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal VisitNo As String = "") As DataTable

        Dim DtTable As New DataTable
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim odbCon As New OleDbConnection
        Dim sbSQL As String = ""
        Dim AppSet As New AppSettings

        Try
            odbCon.ConnectionString = AppSet.GetConnectionString()
            odbCon.Open()
            sqlCommand.Connection = odbCon

            ' sClinicalUser is a class-level field that every method here overwrites before use.
            ' It is placed directly in front of table names with no separator added, so it must
            ' carry whatever qualifier the schema needs.
            sClinicalUser = AppSet.GetClinicalUser

            If An_code = 0 Then
                sbSQL = "select nvl(max(AN_CODE),0) MaxSlNo from " & sClinicalUser & "ANASTHASIARECORD WHERE PT_NO='" & Replace(PatientNo, "'", "''") & "' and do_code='" & Replace(DoCode, "'", "''") & "'"
                sqlCommand.CommandText = sbSQL
                ' ExecuteScalar returns an Object that is converted to Long on assignment. The nvl
                ' in the query ensures a number comes back rather than DBNull.
                An_code = sqlCommand.ExecuteScalar
            End If
            sbSQL = " SELECT AN_CODE,PT_NO,IP_NO,DO_CODE,ANASTHASIARECORD.DP_CODE,ANASTHASIARECORD.US_CODE,ANASTHASIARECORD.AN_DATE,ANASTHASIARECORD.EDT_DATE,ANASTHASIARECORD.ORNO,NPOSTATUS,PHSTATUS,AN_TIMEFROM,AN_TIMETO,INCISION,ECG,NIBP,"
            sbSQL += " ARTBP,PULSE,PNS,VENTILATOR,TIDALVOLUME,FREQUENCY,PO_CODE,FLUIDS,TORNIQUET,LARYNGOSCOPY,AIRWAY_PACK,REGIONAL_DETAILS,BLOODLOSS,"
            sbSQL += " DURSURGERY,DURANAESTHASIA,SPECIALINSTRUCT,INTRAOP_INVEST,INTRAOP_COURSE,DURSURGERY_UNIT,DURANAESTHASIA_UNIT,BLOOD_UNIT,AN_MEDICINE,THEATRE.THC_DESC "
            ' The (+) marks an Oracle outer join, so a record with no matching theatre row is
            ' still returned with THC_DESC null. THEATRE is named without the sClinicalUser
            ' prefix.
            sbSQL &= " from " & sClinicalUser & "ANASTHASIARECORD,THEATRE where ANASTHASIARECORD.ORNO=THEATRE.TH_CODE(+) and  "
            ' Reading HoCode needs a live HTTP request with session state. The catch block also
            ' reads HttpContext.Current.Request.
            sbSQL += " PT_NO='" & Replace(PatientNo, "'", "''") & "' and ARC_MHCODE='" & Replace(CStr(System.Web.HttpContext.Current.Session.Item("HoCode")), "'", "''") & "' "

            ' A positive code, whether passed in or found by the max query, narrows the result to
            ' that one record.
            If An_code > 0 Then
                sbSQL += "and AN_CODE=" & An_code & " "
            End If
            If DoCode <> "" Then
                sbSQL += "and DO_CODE='" & Replace(DoCode, "'", "''") & "' "
            End If
            If IpNo <> "" Then
                sbSQL += " And IP_NO='" & Replace(IpNo, "'", "''") & "' "
            End If
            If VisitNo <> "" Then
                sbSQL += " And VSC_SLNO='" & Replace(VisitNo, "'", "''") & "' "
            End If
            sqlCommand.CommandText = sbSQL
            ' DataTable.Load reads every row, and the Using block disposes the reader before the
            ' table is returned.
            Using DrDetails As OleDbDataReader = (sqlCommand.ExecuteReader)
                DtTable.Load(DrDetails)
            End Using
            Return DtTable
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Finally runs after either Return, so the command and connection are disposed on both
            ' the success and failure paths.
            sqlCommand.Dispose()
            odbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns one child list of an anaesthesia record, chosen by AnType. SU gives surgeon
    ''' assistants with SURGASST=2 and AS gives anaesthesiologists. AN gives anaesthesia types, PR
    ''' gives procedures from surmast, IM gives airway items with their size, IV gives IV access
    ''' items, and RE gives regional entries. Any other AnType leaves sbSQL empty, so ExecuteReader
    ''' throws on the empty command text and the method returns Nothing through the catch.
    ''' </summary>
    Public Function GetAnaesthesiaRecordDetails(ByVal AnType As String, ByVal AnCode As Long) As DataTable

        Dim DtTable As New DataTable
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim odbCon As New OleDbConnection
        Dim sbSQL As String = ""
        Dim AppSet As New AppSettings

        Try
            odbCon.ConnectionString = AppSet.GetConnectionString()
            odbCon.Open()
            sqlCommand.Connection = odbCon
            sClinicalUser = AppSet.GetClinicalUser
            If AnType = "SU" Then
                ' An_Code is compared with a quoted literal, which relies on the database
                ' converting types implicitly. The columns are aliased DO_CODE and DOC_NAME so
                ' that SU and AS return the same shape.
                sbSQL = "select asst_code DO_CODE,asst_name DOC_NAME from  " & sClinicalUser & "ANASTHESIA_surgeon where An_Code='" & AnCode & "' and SURGASST=2 "
            ElseIf AnType = "AS" Then
                sbSQL = "select aneasth_code DO_CODE,aneasth_name DOC_NAME from  " & sClinicalUser & "ANESTHESIA_Anesthesiologist where An_Code='" & AnCode & "' "
            ElseIf AnType = "AN" Then
                ' ANASTHESIA holds the descriptions, and ANESTHESIA_ANESTHESIA links them to the
                ' record by AS_CODE.
                sbSQL = "select ANASTHESIA.AS_CODE,AS_DESC from  " & sClinicalUser & "ANESTHESIA_ANESTHESIA," & sClinicalUser & "ANASTHESIA "
                sbSQL += " where ANESTHESIA_ANESTHESIA.AS_CODE=ANASTHESIA.AS_CODE and An_Code='" & AnCode & "'"
            ElseIf AnType = "PR" Then
                sbSQL = " SELECT SURMAST.SR_CODE, SURMAST.SRC_DESC "
                ' surmast is named without the sClinicalUser prefix.
                sbSQL += "  FROM " & sClinicalUser & "ANASTHESIA_PROCEDURE, surmast "
                sbSQL += " WHERE ANASTHESIA_PROCEDURE.SR_CODE = SURMAST.SR_CODE "
                sbSQL += "       AND ANASTHESIA_PROCEDURE.An_Code = '" & AnCode & "' "
            ElseIf AnType = "IM" Then
                sbSQL = "select ANASTHESIA_AirwayMAST.Ai_CODE, ANASTHESIA_AirwayMAST.Ai_DESC,AI_SIZE from  " & sClinicalUser & "ANASTHESIA_AirwayMAST," & sClinicalUser & "ANASTHESIA_Airway "
                sbSQL += " where ANASTHESIA_AirwayMAST.Ai_CODE=ANASTHESIA_Airway.Ai_CODE and An_Code='" & AnCode & "'"
            ElseIf AnType = "IV" Then
                ' In this join the child table's key column is IV_ACODE, not IV_CODE.
                sbSQL = "select ANASTHESIA_IVAccessMAST.IV_DESC,ANASTHESIA_IVAccessMAST.IV_CODE from  " & sClinicalUser & "ANASTHESIA_IVAccessMAST," & sClinicalUser & "ANASTHESIA_IVAccess "
                sbSQL += " where ANASTHESIA_IVAccessMAST.IV_CODE=ANASTHESIA_IVAccess.IV_ACODE and An_Code='" & AnCode & "'"
            ElseIf AnType = "RE" Then
                ' RegionalMAST is joined twice, under aliases A and B, because each regional row
                ' points to two master rows. A describes RE_CODETECH and B describes RE_CODEMED,
                ' and the aliases keep the two descriptions and codes in separate columns.
                sbSQL = "select A.re_DESC RE_DESCTECH,B.re_DESC RE_DESCMED, A.re_CODE RE_CODETECH, B.re_CODE RE_CODEMED from "
                sbSQL += "" & sClinicalUser & "ANASTHESIA_Regional," & sClinicalUser & "ANASTHESIA_RegionalMAST a," & sClinicalUser & "ANASTHESIA_RegionalMAST B"
                sbSQL += " where A.re_CODE=ANASTHESIA_Regional.RE_CODETECH and "
                sbSQL += " B.re_CODE=ANASTHESIA_Regional.RE_CODEMED and  An_Code='" & AnCode & "'"
            End If

            sqlCommand.CommandText = sbSQL
            Using DrDetails As OleDbDataReader = (sqlCommand.ExecuteReader)
                DtTable.Load(DrDetails)
            End Using
            Return DtTable
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            odbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Lists active airway master items ordered by description, optionally filtered by a
    ''' case-insensitive substring. For example, sWord "lma" becomes like '%LMA%' against
    ''' upper(Ai_DESC). An empty or Nothing sWord skips the filter, because VB compares Nothing as
    ''' equal to "".
    ''' </summary>
    Public Function GetAnasthesiaAirwayMast(ByVal sWord As String) As DataTable
        Dim dtResult As DataTable
        Dim AppSettings As New AppSettings
        Dim objSqlCon As New OleDbConnection
        Dim objSqlCmd As New OleDbCommand
        Dim sSql As String

        dtResult = New DataTable
        Try

            sClinicalUser = AppSettings.GetClinicalUser
            objSqlCon.ConnectionString = AppSettings.GetConnectionString()
            objSqlCon.Open()
            objSqlCmd.Connection = objSqlCon

            sSql = "Select Ai_CODE, Ai_DESC from " & sClinicalUser & "ANASTHESIA_AirwayMAST where Ai_STATUS = 'Y' "
            If sWord <> "" Then
                ' Quotes are doubled after upper-casing so the word stays inside the SQL literal.
                sSql += "AND upper(Ai_DESC) like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If
            sSql += " order by Ai_DESC"
            objSqlCmd.CommandText = sSql

            Using drObj As OleDbDataReader = objSqlCmd.ExecuteReader()
                dtResult.Load(drObj)
            End Using
            ' The connection is closed here on success, and Finally still disposes it on every
            ' path.
            objSqlCon.Close()
            Return dtResult
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objSqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active IV access master items with the same optional substring filter as the airway
    ''' list. The description comes as the first column and the code as the second.
    ''' </summary>
    Public Function GetAnasthesiaIVAccessMast(ByVal sWord As String) As DataTable
        Dim dtResult As DataTable
        Dim AppSettings As New AppSettings
        Dim objSqlCon As New OleDbConnection
        Dim objSqlCmd As New OleDbCommand
        Dim sSql As String

        dtResult = New DataTable
        Try

            sClinicalUser = AppSettings.GetClinicalUser
            objSqlCon.ConnectionString = AppSettings.GetConnectionString()
            objSqlCon.Open()
            objSqlCmd.Connection = objSqlCon

            sSql = "select IV_DESC,IV_CODE from " & sClinicalUser & "ANASTHESIA_IVAccessMAST where IV_STATUS='Y' "

            If sWord <> "" Then
                sSql += "AND upper(IV_DESC) like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If
            sSql += " order by IV_DESC"
            objSqlCmd.CommandText = sSql

            Using drObj As OleDbDataReader = objSqlCmd.ExecuteReader()
                dtResult.Load(drObj)
            End Using
            objSqlCon.Close()
            Return dtResult
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objSqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists active regional master items whose re_type equals sType exactly, with the same
    ''' optional substring filter on re_DESC. The RE branch of GetAnaesthesiaRecordDetails resolves
    ''' both of its codes against this same master table.
    ''' </summary>
    Public Function GetAnasthesiaRegionalMast(ByVal sType As String, ByVal sWord As String) As DataTable
        Dim dtResult As DataTable
        Dim AppSettings As New AppSettings
        Dim objSqlCon As New OleDbConnection
        Dim objSqlCmd As New OleDbCommand
        Dim sSql As String

        dtResult = New DataTable
        Try

            sClinicalUser = AppSettings.GetClinicalUser
            objSqlCon.ConnectionString = AppSettings.GetConnectionString()
            objSqlCon.Open()
            objSqlCmd.Connection = objSqlCon

            sSql = "select re_DESC,re_CODE from " & sClinicalUser & "ANASTHESIA_RegionalMAST where re_STATUS='Y' and re_type='" & Replace(sType, "'", "''") & "'  "
            If sWord <> "" Then
                sSql += "AND upper(re_DESC) like '%" & sWord.ToUpper().Replace("'", "''") & "%'"
            End If
            sSql += " order by re_DESC"
            objSqlCmd.CommandText = sSql

            Using drObj As OleDbDataReader = objSqlCmd.ExecuteReader()
                dtResult.Load(drObj)
            End Using
            objSqlCon.Close()
            Return dtResult
        Catch ex As Exception
            AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            objSqlCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists a patient's anaesthesia records with the doctor's name, newest first. OPIP "OP" keeps
    ''' only rows that have a visit number, and "IP" keeps only rows that have an inpatient number.
    ''' Any other OPIP adds neither condition. These conditions are ANDed with the optional DoCode,
    ''' IpNo and VisitNo filters.
    ''' </summary>
    Public Function GetAnaesthesiaRecordDate(ByVal PatientNo As String, Optional ByVal DoCode As String = "", Optional ByVal IpNo As String = "", Optional ByVal VisitNo As String = "", Optional ByVal OPIP As String = "") As DataTable
        Dim DtTable As New DataTable
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim odbCon As New OleDbConnection()
        Dim sbSQL As String = ""
        Dim AppSet As New AppSettings

        Try
            odbCon.ConnectionString = AppSet.GetConnectionString()
            odbCon.Open()
            sqlCommand.Connection = odbCon

            sClinicalUser = AppSet.GetClinicalUser
            ' DO_CODE and US_CODE are qualified with the table name because DO_CODE also exists in
            ' DOCTOR through the join.
            sbSQL = " SELECT AN_CODE,PT_NO,IP_NO,ANASTHASIARECORD.DO_CODE,DP_CODE,ANASTHASIARECORD.US_CODE,AN_DATE,EDT_DATE,ORNO,NPOSTATUS,PHSTATUS,AN_TIMEFROM,AN_TIMETO,INCISION,ECG,NIBP,"
            sbSQL += " ARTBP,PULSE,PNS,VENTILATOR,TIDALVOLUME,FREQUENCY,PO_CODE,FLUIDS,TORNIQUET,LARYNGOSCOPY,AIRWAY_PACK,REGIONAL_DETAILS,BLOODLOSS,"
            sbSQL += " DURSURGERY,DURANAESTHASIA,SPECIALINSTRUCT,INTRAOP_INVEST,INTRAOP_COURSE,DURSURGERY_UNIT,DURANAESTHASIA_UNIT,BLOOD_UNIT,AN_MEDICINE,DOC_NAME "
            sbSQL &= " from " & sClinicalUser & "ANASTHASIARECORD,DOCTOR where "
            sbSQL += " PT_NO='" & Replace(PatientNo, "'", "''") & "' and ARC_MHCODE='" & Replace(CStr(System.Web.HttpContext.Current.Session.Item("HoCode")), "'", "''") & "' "
            ' The outer join keeps records whose doctor code has no DOCTOR row, and DOC_NAME is
            ' then null.
            sbSQL += " and ANASTHASIARECORD.do_code=doctor.do_code(+) "
            If DoCode <> "" Then
                sbSQL += "and ANASTHASIARECORD.DO_CODE='" & Replace(DoCode, "'", "''") & "' "
            End If
            If IpNo <> "" Then
                sbSQL += " And IP_NO='" & Replace(IpNo, "'", "''") & "' "
            End If
            If VisitNo <> "" Then
                sbSQL += " And VSC_SLNO='" & Replace(VisitNo, "'", "''") & "' "
            End If
            If OPIP = "OP" Then
                sbSQL += " And VSC_SLNO is not null "
            End If
            If OPIP = "IP" Then
                sbSQL += " And IP_NO is not null "
            End If

            ' Descending AN_date makes the first row the most recent record.
            sbSQL += " Order by AN_date desc"
            sqlCommand.CommandText = sbSQL
            Using DrDetails As OleDbDataReader = (sqlCommand.ExecuteReader)
                DtTable.Load(DrDetails)
            End Using
            Return DtTable
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            odbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all active patient-position master rows ordered by description. It takes no filter.
    ''' </summary>
    Public Function GetAnaesthesiaRecordPosition() As DataTable
        Dim DtTable As New DataTable
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim odbCon As New OleDbConnection
        Dim sbSQL As String = ""
        Dim AppSet As New AppSettings

        Try
            odbCon.ConnectionString = AppSet.GetConnectionString()
            odbCon.Open()
            sqlCommand.Connection = odbCon
            sClinicalUser = AppSet.GetClinicalUser
            sbSQL = " Select PO_DESC,PO_CODE from " & sClinicalUser & "ANASTHESIA_PositionMAST where PO_status='Y' order by PO_DESC"
            sqlCommand.CommandText = sbSQL
            Using DrDetails As OleDbDataReader = (sqlCommand.ExecuteReader)
                DtTable.Load(DrDetails)
            End Using
            Return DtTable
        Catch ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            odbCon.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes one anaesthesia record inside a single transaction. The seven child tables that
    ''' GetAnaesthesiaRecordDetails reads are cleared first, then the ANASTHASIARECORD header. The
    ''' method returns True only after the commit. A code with no rows deletes nothing and still
    ''' returns True.
    ''' </summary>
    Public Function DeleteAnesthesiaRecord(ByVal nAnasthCode As Long) As Boolean
        Dim sbSQL As String = ""
        ' dbTrans stays Nothing if Open or BeginTransaction fails, which is why the catch block
        ' checks it before rolling back.
        Dim dbTrans As OleDbTransaction
        Dim AppSet As New AppSettings
        Dim sqlCommand As New OleDb.OleDbCommand
        Dim odbCon As New OleDbConnection
        Try
            odbCon.ConnectionString = AppSet.GetConnectionString()
            odbCon.Open()
            sqlCommand.Connection = odbCon
            dbTrans = odbCon.BeginTransaction
            ' ADO.NET requires a command on a connection with a pending transaction to be enlisted
            ' in it; otherwise ExecuteNonQuery throws.
            sqlCommand.Transaction = dbTrans
            sClinicalUser = AppSet.GetClinicalUser
            ' Delete Anaesthesia record data
            sbSQL = "delete from " & sClinicalUser & "ANASTHESIA_surgeon where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            sbSQL = "delete from " & sClinicalUser & "ANESTHESIA_Anesthesiologist where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            sbSQL = "delete from " & sClinicalUser & "ANESTHESIA_ANESTHESIA where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()


            sbSQL = "delete from " & sClinicalUser & "ANASTHESIA_Airway where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            sbSQL = "delete from " & sClinicalUser & "ANASTHESIA_IVAccess where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            sbSQL = "delete from " & sClinicalUser & "ANASTHESIA_Regional where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            sbSQL = "delete from " & sClinicalUser & "ANASTHESIA_PROCEDURE where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            ' The header is removed last, after every child row for the same AN_CODE, so any
            ' constraint that references it is already satisfied.
            sbSQL = "delete from " & sClinicalUser & "ANASTHASIARECORD where AN_CODE =" & nAnasthCode & ""
            sqlCommand.CommandText = sbSQL
            sqlCommand.ExecuteNonQuery()

            ' Nothing is committed until all eight deletes have succeeded.
            dbTrans.Commit()
            odbCon.Close()
            Return True
        Catch ex As Exception
            ' The rollback undoes any child deletes already run, so a failure partway through
            ' leaves the record whole.
            If dbTrans IsNot Nothing Then dbTrans.Rollback()
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            sqlCommand.Dispose()
            odbCon.Dispose()
        End Try
    End Function

#End Region

End Class
