' Carries a blood bank donation from screening, through a doctor's bleeding approval, to the
' recorded bleeding, using OleDb against an Oracle-dialect database (decode, NVL, to_number and
' (+) outer joins). A screening stays in the pending list while its BST_BleedingCode is null and
' bsc_reject is 'N'. A doctor's decision is written back onto that screening, and saving a
' bleeding stamps the new bleeding code onto it, which removes it from the pending list. Each
' method opens and disposes its own connection using the string from AppSettings. Each binds its
' '?' placeholders by position, so parameters must be added in the same order the placeholders
' appear. Exceptions caught inside a Try are logged through SaveTextToFile, and the method returns
' Nothing or False.
Imports Cylaza.Sysatro.CAS.Core
Imports System.Data.OleDb

Partial Public Class BloodBankDAL

    ''' <summary>
    ''' Builds one SELECT over screening, donor, group, technician, donor type, salutation and
    ''' doctor, and adds an optional case-insensitive filter for each non-empty argument. An empty
    ''' argument adds no clause, so calling with no arguments lists every pending, non-rejected
    ''' screening, newest screening code first.
    ''' </summary>
    Public Function GetScreenedInfo(Optional ByVal Dtype As String = "", Optional ByVal Did As String = "", Optional ByVal Dname As String = "", Optional ByVal BFtypes As String = "", Optional ByVal Diagonise As String = "", Optional ByVal LabTech As String = "", Optional ByVal RecStatus As String = "", Optional ByVal BleedingApproval As String = "", Optional ByVal MHCODE As String = "") As DataTable
        Dim _AppSettings As New AppSettings
        Dim resultDataTable As New DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim sSQLstring As String = ""

        Try
            sqlConnection.ConnectionString = _AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' ScreeningCode is converted with to_number so that the sort is numeric: '10' then
            ' sorts after '9' instead of before it.
            sSQLstring = "select to_number(S.BST_CODE) ScreeningCode, D.DNC_CODE DonorID, initcap( sal.sac_alias || '.' || D.DNC_NAME)  DonorName,T.BDTC_NAME DonorType ,to_char(S.BST_SCREENINGDATE,'dd/MM/yyyy') ScreenedDate ,G.BGC_ALIAS BloodGroup,S.BST_MAXBLOODDRAWN MaxBloodDrawn," & _
                        "S.BST_HEMOGLOBIN Hemo,NVL(BBNM_PULSE,'') Pulse,NVL(BBNM_TEMPRATURE,'') Temp,NVL(BBNM_SBP,'') SBP,NVL(BBNM_DBP,'') DBP, "
            ' Turns the screening flag columns into one readable list: a flag of 'N' contributes
            ' nothing, and any other value, null included, contributes its label plus a space. For
            ' example, only BST_MINUSA and BST_ANTIH set gives '-A Anti=H ', trim gives '-A
            ' Anti=H', the spaces become ', ' giving '-A, Anti=H', and '=' becomes a space giving
            ' '-A, Anti H'. The '=' keeps multi-word labels from being split by the comma step.
            sSQLstring = sSQLstring & "replace(replace(trim( decode(BST_MINUSA,'N','','-A ')|| " & _
                                    "decode(BST_MINUSAB,'N','','-AB ')|| " & _
                                    "decode(BST_AC,'N','','AC ')||decode(BST_ANTIH,'N','','Anti=H ')||" & _
                                    "decode(BST_MINUSB,'N','','-B ')||" & _
                                    "decode(BST_BC,'N','','BC ')||decode(BST_MINUSD,'N','','-D ')||" & _
                                    "decode(BST_LECTIN,'N','','Lectin ')||" & _
                                    "decode(BST_OC,'N','','OC ')||decode(BST_SC,'N','','SC ')),' ',', '),'=',' ') BFtypes, "
            ' Uses the same decode, trim and replace scheme as BFtypes to build the Diagonise
            ' column, so 'Abnormal=Hemoglobin=Level' ends up as 'Abnormal Hemoglobin Level' and
            ' stays one list item.
            sSQLstring = sSQLstring & "replace(replace(trim(decode(BST_ABNORMALHEMO,'N','','Abnormal=Hemoglobin=Level ')|| " & _
                    "decode(BST_ANTIHIV,'N','','ANTI=HIV ')|| " & _
                    "decode(BST_HBSAG,'N','','HBSAG ')||" & _
                    "decode(BST_HCV,'N','','HCV ')||" & _
                    "decode(BST_IRREGUDANTB,'N','','IRREGUD=ANTIB ')||" & _
                    "decode(BST_MP,'N','','MP ')||" & _
                    "decode(BST_VDRL,'N','','VDRL ')),' ',', '),'=',' ') Diagonise, " & _
                   " initcap(L.LTC_DESC) LabTechnician, " & _
                    "decode(S.BST_RECSTATUS,'Y','Recommended','Not Recommended') BleedingRecommendation, " & _
                    "'Dr. '||Initcap(Doc.DOC_NAME) DOC_NAME,NVL(S.BST_RECSTATUS,'Y') BST_RECSTATUS, "
            ' The correlated subquery looks up the approving doctor's department through
            ' speciality. Both joins are outer, so a doctor with no speciality or department
            ' yields a null DPC_DESC rather than dropping the row.
            sSQLstring = sSQLstring & " (SELECT initcap(department.DPC_DESC) " & _
                "FROM department, " & _
                "  speciality " & _
                "WHERE Doc.DO_CODE       =S.BST_ApprovedDoctor " & _
                "AND Doc.SP_CODE         =speciality.SP_CODE(+) " & _
                "AND speciality.DP_CODE=department.DP_CODE(+) " & _
                ") DPC_DESC,S.Bsc_Examremarks "
            ' BST_BleedingCode is null restricts the list to screenings that InsertBleedingInfo
            ' has not yet linked to a bleeding. Doctor, blood group and lab technician are
            ' outer-joined, so a screening still appears before a doctor approves it or when the
            ' donor has no group set.
            sSQLstring = sSQLstring & "from BloodScreeningTests S, Donorlist D, BloodGroup G, LabTechnician L, " & _
                    "BloodDonorTypes T,salutation sal, Doctor Doc where S.BST_BleedingCode is null and Doc.DO_CODE(+)=S.BST_ApprovedDoctor and sal.sa_code = D.sa_code and  S.BST_DONORID=D.DNC_CODE and " & _
                    "D.DNC_GROUP=G.BG_CODE(+) and L.LT_CODE(+)=S.BST_LABTECHCODE and T.BDTC_CODE=D.DNC_DONORTYPE "

            ' Each text filter compares upper() of the column with the trimmed, upper-cased
            ' argument inside '%' || ? || '%', which makes it a case-insensitive substring match.
            ' For example, Dname 'ram' becomes 'RAM' and matches 'SRIRAM'.
            If Dtype.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(T.BDTC_NAME) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", Dtype.Trim.ToUpper)
            End If
            If Did.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(D.dnc_code) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", Did.Trim.ToUpper)
            End If
            If Dname.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(D.dnc_Name) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", Dname.Trim.ToUpper)
            End If
            ' The filter repeats the whole BFtypes expression because the SQL cannot refer to a
            ' select-list alias in WHERE, so it must stay in step with the column expression
            ' above.
            If BFtypes.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(replace(replace(trim( decode(BST_MINUSA,'N','','-A ')|| " & _
                                    "decode(BST_MINUSAB,'N','','-AB ')|| " & _
                                    "decode(BST_AC,'N','','AC ')||decode(BST_ANTIH,'N','','Anti=H ')||" & _
                                    "decode(BST_MINUSB,'N','','-B ')||" & _
                                    "decode(BST_BC,'N','','BC ')||decode(BST_MINUSD,'N','','-D ')||" & _
                                    "decode(BST_LECTIN,'N','','Lectin ')||" & _
                                    "decode(BST_OC,'N','','OC ')||decode(BST_SC,'N','','SC ')),' ',', '),'=',' ')) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", BFtypes.Trim.ToUpper)
            End If
            If Diagonise.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(replace(replace(trim(decode(BST_ABNORMALHEMO,'N','','Abnormal=Hemoglobin=Level ')|| " & _
                                    "decode(BST_ANTIHIV,'N','','ANTI=HIV ')|| " & _
                                    "decode(BST_HBSAG,'N','','HBSAG ')||" & _
                                    "decode(BST_HCV,'N','','HCV ')||" & _
                                    "decode(BST_IRREGUDANTB,'N','','IRREGUD=ANTIB ')||" & _
                                    "decode(BST_MP,'N','','MP ')||" & _
                                    "decode(BST_VDRL,'N','','VDRL ')),' ',', '),'=',' ')) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", Diagonise.Trim.ToUpper)
            End If
            If LabTech.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(L.LTC_DESC) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", LabTech.Trim.ToUpper)
            End If
            ' Matches against the displayed label rather than the stored flag: 'rec' matches both
            ' 'RECOMMENDED' and 'NOT RECOMMENDED', while 'not' matches only the second.
            If RecStatus.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(decode(S.BST_RECSTATUS,'Y','Recommended','Not Recommended')) like '%' || ? || '%'"
                sqlCommand.Parameters.AddWithValue("?", RecStatus.Trim.ToUpper)
            End If
            ' Unlike the text filters, bleeding approval and MHCODE use exact equality after
            ' upper-casing, not a substring match.
            If BleedingApproval.Length > 0 Then
                sSQLstring = sSQLstring & " and upper(S.BST_BleedingApproval)=?"
                sqlCommand.Parameters.AddWithValue("?", BleedingApproval.Trim.ToUpper)
            End If
            If Len(MHCODE) > 0 Then
                sSQLstring = sSQLstring & "and upper(S.MH_CODE) = ? "
                sqlCommand.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If
            ' Rejected screenings are always excluded, whatever filters were given.
            sSQLstring = sSQLstring & " and S.bsc_reject='N'"
            sSQLstring = sSQLstring & " order by  to_number(S.BST_CODE) desc, to_number(S.BST_CODE) desc"
            sqlCommand.CommandText = sSQLstring
            ' Load copies all rows into the DataTable before the Using block closes the reader.
            ' The table therefore stays usable after the connection is disposed in Finally.
            Using sqlDataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                resultDataTable.Load(sqlDataReader)
            End Using
            Return resultDataTable
        Catch ex As Exception
            ' The log text combines the declaring type, the method name, the exception message and
            ' the current request's RawUrl. The caller then receives Nothing, so it has to tell
            ' Nothing apart from an empty table.
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Loads the raw flag columns and vital-sign fields of one screening, filtered by ScreenID and
    ''' MHCODE. No match gives an empty table, and a caught exception gives Nothing.
    ''' </summary>
    Public Function GetScreenedDetailsWithID(ByVal ScreenID As Integer, ByVal MHCODE As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim resultDataTable As New DataTable
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim sSQLstring As String = ""

        Try
            sqlConnection.ConnectionString = _AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            sSQLstring = "select S.BST_CODE, S.BST_DONORID, S.BST_WEIGHTONTEST, S.BST_MAXBLOODDRAWN, S.BST_HEMOGLOBIN, S.BST_MINUSA, S.BST_MINUSAB, S. BST_AC, S.BST_ANTIH,S.BST_MINUSB,"

            ' These columns carry no table alias, so the database resolves them from the tables in
            ' the FROM clause.
            sSQLstring = sSQLstring & " NVL(BBNM_PULSE,'') Pulse,NVL(BBNM_TEMPRATURE,'') Temp,NVL(BBNM_SBP,'') SBP,NVL(BBNM_DBP,'') DBP,NVL(BBCM_ReactionStatus,'N') ReactionStatus,NVL(BBCM_Reaction,'') Reactions,"


            sSQLstring = sSQLstring & " S.BST_BC, S.BST_MINUSD, S.BST_LECTIN, S.BST_OC, S.BST_SC, S.BST_ABNORMALHEMO, S.BST_ANTIHIV, S.BST_HBSAG, S.BST_HCV, S.BST_IRREGUDANTB,S.BST_PRESSUREVARIANCE, S.BST_MP, S.BST_VDRL, "
            sSQLstring = sSQLstring & " S.BST_RECSTATUS, S.BST_REASON, S.BST_LABTECHCODE,L.LTC_DESC, S.BST_SCREENINGDATE, S.BST_REMARKS, S.BST_USERCODE, S.BST_ApprovedDoctor from BloodScreeningTests S,  "

            ' ScreenID is written into the text as a quoted literal, and MHCODE is bound as the
            ' single '?' parameter. The outer join to LabTechnician keeps the screening row even
            ' when no technician code is set.
            sSQLstring = sSQLstring & " LabTechnician L where L.LT_CODE(+)=S.BST_LABTECHCODE and S.BST_CODE='" & ScreenID & "' and S.MH_CODE=? "
            ' If() turns a Nothing MHCODE into an empty string, so a value is always bound for the
            ' placeholder.
            sqlCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            sqlCommand.CommandText = sSQLstring
            Using sqlDataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                resultDataTable.Load(sqlDataReader)
            End Using
            Return resultDataTable
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Writes a doctor's decision onto one screening inside a transaction and returns True after
    ''' commit, or False after logging and rollback. The opening of the connection and the start of
    ''' the transaction come before Try, so a failure there reaches the caller as an exception.
    ''' </summary>
    Public Function UpdateScreeningtTestDoctorApproval(ByVal ScreeningCode As String, ByVal StatusToUpdate As String, ByVal ApprovedDoctor As String, ByVal MHCODE As String, Optional sMode As String = "", Optional sRemarks As String = "", Optional sReason As String = "") As Boolean
        Dim _AppSettings As New AppSettings
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim sqlTransaction As OleDbTransaction
        Dim sSQLstring As String = ""
        Dim sValue As String = ""
        sqlConnection.ConnectionString = _AppSettings.GetConnectionString
        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlTransaction = sqlConnection.BeginTransaction()
        sqlCommand.Transaction = sqlTransaction
        Try
            ' Positional order matters here: the parameters added for approval status, doctor and
            ' remarks must line up with the first three '?' placeholders.
            sSQLstring = "update BloodScreeningTests set BST_BleedingApproval=?, BST_ApprovedDoctor=?, Bsc_Examremarks = ?,  "
            sqlCommand.Parameters.AddWithValue("?", If(StatusToUpdate, ""))
            sqlCommand.Parameters.AddWithValue("?", ApprovedDoctor.Trim.ToUpper)
            sqlCommand.Parameters.AddWithValue("?", sRemarks.Trim)
            ' Only when sMode is 'N' is BST_RECSTATUS also set, as an inline literal with no
            ' placeholder, so the parameter order is unaffected. StatusToUpdate 'A' stores 'Y',
            ' and any other value, for example 'R', stores 'N'.
            If sMode = "N" Then sSQLstring = sSQLstring & "BST_RECSTATUS = '" & IIf(StatusToUpdate = "A", "Y", "N") & "', "
            ' The reason, screening code and MHCODE parameters are added after the optional
            ' literal, matching the last three placeholders in order.
            sSQLstring = sSQLstring & "BST_REASON = ? where BST_Code=? and MH_CODE=? "
            sqlCommand.Parameters.AddWithValue("?", If(sReason, ""))
            sqlCommand.Parameters.AddWithValue("?", If(ScreeningCode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            sqlCommand.CommandText = sSQLstring
            sqlCommand.ExecuteNonQuery()
            sSQLstring = ""
            ' The connection is closed after commit, and Finally disposes the command and
            ' connection whether or not the update succeeded.
            sqlTransaction.Commit()
            sqlConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback undoes the update on this transaction when ExecuteNonQuery or Commit fails.
            sqlTransaction.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function
    ''' <summary>
    ''' Returns the doctors linked through bloodbankdoctor, optionally limited to one MHCODE, each
    ''' with a display name and the raw name used for sorting.
    ''' </summary>
    Public Function GetBloodBankDoctors(ByVal MHCODE As String) As DataTable
        Dim _AppSettings As New AppSettings
        Dim resultDataTable As New DataTable
        Dim sqlConnection As New OleDbConnection
        Dim sqlCommand As New OleDbCommand
        Dim sSQLstring As String = ""

        Try
            sqlConnection.ConnectionString = _AppSettings.GetConnectionString
            sqlConnection.Open()
            sqlCommand.Connection = sqlConnection
            ' DISTINCT collapses identical rows that the joins can produce when a doctor is linked
            ' more than once.
            sSQLstring = "SELECT DISTINCT "
            sSQLstring = sSQLstring & "D.DO_CODE, "
            ' The display label adds the speciality only when one exists. For example, name 'XYZ'
            ' with speciality 'CARDIOLOGY' gives 'Dr. Xyz (Cardiology)', and without a speciality
            ' it gives 'Dr. Xyz'.
            sSQLstring = sSQLstring & "CASE "
            sSQLstring = sSQLstring & "WHEN S.SPC_DESC IS NOT NULL "
            sSQLstring = sSQLstring & "THEN "
            sSQLstring = sSQLstring & "'Dr. ' "
            sSQLstring = sSQLstring & "|| INITCAP (D.DOC_NAME) "
            sSQLstring = sSQLstring & "|| ' (' "
            sSQLstring = sSQLstring & "|| INITCAP (S.SPC_DESC) "
            sSQLstring = sSQLstring & "|| ')' "
            sSQLstring = sSQLstring & "ELSE "
            sSQLstring = sSQLstring & "'Dr. ' || INITCAP (D.DOC_NAME) "
            sSQLstring = sSQLstring & "END "
            sSQLstring = sSQLstring & "DOC_NAME, "
            sSQLstring = sSQLstring & "D.DOC_NAME Dctr "
            sSQLstring = sSQLstring & "FROM doctor D, "
            sSQLstring = sSQLstring & "bloodbankdoctor B, "
            sSQLstring = sSQLstring & "speciality S, "
            sSQLstring = sSQLstring & "Department D "
            sSQLstring = sSQLstring & "WHERE     D.DO_CODE = B.DO_CODE "
            sSQLstring = sSQLstring & "AND S.SP_CODE(+) = D.SP_CODE "
            sSQLstring = sSQLstring & "AND D.DP_CODE(+) = S.DP_CODE "
            ' An empty MHCODE adds no filter, so doctors from every MHCODE are returned.
            If Len(MHCODE) > 0 Then
                sSQLstring = sSQLstring & "and upper(B.MH_CODE) = ? "
                sqlCommand.Parameters.AddWithValue("?", Trim(MHCODE.ToUpper))
            End If
            ' The list is sorted by the raw DOC_NAME (Dctr), not by the formatted label.
            sSQLstring = sSQLstring & "ORDER BY Dctr "
            sqlCommand.CommandText = sSQLstring
            Using sqlDataReader As OleDbDataReader = sqlCommand.ExecuteReader()
                resultDataTable.Load(sqlDataReader)
            End Using
            Return resultDataTable

        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Saves a bleeding record and links it to its screening in one transaction. A positive
    ''' editCode updates that bleeding, and zero inserts a new one under a freshly computed code.
    ''' For new bleedings only, a reagent consumption may also be recorded. The method returns True
    ''' after commit, or False after logging and rollback.
    ''' </summary>
    Public Function InsertBleedingInfo(ByVal _BloodBankBleedingInfoDto As BloodBankBleedingInfoDto, ByVal editCode As Integer, ByVal _ReagentItemConsumptionDto As ReagentConsumptionDto, Optional ByVal MHCODE As String = "") As Boolean
        Dim _id As Integer
        Dim _AppSettings As New AppSettings
        Dim sqlCommand As New OleDbCommand
        Dim sqlConnection As New OleDbConnection
        Dim sqlTransaction As OleDbTransaction
        Dim sSQLstring As String = ""
        Dim sValue As String = ""
        sqlConnection.ConnectionString = _AppSettings.GetConnectionString
        sqlConnection.Open()
        sqlCommand.Connection = sqlConnection
        sqlTransaction = sqlConnection.BeginTransaction()
        sqlCommand.Transaction = sqlTransaction
        Try
            ' In the update branch, each '?' is added to the text together with its parameter so
            ' that positional binding stays aligned. BBBD_BleededCode is compared as a quoted
            ' literal built from editCode.
            If editCode > 0 Then  'update
                _id = editCode
                sSQLstring = "update BloodBankBleedingDetails set "
                sSQLstring = sSQLstring & "BBBD_ScreenedCode=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.ScreeningCode, ""))
                sSQLstring = sSQLstring & "BBBD_DonorID=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.DonorID, ""))
                sSQLstring = sSQLstring & "BBBD_BagNo=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BloodBagNo, ""))
                ' The date is formatted with InvariantCulture so that its separators always match
                ' the to_date mask 'dd/MM/yyyy hh24:mi:ss', whatever the server culture.
                sSQLstring = sSQLstring & "BBBD_BleededDate=to_date('" & _BloodBankBleedingInfoDto.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'),"
                sSQLstring = sSQLstring & "BBBD_RackID=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.Rack, ""))
                sSQLstring = sSQLstring & "BBBD_BleedType=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BleedingType, ""))
                sSQLstring = sSQLstring & "BT_CODE=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BagType, ""))
                ' Bleeding minutes and seconds are written directly into the SQL text as numbers,
                ' with no placeholders.
                sSQLstring = sSQLstring & "BBBN_BLEEDINGMIN=" & _BloodBankBleedingInfoDto.DurationMin & ", "
                sSQLstring = sSQLstring & "BBBN_BLEEDINGSEC=" & _BloodBankBleedingInfoDto.DurationSec & ", "
                sSQLstring = sSQLstring & "BBBD_SEGMENTNO=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.SegmentNo, ""))
                sSQLstring = sSQLstring & "BBBD_BleededBy=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BleededBy, ""))
                sSQLstring = sSQLstring & "BBBC_CPDA=?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.CPDA, ""))
                sSQLstring = sSQLstring & "BBBD_LOTNO=? where BBBD_BleededCode = '" & editCode & "' and MH_CODE=?"
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.Lotno, ""))
                sqlCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            ElseIf editCode = 0 Then 'insert
                ' The exclusive table lock is held until commit or rollback. It keeps two
                ' concurrent inserts from reading the same maximum and generating the same code.
                sqlCommand.CommandText = "lock table BloodBankBleedingDetails in exclusive mode"
                sqlCommand.ExecuteNonQuery()
                ' The next code is the numeric maximum plus one, and nvl makes the first code 1 on
                ' an empty table. to_number matters here: with codes '9' and '10', a string
                ' maximum would give '9' and so 10, a duplicate, whereas the numeric maximum gives
                ' 11.
                sSQLstring = "select (nvl(max(to_number(BBBD_BleededCode)),0)+1) NextID from BloodBankBleedingDetails "
                sqlCommand.CommandText = sSQLstring
                _id = sqlCommand.ExecuteScalar()
                sSQLstring = ""
                ' The value list must follow this column order exactly. MH_CODE is bound before
                ' the inline minute and second values, and SEGMENTNO, LOTNO and CPDA are the last
                ' three placeholders.
                sSQLstring = "insert into BloodBankBleedingDetails(BBBD_BleededCode,BBBD_ScreenedCode,BBBD_DonorID,BBBD_BagNo,BBBD_BleededDate,BBBD_BleededBy,BBBD_UserCode, BBBD_RackID, BBBD_BleedType, BT_CODE, MH_CODE,  BBBN_BLEEDINGMIN,BBBN_BLEEDINGSEC,BBBD_SEGMENTNO,BBBD_LOTNO,BBBC_CPDA) values("
                sSQLstring = sSQLstring & "'" & _id & "', "
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.ScreeningCode, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.DonorID, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BloodBagNo, ""))
                sSQLstring = sSQLstring & "to_date('" & _BloodBankBleedingInfoDto.BleededDate.ToString("dd/MM/yyyy HH:mm:ss", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh24:mi:ss'), "
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BleededBy, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.User, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.Rack, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BleedingType, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.BagType, ""))
                sSQLstring = sSQLstring & "?, "
                sqlCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
                sSQLstring = sSQLstring & "" & _BloodBankBleedingInfoDto.DurationMin & ","
                sSQLstring = sSQLstring & "" & _BloodBankBleedingInfoDto.DurationSec & ", "
                sSQLstring = sSQLstring & "?,"
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.SegmentNo, ""))
                sSQLstring = sSQLstring & "?,?)"
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.Lotno, ""))
                sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.CPDA, ""))
            End If
            Dim result As Boolean = False
            sqlCommand.CommandText = sSQLstring
            ' When editCode is negative, neither branch builds a statement, so nothing runs here
            ' and _id stays 0.
            If editCode >= 0 Then sqlCommand.ExecuteNonQuery()

            'Update the table BloodScreeningTests
            sqlCommand.Parameters.Clear()
            sSQLstring = ""
            ' Parameters.Clear() above ensures that only the two new placeholders are bound on the
            ' reused command. This update stores the bleeding code on the screening, which drops
            ' it from GetScreenedInfo, and it overwrites BST_MAXBLOODDRAWN with VolumeCollected.
            sSQLstring = "update BloodScreeningTests set BST_BleedingCode='" & _id & "',BST_MAXBLOODDRAWN = " & _BloodBankBleedingInfoDto.VolumeCollected & " where BST_Code=? and MH_CODE=?"
            sqlCommand.Parameters.AddWithValue("?", If(_BloodBankBleedingInfoDto.ScreeningCode, ""))
            sqlCommand.Parameters.AddWithValue("?", If(MHCODE, ""))
            sqlCommand.CommandText = sSQLstring
            sqlCommand.ExecuteNonQuery()
            sSQLstring = ""
            ' Consumption is recorded only for a new bleeding and only when ReAgConspOuCode is
            ' non-empty. A False result is turned into an exception so that the Catch rolls back
            ' the work done on this transaction.
            If editCode = 0 And _ReagentItemConsumptionDto.ReAgConspOuCode <> "" Then
                Dim _objIndentDAL As New IndentDAL()
                result = _objIndentDAL.InsertReagentItemConsumption(_ReagentItemConsumptionDto)
                If Not result Then
                    Throw New Exception("Failed to save consumption..")
                End If
            End If
            ' Commit makes the bleeding row and the screening link visible together and releases
            ' the table lock taken for a new code.
            sqlTransaction.Commit()
            sqlConnection.Close()
            Return True
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' Rollback discards the bleeding row and the screening update made on this connection
            ' after any failure inside Try.
            sqlTransaction.Rollback()
            Return False
        Finally
            sqlCommand.Dispose()
            sqlConnection.Dispose()
        End Try
    End Function

End Class
