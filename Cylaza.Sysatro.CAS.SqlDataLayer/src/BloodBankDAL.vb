' Data access for blood-bank records: it looks up blood groups, saves and searches donation camps,
' and saves donors together with their questionnaire answers, using Oracle SQL such as to_date,
' nvl, initcap and LOCK TABLE over OleDb. Each method opens its own connection from
' AppSettings.GetConnectionString, builds its SQL by concatenating strings, passes text values
' through EscapeSqlLiteral, and disposes the command and connection in Finally. The read methods
' return a filled DataTable, or log the error through SaveTextToFile and return Nothing. The save
' methods run all their statements in one transaction. They commit and return True, or roll back
' and return False. Camp and donor rows are filtered or stamped with the MH_CODE the caller passes
' in.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web



Partial Public Class BloodBankDAL
    Private sClinicalUser As String = ""

    ''' <summary>
    ''' Makes a value fit inside a single-quoted SQL literal by doubling every single quote, so it's
    ''' becomes it''s and the quote cannot end the literal early. Nothing becomes an empty string,
    ''' which yields ''. Every quoted value built from caller input in this class goes through this
    ''' function.
    ''' </summary>
    Private Shared Function EscapeSqlLiteral(ByVal value As String) As String
        If value Is Nothing Then Return ""
        Return value.Replace("'", "''")
    End Function

    ''' <summary>
    ''' Returns active blood groups whose alias starts with A, B or O, ordered by alias. The search
    ''' word narrows the list by substring, and Bg_code narrows it to one exact code. Any error is
    ''' logged and gives Nothing, not an empty table, so callers must check for Nothing.
    ''' </summary>
    Public Function GetBloodGroups(ByVal sWord As String, Optional ByVal Bg_code As String = "") As DataTable

        Dim objAppSettings As AppSettings = New AppSettings


        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim dtSearch As DataTable = New DataTable

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn

            ' The three LIKE prefixes sit inside parentheses. Without them, the filters appended
            ' later would bind only to the last OR branch.
            sql = "select BG_Code, BGC_Alias,BGC_NAME,BGC_RHTYPE from BLOODGROUP where BGC_Alias is not null and (BGC_Alias like 'A%'" & _
                " or BGC_Alias like 'B%' or BGC_Alias like 'O%')"

            ' The word is trimmed and upper-cased before matching, so " b+ " becomes like '%B+%'.
            ' The alias column itself is not upper-cased, so lower-case aliases would not match. A
            ' Nothing word throws on Trim inside the Try, which makes the method return Nothing.
            ' Any % or _ typed by the user still acts as a LIKE wildcard.
            If sWord.Trim().Length > 0 Then
                sql = sql & " and BGC_Alias like '%" + EscapeSqlLiteral(sWord.Trim().ToUpper) + "%'"
            End If
            If Bg_code <> "" Then
                sql = sql & " and BG_Code = '" + EscapeSqlLiteral(Bg_code) + "'"
            End If
            ' The status filter and the ORDER BY are appended last on every path, because the
            ' optional filters above must come before ORDER BY.
            sql = sql & " AND BGC_STATUS = 'Y' order by BGC_Alias"
            cmd.CommandText = sql
            ' Load reads every row into the table before the Using block closes the reader. The
            ' Finally block then disposes the command and connection, so the returned table no
            ' longer depends on them.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtSearch.Load(dr)
            End Using

            Return dtSearch

        Catch ex As Exception


            ' The log text is built from the reflected method and class names plus the request
            ' URL, so a log entry identifies where the failure happened.
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                  ", Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Saves one camp. When editCode is greater than 0, it updates that camp ID within MH_CODE.
    ''' When editCode is 0, it inserts a new camp with the next free ID. When editCode is negative,
    ''' it runs no statement and still commits and returns True. The connection and transaction are
    ''' opened before the Try, so a failure there reaches the caller as an exception instead of
    ''' False.
    ''' </summary>
    Public Function InsertBloodBankCampDetails(ByVal _BloodBankCampDto As BloodBankCampDto, ByVal editCode As Integer, ByVal MHCODE As String) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tnx As OleDbTransaction
        Dim strSQLQuery As String = ""
        Dim strChargeHead As String = ""
        Dim istatus As Int32 = 0
        Dim rowscount As Integer = 0

        cn.ConnectionString = objAppSettings.GetConnectionString()
        cn.Open()

        cmd.Connection = cn
        tnx = cn.BeginTransaction
        cmd.Transaction = tnx
        Try
            If editCode > 0 Then
                strSQLQuery = "update BloodBankCamps set "

                ' The date is written as 12-hour text with an AM/PM marker under the invariant
                ' culture, so 14:05:09 becomes "02:05:09 PM". The Oracle mask reads it back with
                ' "am", which accepts either marker.
                strSQLQuery = strSQLQuery & "CampD_Date=to_date('" & _BloodBankCampDto.CampDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')" & ", "

                strSQLQuery = strSQLQuery & "CampC_Name='" & EscapeSqlLiteral(_BloodBankCampDto.CampName) & "', "
                strSQLQuery = strSQLQuery & "CAMPC_PLACE='" & EscapeSqlLiteral(_BloodBankCampDto.Place) & "', "
                strSQLQuery = strSQLQuery & "CampC_Address='" & EscapeSqlLiteral(_BloodBankCampDto.Address) & "', "
                ' The WHERE clause needs both the ID and MH_CODE to match, so a camp under another
                ' code is left alone. A match of zero rows still commits and returns True. The
                ' update leaves MH_CODE and CampC_UserCode as they were.
                strSQLQuery = strSQLQuery & "CampC_Remarks='" & EscapeSqlLiteral(_BloodBankCampDto.Remarks) & "' where CampN_ID=" & editCode & " and MH_CODE='" & EscapeSqlLiteral(MHCODE) & "'"

            ElseIf editCode = 0 Then
                ' The next id is the largest id across all hospitals plus one, because there
                ' is no MH_CODE filter. An empty table gives 1, and a maximum of 41 gives 42.
                ' The table lock is held until the commit or rollback below, so only one save
                ' at a time reads the maximum and inserts the next id.
                cmd.CommandText = "LOCK TABLE BloodBankCamps IN EXCLUSIVE MODE"
                cmd.ExecuteNonQuery()
                strSQLQuery = "select (nvl(max(CampN_ID),0)+1) NextID from BloodBankCamps "
                cmd.CommandText = strSQLQuery
                Dim strCampID As Integer = 0
                ' ExecuteScalar returns the computed number as an object, and CInt turns it into
                ' the integer ID used in the insert.
                strCampID = CInt(cmd.ExecuteScalar())

                strSQLQuery = ""
                ' The values below must stay in the same order as this column list. The ID is
                ' written unquoted as a number, and the owning user is stored from the DTO's User
                ' value.
                strSQLQuery = "insert into BloodBankCamps(CampN_ID,CampD_Date,CampC_Name,CampC_Place,CampC_Address,CampC_Remarks,MH_CODE,CampC_UserCode) values("
                strSQLQuery = strSQLQuery & strCampID & ", "
                strSQLQuery = strSQLQuery & "to_date('" & _BloodBankCampDto.CampDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy hh:mi:ss am')" & ", "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankCampDto.CampName) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankCampDto.Place) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankCampDto.Address) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankCampDto.Remarks) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(MHCODE) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankCampDto.User) & "')"
            End If

            cmd.CommandText = strSQLQuery
            ' This guard is what stops a negative editCode from running the empty statement left
            ' in strSQLQuery.
            If editCode >= 0 Then
                cmd.ExecuteNonQuery()
            End If

            strSQLQuery = ""


            tnx.Commit()
            cn.Close()
            Return True
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                  ", Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' The rollback undoes any partial update or insert. It also ends the exclusive table
            ' lock taken on the insert path.
            tnx.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Searches camps and returns the ID, the date as text, the title-cased camp name, place and
    ''' user name, and the raw address and remarks, with the highest ID first. Each filter is used
    ''' only when its argument is non-empty, and Len treats Nothing as 0, so Nothing also skips a
    ''' filter.
    ''' </summary>
    Public Function GetRegisteredCamps(ByVal campid As String, ByVal campname As String, ByVal campplace As String, ByVal MHCODE As String) As DataTable

        Dim objAppSettings As AppSettings = New AppSettings


        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim dtSearch As DataTable = New DataTable

        Try

            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            sql = "SELECT DISTINCT CAMPN_ID, "
            ' The date comes back as a formatted string, not a date value. That is why the rows
            ' are ordered by CAMPN_ID and not by this column.
            sql = sql & "TO_CHAR (CampD_Date, 'dd/MM/yyyy HH12:MI:SS am') CampD_Date, "
            sql = sql & "INITCAP (CampC_Name) Camp, "
            sql = sql & " INITCAP (CampC_Place) Place, "
            sql = sql & "INITCAP (USERS.USC_NAME) UserName, "
            sql = sql & "CampC_Address, "
            sql = sql & "CampC_Remarks "
            ' The join to users is an inner join through CAMPC_USERCODE, so a camp whose user code
            ' has no matching US_CODE is left out of the results.
            sql = sql & "FROM BloodBankCamps, users "
            sql = sql & "WHERE USERS.US_CODE = BLOODBANKCAMPS.CAMPC_USERCODE "

            If Len(campid) > 0 Then
                ' The camp ID is matched as a substring of its upper-cased text, so searching "4"
                ' returns camps 4, 14 and 42, not only camp 4.
                sql = sql & "and upper(CAMPN_ID) like '%" + EscapeSqlLiteral(campid.ToUpper()) + "%' "
            End If
            If Len(campname) > 0 Then
                sql = sql & "and upper(CampC_Name) like '%" + EscapeSqlLiteral(campname.ToUpper()) + "%' "
            End If
            If Len(campplace) > 0 Then
                sql = sql & "and upper(CampC_Place) like '%" + EscapeSqlLiteral(campplace.ToUpper()) + "%' "
            End If
            If Len(MHCODE) > 0 Then
                ' Both sides are upper-cased and the argument is trimmed, so " mh1 " matches a
                ' stored MH1 exactly. This filter does not use LIKE.
                sql = sql & "and upper(BLOODBANKCAMPS.MH_CODE) = '" + EscapeSqlLiteral(Trim(MHCODE.ToUpper())) + "' "
            End If

            sql = sql & "ORDER BY CAMPN_ID DESC "


            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtSearch.Load(dr)
            End Using

            Return dtSearch

        Catch ex As Exception
            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                  ", Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Returns the distinct camp IDs and title-cased names for pick lists, optionally narrowed by a
    ''' name prefix and by MH_CODE. It logs the error and returns Nothing on failure.
    ''' </summary>
    Public Function GetCamps(Optional ByVal sfilter As String = "", Optional ByVal MHCODE As String = "") As DataTable

        Dim objAppSettings As AppSettings = New AppSettings


        Dim cmd As OleDbCommand = New OleDbCommand
        Dim cn As OleDbConnection = New OleDbConnection
        Dim sql As String = ""
        Dim dtSearch As DataTable = New DataTable

        Try
            cn.ConnectionString = objAppSettings.GetConnectionString()
            cn.Open()
            cmd.Connection = cn


            ' The "where 1=1" clause lets every optional filter below start with "and", whether or
            ' not an earlier filter was added.
            sql = "select distinct CAMPN_ID, initcap(CampC_Name) Camp " + _
                " from BloodBankCamps where 1=1 "

            ' This is a prefix match, with no leading %, that ignores case, so "red" matches "Red
            ' Cross Camp". Passing Nothing instead of the default "" throws on Length, and the
            ' method then returns Nothing.
            If sfilter.Length > 0 Then
                sql = sql & "and upper(CampC_Name) like '" + EscapeSqlLiteral(sfilter.ToUpper()) + "%' "
            End If

            If Len(MHCODE) > 0 Then
                sql = sql & "and upper(MH_CODE) = '" + EscapeSqlLiteral(Trim(MHCODE.ToUpper())) + "' "
            End If

            sql = sql & "order by initcap(CampC_Name) "

            cmd.CommandText = sql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dtSearch.Load(dr)
            End Using

            Return dtSearch

        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                  ", Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function
    ''' <summary>
    ''' Saves a donor and their questionnaire answers in one transaction. When editCode is "0", it
    ''' inserts a new donor under a generated ID. Any other value updates the donor with that
    ''' DNC_CODE within MH_CODE. It returns True after the commit, or logs the error, rolls back and
    ''' returns False.
    ''' </summary>
    Public Function InsertBloodBankDonors(ByVal _BloodBankDonorDto As BloodBankDonorDto, ByVal editCode As String, ByVal ListofQuestionnair As List(Of BloodBankDonorQuestionnaire), ByVal MHCODE As String) As Boolean
        Dim objAppSettings As AppSettings = New AppSettings
        Dim cn As New OleDbConnection
        Dim cmd As New OleDbCommand
        Dim tnx As OleDbTransaction
        Dim strSQLQuery As String = ""
        Dim strChargeHead As String = ""
        Dim rowscount As Integer = 0
        Dim count As Int32 = 0

        cn.ConnectionString = objAppSettings.GetConnectionString()
        cn.Open()

        cmd.Connection = cn
        tnx = cn.BeginTransaction
        cmd.Transaction = tnx
        Try
            If editCode <> "0" Then
                strSQLQuery = "update DONORLIST set "

                ' Only the day of RegDate is kept, and the current time of day is added to it. For
                ' example, a RegDate of any day with the clock at 09:15:30 is stored as that day
                ' at 09:15:30, read with the 24-hour mask.
                strSQLQuery = strSQLQuery & "DND_DATE=to_date('" & _BloodBankDonorDto.RegDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "

                strSQLQuery = strSQLQuery & "DNC_CAMPID='" & EscapeSqlLiteral(_BloodBankDonorDto.camp) & "', "
                strSQLQuery = strSQLQuery & "DNC_DONORTYPE='" & EscapeSqlLiteral(_BloodBankDonorDto.DonorType) & "', "
                strSQLQuery = strSQLQuery & "SA_CODE='" & EscapeSqlLiteral(_BloodBankDonorDto.Salution) & "', "
                strSQLQuery = strSQLQuery & "DNC_NAME='" & EscapeSqlLiteral(_BloodBankDonorDto.DonorName) & "', "
                strSQLQuery = strSQLQuery & "DNC_SEX='" & EscapeSqlLiteral(_BloodBankDonorDto.Gender) & "', "


                ' The date of birth also gets the current time of day attached, in the same way as
                ' the registration date.
                strSQLQuery = strSQLQuery & "DND_DOB=to_date('" & _BloodBankDonorDto.DOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " + DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "

                strSQLQuery = strSQLQuery & "DND_AGE='" & EscapeSqlLiteral(Convert.ToString(_BloodBankDonorDto.age)) & "', "
                strSQLQuery = strSQLQuery & "DNC_ADD1='" & EscapeSqlLiteral(_BloodBankDonorDto.Address1) & "', "
                strSQLQuery = strSQLQuery & "DNC_ADD2='" & EscapeSqlLiteral(_BloodBankDonorDto.Street_Add2) & "', "
                strSQLQuery = strSQLQuery & "DNC_ADD3='" & EscapeSqlLiteral(_BloodBankDonorDto.Location_Add3) & "', "
                strSQLQuery = strSQLQuery & "DNC_ADD4='" & EscapeSqlLiteral(_BloodBankDonorDto.City_Add4) & "', "
                strSQLQuery = strSQLQuery & "DNC_NATIONALITY='" & EscapeSqlLiteral(_BloodBankDonorDto.Nationality) & "', "
                strSQLQuery = strSQLQuery & "DNC_OCCUPATION='" & EscapeSqlLiteral(_BloodBankDonorDto.Occupation) & "', "
                strSQLQuery = strSQLQuery & "DNC_MARRIED='" & EscapeSqlLiteral(_BloodBankDonorDto.Married) & "', "
                strSQLQuery = strSQLQuery & "DNC_RELATIONSTATUS='" & EscapeSqlLiteral(_BloodBankDonorDto.RelationStatus) & "', "
                strSQLQuery = strSQLQuery & "DNC_RELATION='" & EscapeSqlLiteral(_BloodBankDonorDto.Relation) & "', "
                strSQLQuery = strSQLQuery & "DNC_PATIENTSTATUS='" & EscapeSqlLiteral(_BloodBankDonorDto.PatientStatus) & "', "
                strSQLQuery = strSQLQuery & "DNC_PATIENTID='" & EscapeSqlLiteral(_BloodBankDonorDto.PatientID) & "', "
                strSQLQuery = strSQLQuery & "DNC_MOBILE='" & EscapeSqlLiteral(_BloodBankDonorDto.Mobile) & "', "
                strSQLQuery = strSQLQuery & "DNC_PHONE='" & EscapeSqlLiteral(_BloodBankDonorDto.LandPhone) & "', "
                strSQLQuery = strSQLQuery & "DNC_WORKPHONE='" & EscapeSqlLiteral(_BloodBankDonorDto.WorkPhone) & "', "
                strSQLQuery = strSQLQuery & "DNC_EMAILID='" & EscapeSqlLiteral(_BloodBankDonorDto.Email) & "', "
                strSQLQuery = strSQLQuery & "NC_CODE='" & EscapeSqlLiteral(_BloodBankDonorDto.NC_CODE) & "', "
                strSQLQuery = strSQLQuery & "ST_CODE='" & EscapeSqlLiteral(_BloodBankDonorDto.ST_CODE) & "', "
                ' The update is limited to the donor code and MH_CODE. It does not touch
                ' DNC_GROUP, BGC_NAME, BGC_RHTYPE, DNC_STATUS, DNC_REGPTNO or DNC_USERCODE, which
                ' only the insert path sets.
                strSQLQuery = strSQLQuery & "DNC_WEIGHT='" & EscapeSqlLiteral(Convert.ToString(_BloodBankDonorDto.Weight)) & "' where (DNC_CODE = '" + EscapeSqlLiteral(editCode) + "') and MH_CODE='" & EscapeSqlLiteral(MHCODE) & "'"
                cmd.CommandText = strSQLQuery
                cmd.ExecuteNonQuery()

                strSQLQuery = "SELECT COUNT(*) FROM COMMONCHECKLISTDATA WHERE DNC_CODE='" + EscapeSqlLiteral(editCode) + "' and MH_CODE='" & EscapeSqlLiteral(MHCODE) & "'"
                cmd.CommandText = strSQLQuery
                rowscount = CInt(cmd.ExecuteScalar())
                ' The answers are replaced only when the new list has items. All existing rows for
                ' the donor and MH_CODE are deleted, and each item is inserted again. An empty
                ' list leaves the stored answers unchanged.
                If ListofQuestionnair.Count > 0 Then
                    strSQLQuery = "DELETE FROM COMMONCHECKLISTDATA "
                    strSQLQuery = strSQLQuery & " WHERE DNC_CODE='" + EscapeSqlLiteral(editCode) + "' and MH_CODE='" & EscapeSqlLiteral(MHCODE) & "'"
                    cmd.CommandText = strSQLQuery
                    cmd.ExecuteNonQuery()
                    For Each Item In ListofQuestionnair
                        With Item
                            strSQLQuery = "INSERT INTO COMMONCHECKLISTDATA ( "
                            strSQLQuery = strSQLQuery & " CCN_SLNO,DNC_CODE,MODULECODE,CCC_ANSWER, "
                            strSQLQuery = strSQLQuery & " CCC_YESANS,CCC_NOANS,MH_CODE,US_CODE ) "
                            strSQLQuery = strSQLQuery & " VALUES( "
                            ' CCN_SLNO is written without quotes, as a numeric literal. Each
                            ' answer row is tied to the donor by DNC_CODE and MH_CODE.
                            strSQLQuery = strSQLQuery & " " & .CCN_SLNO & ",'" & EscapeSqlLiteral(editCode) & "','" + EscapeSqlLiteral(.ModuleCode) + "', "
                            strSQLQuery = strSQLQuery & " '" + EscapeSqlLiteral(.CCC_ANSWER) + "','" + EscapeSqlLiteral(.CCC_YESANS) + "','" + EscapeSqlLiteral(.CCC_NOANS) + "', '" & EscapeSqlLiteral(MHCODE) & "', "
                            strSQLQuery = strSQLQuery & " '" + EscapeSqlLiteral(.UserCode) + "')"
                            cmd.CommandText = strSQLQuery
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            ElseIf editCode = "0" Then
                Dim setdonoridbydate As Boolean = False
                Dim pfix As String = ""
                Dim _Paramset As New BloodBankParamSetingDTO
                _Paramset = GetBloodBankParaMeterSettings(Trim(MHCODE))
                ' With no settings object, the flag stays False and the prefix stays empty. With
                ' settings, the flag is True unless DonorIdYearly is exactly "N", and a non-empty
                ' DonorIdPrefix is passed on as it is.
                If Not IsNothing(_Paramset) Then
                    If _Paramset.DonorIdYearly = "N" Then
                        setdonoridbydate = False
                    Else
                        setdonoridbydate = True
                    End If
                    If _Paramset.DonorIdPrefix <> "" Then
                        pfix = _Paramset.DonorIdPrefix
                    End If
                End If
                ' The same generated ID is written both to the donor row and to each of its
                ' questionnaire rows below.
                Dim nextdonorID As String = GetNextDonorID(Trim(MHCODE), setdonoridbydate, pfix)
                strSQLQuery = ""
                ' The insert lists 34 columns, and the values below follow them in the same order.
                ' New donors always get DNC_STATUS 'Y', followed by MH_CODE and the blood group
                ' name and Rh type from the DTO.
                strSQLQuery = "insert into DONORLIST(DNC_CODE,DND_DATE,DNC_CAMPID,DNC_DONORTYPE,SA_CODE,DNC_NAME,DNC_SEX,DND_DOB,DND_AGE,DNC_ADD1,DNC_ADD2,DNC_ADD3,DNC_ADD4,"
                strSQLQuery = strSQLQuery & "DNC_NATIONALITY,DNC_OCCUPATION,DNC_MARRIED,DNC_RELATIONSTATUS,DNC_RELATION,DNC_PATIENTSTATUS,DNC_PATIENTID,DNC_MOBILE,DNC_PHONE,DNC_WORKPHONE,"
                strSQLQuery = strSQLQuery & "DNC_EMAILID,DNC_WEIGHT,DNC_GROUP,DNC_STATUS,MH_CODE,BGC_NAME,BGC_RHTYPE,DNC_USERCODE,NC_CODE,ST_CODE,DNC_REGPTNO) values("
                strSQLQuery = strSQLQuery & "'" & nextdonorID & "', "
                strSQLQuery = strSQLQuery & "to_date('" & _BloodBankDonorDto.RegDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.camp) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.DonorType) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Salution) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.DonorName) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Gender) & "', "
                strSQLQuery = strSQLQuery & "to_date('" & _BloodBankDonorDto.DOB.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " " & DateTime.Now.ToString("HH:mm:ss") & "','dd/MM/yyyy hh24:mi:ss'), "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(Convert.ToString(_BloodBankDonorDto.age)) & "', "
                '"DND_AGE"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Address1) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Street_Add2) & "', "
                '"DNC_ADD2"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Location_Add3) & "', "
                '"DNC_ADD3"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.City_Add4) & "', "
                '"DNC_ADD4"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Nationality) & "', "
                '"DNC_NATIONALITY"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Occupation) & "', "
                '"DNC_OCCUPATION"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Married) & "', "
                '"DNC_MARRIED"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.RelationStatus) & "', "
                '"DNC_RELATIONSTATUS"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Relation) & "', "
                '"DNC_RELATION"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.PatientStatus) & "', "
                '"DNC_PATIENTSTATUS"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.PatientID) & "', "
                '"DNC_PATIENTID"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Mobile) & "', "
                '"DNC_MOBILE"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.LandPhone) & "', "
                '"DNC_PHONE"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.WorkPhone) & "', "
                '"DNC_WORKPHONE"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Email) & "', "
                '"DNC_EMAILID"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(Convert.ToString(_BloodBankDonorDto.Weight)) & "', "
                '"DNC_WEIGHT"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.BloodGroup) & "', "
                '"DNC_GROUP,"
                strSQLQuery = strSQLQuery & "'Y', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(MHCODE) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.NameBloodGroup) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.RHtypeBloodGroup) & "', "
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.User) & "',"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.NC_CODE) & "',"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.ST_CODE) & "',"
                strSQLQuery = strSQLQuery & "'" & EscapeSqlLiteral(_BloodBankDonorDto.Regptno) & "'"
                strSQLQuery = strSQLQuery & ")"
                cmd.CommandText = strSQLQuery
                count = cmd.ExecuteNonQuery()
                ' Questionnaire rows are written only if the donor insert reported at least one
                ' affected row. Otherwise the method still commits and returns True with no
                ' answers saved.
                If count > 0 Then
                    For Each Item In ListofQuestionnair
                        With Item
                            strSQLQuery = "INSERT INTO COMMONCHECKLISTDATA ( "
                            strSQLQuery = strSQLQuery & " CCN_SLNO,DNC_CODE,MODULECODE,CCC_ANSWER, "
                            strSQLQuery = strSQLQuery & " CCC_YESANS,CCC_NOANS,MH_CODE,US_CODE ) "
                            strSQLQuery = strSQLQuery & " VALUES( "
                            strSQLQuery = strSQLQuery & " " & .CCN_SLNO & ",'" & nextdonorID & "','" + EscapeSqlLiteral(.ModuleCode) + "', "
                            strSQLQuery = strSQLQuery & " '" + EscapeSqlLiteral(.CCC_ANSWER) + "','" + EscapeSqlLiteral(.CCC_YESANS) + "','" + EscapeSqlLiteral(.CCC_NOANS) + "', '" & EscapeSqlLiteral(MHCODE) & "', "
                            strSQLQuery = strSQLQuery & " '" + EscapeSqlLiteral(.UserCode) + "')"
                            cmd.CommandText = strSQLQuery
                            cmd.ExecuteNonQuery()
                        End With
                    Next
                End If
            End If


            ' One commit makes the donor row and all of its answer rows permanent together, so a
            ' failure on any answer insert also discards the donor change.
            tnx.Commit()
            cn.Close()
            Return True
        Catch ex As Exception

            objAppSettings.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " " & _
                  ", Exception: " + ex.Message + " Exception Path : " + HttpContext.Current.Request.RawUrl + " - " + System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            tnx.Rollback()
            Return False
        Finally
            cmd.Dispose()
            cn.Dispose()
        End Try

    End Function

End Class
