' Reads lookup lists and hospital insurance policies from an Oracle database through OleDb, and
' saves a policy with its beneficiary rows in one transaction. Each method opens its own
' connection from AppSettings.GetConnectionString, binds values to positional ? markers and
' disposes the command and connection in Finally. The lookup and list methods load their results
' into a DataTable. InsertHospInsurance updates or creates the master row, then deletes, updates
' or inserts each detail row and writes an APPLOG entry for each one, committing only if no step
' throws. Failures are logged through AppSettings.SaveTextToFile and reach the caller as Nothing.
Imports Cylaza.Sysatro.CAS.Core
Imports System
Imports System.Data
Imports System.Data.OleDb
Imports System.Web

Partial Public Class InsuranceDAL

#Region " Private Variables "
#End Region

    ''' <summary>
    ''' Appends one text parameter to the command. OleDb binds parameters by position, not by name,
    ''' so the empty name is ignored and the call order must match the order of ? markers in
    ''' CommandText. Convert.ToString turns Nothing into an empty string and numbers into their
    ''' text, so numeric values such as premium and limit are sent as VarChar and the database
    ''' converts them.
    ''' </summary>
    Private Shared Sub AddText(ByVal cmd As OleDbCommand, ByVal value As Object)
        Dim p As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
        p.Value = Convert.ToString(value)
        cmd.Parameters.Add(p)
    End Sub

    ''' <summary>
    ''' Returns active specialities as the columns Descr and Code, sorted by capitalised
    ''' description. A NULL status counts as inactive through nvl(...,'N'). Any failure returns
    ''' Nothing after logging, so callers must test for Nothing rather than for an empty table.
    ''' </summary>
    Public Function GetSpeciality(ByVal Sword As String) As DataTable
        Dim appSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Try
            myConnection.ConnectionString = appSettings.GetConnectionString
            myConnection.Open()

            'Get the logged in  User from encrtypted cookie
            sClinicalUser = appSettings.GetClinicalUser()

            myCommand.Connection = myConnection

            sSQL = sSQL & " SELECT Initcap(Spc_Desc) Descr,  SP_CODE Code FROM Speciality"
            sSQL = sSQL & " WHERE nvl(SPC_STATUS,'N')='Y'   "
            ' A Nothing or empty Sword leaves the filter off and returns every active speciality.
            ' Otherwise the match is a case-insensitive substring: Sword "card" becomes the
            ' pattern %CARD% and is compared against UPPER(Spc_Desc).
            If Not IsNothing(Sword) Then
                If Sword.Length > 0 Then
                    sSQL = sSQL & " AND UPPER(Spc_Desc) like ?"
                    Dim pWord As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    pWord.Value = "%" & Sword.ToUpper() & "%"
                    myCommand.Parameters.Add(pWord)
                End If
            End If
            sSQL = sSQL & "  order by Initcap(Spc_Desc)  "
            myCommand.CommandText = sSQL
            ' dt.Load reads every row, and the Using block closes the reader before the connection
            ' is closed.
            Using reader As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(reader)
            End Using
            myConnection.Close()
            Return dt
        Catch ex As Exception
            ' The log entry reads HttpContext.Current.Request.RawUrl, so this catch block expects
            ' to run during a web request. The exception is not rethrown, and the caller only sees
            ' Nothing.
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns active relations with their code, capitalised description, alias, status and
    ''' relation type. The search works as in GetSpeciality, but the result is capped at 50 rows.
    ''' </summary>
    Public Function GetRelation(ByVal Sword As String) As DataTable
        Dim appSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sWhere As String = ""
        Try
            myConnection.ConnectionString = appSettings.GetConnectionString
            myConnection.Open()

            'Get the logged in  User from encrtypted cookie
            sClinicalUser = appSettings.GetClinicalUser()

            myCommand.Connection = myConnection

            sSQL = sSQL & "  SELECT RE_CODE,INITCAP(REC_DESC) REC_DESC,REC_ALIAS,REC_STATUS,REC_RELATIONTYPE "
            sSQL = sSQL & "  FROM RELATION "
            sSQL = sSQL & "  WHERE NVL(REC_STATUS,'N')='Y' "
            If Not IsNothing(Sword) Then
                If Sword.Length > 0 Then
                    sSQL = sSQL & " AND UPPER(REC_DESC) like ?"
                    Dim pWord As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    pWord.Value = "%" & Sword.ToUpper() & "%"
                    myCommand.Parameters.Add(pWord)
                End If
            End If
            sSQL = sSQL & "  ORDER BY REC_DESC  "
            ' Oracle assigns ROWNUM before ORDER BY is applied in the same query, so the sorted
            ' query is wrapped and the limit is applied outside it. The result is therefore the
            ' first 50 relations in description order, not an arbitrary 50. The ? marker stays
            ' inside the subquery, so the single parameter still lines up.
            sSQL = "SELECT * FROM (" & sSQL & ") WHERE ROWNUM <= 50"
            myCommand.CommandText = sSQL
            Using reader As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(reader)
            End Using
            myConnection.Close()
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a policy master row and its beneficiary rows as one transaction and returns the same
    ''' DTO, with HIC_SLNO filled in when a new master is created. It returns Nothing after rollback
    ''' and logging if any statement throws. Because the transaction is set on myCommand, every
    ''' statement below reuses that command to stay inside it.
    ''' </summary>
    Public Function InsertHospInsurance(ByVal _InsHospitalDto As InsuranceHospitalDto) As InsuranceHospitalDto
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim myTrans As OleDbTransaction = Nothing
        Dim appSettings As New AppSettings
        Dim rows As Integer = 0
        Dim delCnt As Integer = 0
        Dim sSQL As String
        Try
            myConnection.ConnectionString = appSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection
            ' BeginTransaction must follow Open. myTrans stays Nothing if opening fails, and the
            ' catch block checks for that before rolling back.
            myTrans = myConnection.BeginTransaction
            myCommand.Transaction = myTrans

            ' The master is first updated by HIC_SLNO and MH_CODE. A zero row count signals that
            ' no such master exists and one must be inserted. HID_EDDATE takes the database time,
            ' not the client's.
            sSQL = "UPDATE HOSPINSURANCEMAST SET "
            sSQL = sSQL & " INC_INSUNIQUE =?,"
            sSQL = sSQL & " HIC_POLICYNO =?,"
            sSQL = sSQL & " HIC_BENEFICIARY=?,"
            sSQL = sSQL & " HIC_ADD1=?,"
            sSQL = sSQL & " HIC_ADD2=?,"
            sSQL = sSQL & " HIC_ADD3=?,"
            sSQL = sSQL & " HIC_ADD4=?,"
            sSQL = sSQL & " HIN_PREMIUM=?,"
            sSQL = sSQL & " HIN_MAXLIMIT=?,"
            sSQL = sSQL & " US_CODE=?,"
            sSQL = sSQL & " HID_EDDATE=SYSDATE,"
            sSQL = sSQL & " HIC_CANCEL=?,  "
            sSQL = sSQL & " HIC_MOBILE=?,  "
            sSQL = sSQL & " HIC_REMARKS=?  "
            sSQL = sSQL & "   WHERE HIC_SLNO=?  "
            sSQL = sSQL & "   AND MH_CODE=?  "
            ' Parameters follow the ? order of the UPDATE: the thirteen SET values, then HIC_SLNO
            ' and MH_CODE for the WHERE clause. The DTO field HIC_PHONE feeds the HIC_MOBILE
            ' column.
            AddText(myCommand, _InsHospitalDto.INSUNIQUE)
            AddText(myCommand, _InsHospitalDto.HIC_POLICYNO)
            Dim p2_0 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            ' Text fields are trimmed before binding. A Nothing beneficiary, address line or
            ' remark throws NullReferenceException here, which rolls back the transaction.
            p2_0.Value = _InsHospitalDto.HIC_BENEFICIARY.Trim().Trim()
            myCommand.Parameters.Add(p2_0)
            Dim p2_00 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            p2_00.Value = _InsHospitalDto.HIC_ADD1.Trim().Trim()
            myCommand.Parameters.Add(p2_00)
            Dim p2_01 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            p2_01.Value = _InsHospitalDto.HIC_ADD2.Trim().Trim()
            myCommand.Parameters.Add(p2_01)
            Dim p2_02 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            p2_02.Value = _InsHospitalDto.HIC_ADD3.Trim().Trim()
            myCommand.Parameters.Add(p2_02)
            Dim p2_03 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            p2_03.Value = _InsHospitalDto.HIC_ADD4.Trim().Trim()
            myCommand.Parameters.Add(p2_03)
            AddText(myCommand, _InsHospitalDto.HIN_PREMIUM)
            AddText(myCommand, _InsHospitalDto.HIN_MAXLIMIT)
            AddText(myCommand, _InsHospitalDto.US_CODE)
            AddText(myCommand, _InsHospitalDto.HIC_CANCEL)
            AddText(myCommand, _InsHospitalDto.HIC_PHONE)
            Dim p2_04 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
            p2_04.Value = _InsHospitalDto.HIC_REMARKS.Trim().Trim()
            myCommand.Parameters.Add(p2_04)
            AddText(myCommand, _InsHospitalDto.HIC_SLNO)
            AddText(myCommand, _InsHospitalDto.MH_CODE)
            myCommand.CommandText = sSQL
            rows = myCommand.ExecuteNonQuery
            If rows = 0 Then
                ' When no master matched, a new serial is requested from
                ' FN_HOSPINSURANCEMAST_SLNO. The current year is passed as a quoted literal and
                ' Session("HoCode") as the bound value, so the session value must be set or
                ' ToString throws.
                sSQL = " select FN_HOSPINSURANCEMAST_SLNO('" & (Date.Now.Year) & "',?) from DUAL "
                myCommand.Parameters.Clear()
                AddText(myCommand, HttpContext.Current.Session("HoCode").ToString())
                myCommand.CommandText = sSQL
                ' The new serial is written back into the DTO, so the detail statements below and
                ' the caller both use it. An empty result aborts the save.
                _InsHospitalDto.HIC_SLNO = CType(myCommand.ExecuteScalar(), String)
                If _InsHospitalDto.HIC_SLNO = "" Then
                    Throw New Exception(" NOT GETTING HIC_SLNO FROM  FN_HOSPINSURANCEMAST_SLNO ")
                End If

                ' The INSERT lists 18 columns. HID_DATE and HID_EDDATE take SYSDATE inline, which
                ' leaves 16 ? markers. Unlike the UPDATE, the bound order here puts MH_CODE before
                ' HIC_MOBILE.
                sSQL = "INSERT INTO HOSPINSURANCEMAST  "
                sSQL = sSQL & "  (HIC_SLNO,INS_SLNO,INC_INSUNIQUE,HIC_POLICYNO,HID_DATE,HIC_BENEFICIARY,HIC_ADD1,HIC_ADD2,HIC_ADD3,HIC_ADD4,"
                sSQL = sSQL & "  HIN_PREMIUM,HIN_MAXLIMIT,US_CODE,HID_EDDATE,HIC_CANCEL,MH_CODE,HIC_MOBILE,HIC_REMARKS)  VALUES    ( "
                sSQL = sSQL & "  ?,?,?,?,SYSDATE,"
                sSQL = sSQL & "  ?,?,?,?,?,"
                sSQL = sSQL & "  ?,?,?,"
                sSQL = sSQL & "  SYSDATE,?,?,?,?) "
                myCommand.Parameters.Clear()
                AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                AddText(myCommand, _InsHospitalDto.INSSLNO)
                AddText(myCommand, _InsHospitalDto.INSUNIQUE)
                AddText(myCommand, _InsHospitalDto.HIC_POLICYNO)
                Dim p3_0 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_0.Value = _InsHospitalDto.HIC_BENEFICIARY.Trim().Trim()
                myCommand.Parameters.Add(p3_0)
                Dim p3_00 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_00.Value = _InsHospitalDto.HIC_ADD1.Trim().Trim()
                myCommand.Parameters.Add(p3_00)
                Dim p3_01 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_01.Value = _InsHospitalDto.HIC_ADD2.Trim().Trim()
                myCommand.Parameters.Add(p3_01)
                Dim p3_02 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_02.Value = _InsHospitalDto.HIC_ADD3.Trim().Trim()
                myCommand.Parameters.Add(p3_02)
                Dim p3_03 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_03.Value = _InsHospitalDto.HIC_ADD4.Trim().Trim()
                myCommand.Parameters.Add(p3_03)
                AddText(myCommand, _InsHospitalDto.HIN_PREMIUM)
                AddText(myCommand, _InsHospitalDto.HIN_MAXLIMIT)
                AddText(myCommand, _InsHospitalDto.US_CODE)
                AddText(myCommand, _InsHospitalDto.HIC_CANCEL)
                AddText(myCommand, _InsHospitalDto.MH_CODE)
                AddText(myCommand, _InsHospitalDto.HIC_PHONE)
                Dim p3_04 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                p3_04.Value = _InsHospitalDto.HIC_REMARKS.Trim().Trim()
                myCommand.Parameters.Add(p3_04)
                myCommand.CommandText = sSQL

                rows = myCommand.ExecuteNonQuery
                ' A count of zero or less aborts the whole save. The SQL text is added to the
                ' exception message and so reaches the log.
                If rows <= 0 Then
                    Throw New Exception("HOSPINSURANCEMAST NOT INSERTED " & sSQL)
                End If
            End If

            'update or insert the details here 
            For Each item As InsuranceHospitalDetailDto In _InsHospitalDto.HospInsDetails
                ' delCnt counts cancel flags and deletions, and is compared with the full list
                ' count after the loop.
                If item.HDC_CANCEL = "Y" OrElse item.INS_DELETE = "1" Then
                    delCnt = delCnt + 1
                End If

                ' Each detail takes one of two paths, chosen by INS_DELETE = "1": delete and log,
                ' or update and log. Both paths leave rows holding the delete or update count, and
                ' the check after the branch uses it to decide whether to insert.
                If item.INS_DELETE = "1" Then

                    sSQL = " DELETE HOSPINSURANCEDETL  "
                    sSQL = sSQL & " WHERE HIC_SLNO=? "
                    sSQL = sSQL & "   AND HDN_SLNO=?  "
                    sSQL = sSQL & "   AND MH_CODE=? "
                    myCommand.Parameters.Clear()
                    AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                    AddText(myCommand, item.HDN_SLNO)
                    AddText(myCommand, item.MH_CODE)
                    myCommand.CommandText = sSQL
                    rows = myCommand.ExecuteNonQuery()

                    ' A delete that matches nothing throws, so removing a beneficiary that is not
                    ' stored aborts the whole save. A successful delete leaves rows at 1 or more,
                    ' which skips the insert below.
                    If rows = 0 Then
                        Throw New Exception("HOSPINSURANCEDETL NOT DELETED " & sSQL)
                    End If

                    ' The audit row fixes the module 'IN', SYSDATE for both dates, the type
                    ' 'Hospital insurance', the action 'M' and the module-from and reason texts.
                    ' Only the eight ? values change for each item.
                    sSQL = " INSERT INTO APPLOG (  APC_MODULE ,  "
                    sSQL &= "APD_DATE , "
                    sSQL &= "APC_DOCNO , "
                    sSQL &= "APD_DOCDATE , "
                    sSQL &= "APC_TYPE ,"
                    sSQL &= "APC_BEFORE ,  "
                    sSQL &= " APC_ACTION ,  "
                    sSQL &= "APC_AFTER ,  "
                    sSQL &= " PT_NO ,   "
                    sSQL &= "US_CODE ,  "
                    sSQL &= " CREATED_US_CODE , "
                    sSQL &= " apc_mhcode,  "
                    sSQL &= " apc_machine, "
                    sSQL &= "apc_modulefrom ,"
                    sSQL &= "  Apc_Reason )"
                    sSQL &= " VALUES ( 'IN', SYSDATE,"
                    sSQL &= "? , SYSDATE,  "
                    sSQL &= "'Hospital insurance',"
                    sSQL &= " ?,"
                    sSQL &= " 'M' , ?,"
                    sSQL &= "? , "
                    sSQL &= "? ,"
                    sSQL &= "? ,"
                    sSQL &= " ?,"
                    sSQL &= " ?, "
                    sSQL &= "  'Insurance.web' || 'Ver. 15.',"
                    sSQL &= " 'Insurance Closing'  )  "
                    ' The parameter order is APC_DOCNO, APC_BEFORE, APC_AFTER, PT_NO, US_CODE,
                    ' CREATED_US_CODE, apc_mhcode, apc_machine. Here PT_NO receives the
                    ' beneficiary's patient number.
                    myCommand.Parameters.Clear()
                    AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                    ' The before and after texts join the master serial and the detail serial with
                    ' the literal "and". For example, master 12 and detail 3 give "beneficiary
                    ' 12and3 remove Request ".
                    AddText(myCommand, "beneficiary " & _InsHospitalDto.HIC_SLNO & "and" & item.HDN_SLNO & " remove Request ")
                    AddText(myCommand, "beneficiary " & _InsHospitalDto.HIC_SLNO & "and" & item.HDN_SLNO & " removed ")
                    AddText(myCommand, item.PT_NO)
                    AddText(myCommand, _InsHospitalDto.US_CODE)
                    AddText(myCommand, _InsHospitalDto.US_CODE)
                    AddText(myCommand, item.MH_CODE)
                    AddText(myCommand, appSettings.GetClientIPAddress)
                    myCommand.CommandText = sSQL
                    ' This insert's row count is not stored in rows, so rows keeps the delete
                    ' count for the check below.
                    myCommand.ExecuteNonQuery()

                Else

                    ' Updates the detail matched by master serial, detail serial and MH_CODE.
                    ' Unlike the delete, zero matches do not throw; they lead to the insert below.
                    sSQL = "UPDATE HOSPINSURANCEDETL SET "
                    sSQL = sSQL & " PT_NO =?,"
                    sSQL = sSQL & " HDC_MEMBERNAME=?,"
                    sSQL = sSQL & " HDC_DEPENDENT =?,"
                    sSQL = sSQL & " HDC_GENDER =?,"
                    ' HDD_DOB is embedded as text rather than bound, so it adds no ? and the
                    ' parameter list has nine entries. The invariant format writes a 12-hour clock
                    ' with AM/PM, which the Oracle mask hh12 ... am accepts; for example, 14:30
                    ' becomes 02:30:00 PM.
                    sSQL = sSQL & " HDD_DOB =to_date('" & item.HDD_DOB.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    sSQL = sSQL & " RE_CODE =?,"
                    sSQL = sSQL & " HDC_CANCEL =?"
                    sSQL = sSQL & " WHERE HIC_SLNO=?  "
                    sSQL = sSQL & "   AND HDN_SLNO=?  "
                    sSQL = sSQL & "   AND MH_CODE=? "
                    myCommand.Parameters.Clear()
                    AddText(myCommand, item.PT_NO)
                    Dim p4_0 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    ' Only the member name is trimmed. A Nothing name throws here and rolls back
                    ' the whole save.
                    p4_0.Value = item.HDC_MEMBERNAME.Trim()
                    myCommand.Parameters.Add(p4_0)
                    AddText(myCommand, item.HDC_DEPENDENT)
                    AddText(myCommand, item.HDC_GENDER)
                    AddText(myCommand, item.RE_CODE)
                    AddText(myCommand, item.HDC_CANCEL)
                    AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                    AddText(myCommand, item.HDN_SLNO)
                    AddText(myCommand, item.MH_CODE)
                    myCommand.CommandText = sSQL
                    ' rows keeps this UPDATE's count. The audit insert below discards its own
                    ' count, so rows still tells whether this detail already existed.
                    rows = myCommand.ExecuteNonQuery
                    ' A modify entry is logged for every item that is not deleted. This includes
                    ' an item the update did not find, which is then inserted below.
                    sSQL = " INSERT INTO APPLOG (  APC_MODULE ,  "
                    sSQL &= "APD_DATE , "
                    sSQL &= "APC_DOCNO , "
                    sSQL &= "APD_DOCDATE , "
                    sSQL &= "APC_TYPE ,"
                    sSQL &= "APC_BEFORE ,  "
                    sSQL &= " APC_ACTION ,  "
                    sSQL &= "APC_AFTER ,  "
                    sSQL &= " PT_NO ,   "
                    sSQL &= "US_CODE ,  "
                    sSQL &= " CREATED_US_CODE , "
                    sSQL &= " apc_mhcode,  "
                    sSQL &= " apc_machine, "
                    sSQL &= "apc_modulefrom ,"
                    sSQL &= "  Apc_Reason )"
                    sSQL &= " VALUES ( 'IN', SYSDATE,"
                    sSQL &= "? , SYSDATE,  "
                    sSQL &= "'Hospital insurance',"
                    sSQL &= " ?,"
                    sSQL &= " 'M' , ?,"
                    sSQL &= "? , "
                    sSQL &= "? ,"
                    sSQL &= "? ,"
                    sSQL &= " ?,"
                    sSQL &= " ?, "
                    sSQL &= "  'Insurance.web' || 'Ver. 15.',"
                    sSQL &= " 'Insurance Closing'  )  "
                    myCommand.Parameters.Clear()
                    AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                    AddText(myCommand, "beneficiary " & _InsHospitalDto.HIC_SLNO & "and" & item.HDN_SLNO & " modify Request ")
                    AddText(myCommand, "beneficiary " & _InsHospitalDto.HIC_SLNO & "and" & item.HDN_SLNO & " modified ")
                    AddText(myCommand, item.PT_NO)
                    AddText(myCommand, _InsHospitalDto.US_CODE)
                    AddText(myCommand, _InsHospitalDto.US_CODE)
                    AddText(myCommand, item.MH_CODE)
                    AddText(myCommand, appSettings.GetClientIPAddress)
                    myCommand.CommandText = sSQL
                    myCommand.ExecuteNonQuery()
                End If


                ' Only a detail that is not deleted and whose update matched no row reaches this
                ' insert, since a delete either throws or leaves rows above zero. For example, a
                ' new beneficiary whose HDN_SLNO is not yet stored updates 0 rows and is inserted
                ' here.
                If rows = 0 Then
                    sSQL = "INSERT INTO HOSPINSURANCEDETL (HIC_SLNO,HDN_SLNO,PT_NO,HDC_MEMBERNAME,HDC_DEPENDENT,HDC_GENDER,HDD_DOB,RE_CODE,HDC_CANCEL,MH_CODE) VALUES "
                    sSQL = sSQL & " (?,?,?,?,"
                    sSQL = sSQL & "  ?,?,"
                    ' HDD_DOB uses the same embedded format as in the update, so the 10 columns
                    ' take 9 bound values.
                    sSQL = sSQL & "  to_date('" & item.HDD_DOB.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh12:mi:ss am'),"
                    sSQL = sSQL & "  ?,?,?)"
                    myCommand.Parameters.Clear()
                    AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                    AddText(myCommand, item.HDN_SLNO)
                    AddText(myCommand, item.PT_NO)
                    Dim p5_0 As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                    p5_0.Value = item.HDC_MEMBERNAME.Trim()
                    myCommand.Parameters.Add(p5_0)
                    AddText(myCommand, item.HDC_DEPENDENT)
                    AddText(myCommand, item.HDC_GENDER)
                    AddText(myCommand, item.RE_CODE)
                    AddText(myCommand, item.HDC_CANCEL)
                    AddText(myCommand, item.MH_CODE)
                    myCommand.CommandText = sSQL
                    rows = myCommand.ExecuteNonQuery
                    If rows <= 0 Then
                        Throw New Exception("HOSPINSURANCEDETL NOT UPDATED " & sSQL)
                    End If
                End If

            Next

            'all beneficility are delted 
            If _InsHospitalDto.HospInsDetails.Count = delCnt Then
                ' Reached when every detail carries HDC_CANCEL = "Y" or was removed, as counted in
                ' the loop. An empty detail list also gives 0 = 0, so a policy saved with no
                ' beneficiaries is marked cancelled. Rows removed through INS_DELETE count as
                ' cancelled.
                sSQL = "UPDATE HOSPINSURANCEMAST SET HIC_CANCEL='Y' WHERE HIC_SLNO=? AND MH_CODE=?"
                ' The cancel flag is set on the master by its serial and MH_CODE inside the same
                ' transaction. It is undone with everything else if a later step throws.
                myCommand.Parameters.Clear()
                AddText(myCommand, _InsHospitalDto.HIC_SLNO)
                AddText(myCommand, _InsHospitalDto.MH_CODE)
                myCommand.CommandText = sSQL
                myCommand.ExecuteNonQuery()
            End If
            ' The commit happens only after the master, every detail, each audit row and the
            ' cancel flag have been written without an exception.
            myTrans.Commit()
            Return _InsHospitalDto
        Catch ex As Exception
            ' myTrans is Nothing when opening the connection or starting the transaction failed.
            ' Otherwise, every statement since BeginTransaction is undone, including a master
            ' inserted with a fresh serial, even though the DTO still holds that serial.
            If myTrans IsNot Nothing Then
                If myTrans IsNot Nothing Then myTrans.Rollback()
            End If
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Lists the session hospital's policies whose HID_DATE falls between FromDate and ToDate, both
    ''' whole days included, newest first. It joins MULTIHOSPITAL for the hospital description.
    ''' Policy and Beneficiary must not be Nothing, since Trim is called on them; an empty or blank
    ''' value turns that filter off.
    ''' </summary>
    Public Function GetHospInsuranceList(ByVal FromDate As DateTime, ByVal ToDate As DateTime, ByVal Policy As String, ByVal Beneficiary As String) As DataTable
        Dim appSettings As New AppSettings
        Dim myCommand As New OleDbCommand
        Dim myConnection As New OleDbConnection
        Dim sFromDt As String
        Dim sToDt As String
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Try
            myConnection.ConnectionString = appSettings.GetConnectionString
            myConnection.Open()
            myCommand.Connection = myConnection

            sSQL = "SELECT HOSPINSURANCEMAST.HIC_SLNO,HOSPINSURANCEMAST.INS_SLNO,HOSPINSURANCEMAST.INC_INSUNIQUE,HID_DATE,INITCAP(MHC_DESC) MHC_DESC,"
            sSQL &= "HIC_POLICYNO,INITCAP(HIC_BENEFICIARY) HIC_BENEFICIARY,NVL(HIN_USEDAMT,0) HIN_USEDAMT, "
            sSQL &= "INITCAP(HIC_ADD1) || "
            ' Oracle treats '' as NULL, so DECODE(x,'','',...) adds no separator for an empty
            ' address line. For example, filled lines one and three with line two empty give "One,
            ' Three".
            sSQL &= "DECODE(HIC_ADD2,'','',', ' || INITCAP(HIC_ADD2) ) || "
            sSQL &= "DECODE(HIC_ADD3,'','',', ' || INITCAP(HIC_ADD3) ) || "
            sSQL &= "DECODE(HIC_ADD4,'','',', ' || INITCAP(HIC_ADD4) ) ADDRESS,"
            sSQL &= "NVL(HIN_PREMIUM,0) HIN_PREMIUM,NVL(HIN_MAXLIMIT,0) HIN_MAXLIMIT,NVL(HOSPINSURANCEMAST.HIC_CANCEL,'N') HIC_CANCEL,HOSPINSURANCEMAST.MH_CODE,"
            ' A NULL cancel flag is shown as 'N' with the status Active. Any other flag value
            ' reads Inactive.
            sSQL &= "DECODE(NVL(HOSPINSURANCEMAST.HIC_CANCEL,'N'),'N','Active','Inactive') STATUS "
            sSQL &= "FROM HOSPINSURANCEMAST,MULTIHOSPITAL "
            sSQL &= "WHERE HOSPINSURANCEMAST.MH_CODE=MULTIHOSPITAL.MH_CODE"
            If (Policy.Trim.Length > 0) Then
                ' The policy number must match in full, ignoring case, while the beneficiary name
                ' below matches as a substring.
                sSQL &= " AND UPPER(HOSPINSURANCEMAST.HIC_POLICYNO)=?"
                Dim pPolicy As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                pPolicy.Value = Policy.Trim.ToUpper
                myCommand.Parameters.Add(pPolicy)
            End If
            If (Beneficiary.Trim.Length > 0) Then
                sSQL &= " AND UPPER(HOSPINSURANCEMAST.HIC_BENEFICIARY) LIKE ? "
                Dim pBeneficiary As OleDbParameter = New OleDbParameter("", OleDbType.VarChar)
                pBeneficiary.Value = "%" & Beneficiary.Trim.ToUpper & "%"
                myCommand.Parameters.Add(pBeneficiary)
            End If
            ' The dates are reduced to the day, then widened to 00:00:00 and 23:59:59, so equal
            ' FromDate and ToDate cover that whole day. They are embedded as literals and add no
            ' parameter, so the bound order stays policy, beneficiary, then HoCode, skipping any
            ' filter that is off.
            sFromDt = FromDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00"
            sToDt = ToDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59"

            sSQL &= " AND HOSPINSURANCEMAST.HID_DATE >= TO_DATE ('" & sFromDt & "',  'dd/MM/yyyy hh24:mi:ss') "
            sSQL &= " AND HOSPINSURANCEMAST.HID_DATE <= TO_DATE ('" & sToDt & "',  'dd/MM/yyyy hh24:mi:ss') "
            sSQL &= " AND HOSPINSURANCEMAST.MH_CODE=? "
            ' The hospital filter always comes from Session("HoCode"), not from an argument. A
            ' missing session value throws, and the method returns Nothing.
            AddText(myCommand, HttpContext.Current.Session("HoCode").ToString())
            sSQL &= " ORDER BY HOSPINSURANCEMAST.HID_DATE DESC "
            myCommand.CommandText = sSQL
            Using reader As OleDbDataReader = myCommand.ExecuteReader
                dt.Load(reader)
            End Using
            ' There is no explicit Close here; disposing the connection in Finally closes it.
            Return dt
        Catch ex As Exception
            appSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            myCommand.Dispose()
            myConnection.Dispose()
        End Try
    End Function

End Class
