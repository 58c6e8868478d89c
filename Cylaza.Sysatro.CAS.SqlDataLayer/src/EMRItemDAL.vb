' Reads and writes the EMR item master, doctors' favourite items, recorded complaint/exam entries
' and text templates in an Oracle database over OleDb, and hands results back as DataTables,
' Booleans or status strings. Every public method opens its own connection from AppSettings,
' builds Oracle SQL, runs it and disposes the command and connection in its Finally block. Most
' methods first store the schema prefix from GetClinicalUser in the shared sClinicalUser field and
' put it in front of table names. User values are mostly bound through AddParameter as positional
' '?' markers, so parameters must be added in the order their markers appear in the SQL text.
' Failures are logged through SaveTextToFile: readers then return Nothing, most writers return
' False, and Create and Save rethrow with a shorter message.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core


Public Class EMRItemDAL

    ''' <summary>
    ''' Schema prefix joined directly to table names such as EMR_DATAMAST, so any separator between
    ''' schema and table has to be part of this value. Most methods overwrite it from
    ''' GetClinicalUser before building SQL, so its value only belongs to the call that last set it.
    ''' </summary>
    Dim sClinicalUser As String = ""

#Region "GetEmrItems"
    ''' <summary>
    ''' Lists active master items of one type. Without a DoCode it reads EMR_DATAMAST alone and
    ''' reports Favourite as 0. With a DoCode it outer-joins that doctor's favourite rows, so every
    ''' active item still appears: Favourite becomes 1 where a favourite row exists, and the
    ''' doctor's EDN_RANK replaces EDN_ORDER. sFollowup "N" hides FOLLOWUP items, and a non-blank
    ''' sFilter is a case-insensitive substring match on the description. The two branches return
    ''' different columns: only the branch without a doctor includes EDC_REPKEY.
    ''' </summary>
    Public Function GetEmrItems(ByVal EmrItemType As EMRItemDto.EMRItemType, Optional ByVal DoCode As String = "", Optional ByVal sFilter As String = "", Optional ByVal sFollowup As String = "") As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()


            cmd.Connection = conn

            If DoCode = "" Then

                ' The item-type enum is concatenated into the text as its number, not bound as a
                ' parameter.
                sSQL = " Select EDN_SLNO,EDC_DESC,EDN_TYPE,0 Favourite,EDC_REPKEY,EDC_CONTROLDATA ,EDC_CONTROLTYPE,EDC_USERCODE,EDN_ORDER from " & sClinicalUser & "EMR_DATAMAST" & _
                           " where EDN_TYPE= " & EmrItemType
                sSQL = sSQL & " and EDN_ACTIVE=1 "
                If sFollowup = "N" Then
                    ' The comparison is case-insensitive. A row with a null EDC_REPKEY also fails
                    ' the <> test in SQL, so it is dropped as well.
                    sSQL = sSQL & " and upper(EDC_REPKEY)<>'FOLLOWUP' "
                End If
                If sFilter.Trim.Length > 0 Then
                    sSQL = sSQL & " and upper(EDC_DESC) like ? "
                    ' Wildcards go on both sides of the trimmed, uppercased text, so a filter of
                    ' "cou" binds "%COU%" and matches any description containing those letters in
                    ' any case.
                    AddParameter(cmd, "Filter", "%" & sFilter.Trim.ToUpper & "%")
                End If
                sSQL = sSQL & "order by EDN_ORDER, Upper(Trim(EDC_DESC)) "


            Else

                ' decode turns a missing favourite row (B.EDN_SLNO is null after the outer join)
                ' into 0 and an existing one into 1. nvl uses the doctor's rank where one exists
                ' and the master order everywhere else.
                sSQL = "  Select A.EDN_SLNO,A.EDC_DESC,A.EDN_TYPE,decode(B.EDN_SLNO,null,0,1) Favourite,EDC_CONTROLDATA ,EDC_CONTROLTYPE,A.EDC_USERCODE,nvl(B.EDN_RANK,A.EDN_ORDER) EDN_ORDER  from  " & _
                    sClinicalUser + "EMR_DATAMAST A, " & sClinicalUser & "EMR_DOCFAV_ITEMS B where  "
                sSQL = sSQL & " A.EDN_TYPE=  " & EmrItemType
                ' The (+) keeps the doctor condition on the outer-joined side; without it, items
                ' the doctor never marked would be dropped. This marker comes before the optional
                ' filter marker, which matches the order of the AddParameter calls.
                sSQL = sSQL & " and B.DO_CODE(+) = ?"
                AddParameter(cmd, "DoCode", DoCode)
                sSQL = sSQL & " and A.EDN_ACTIVE=1 and A.EDN_SLNO=B.EDN_SLNO(+) "
                If sFollowup = "N" Then
                    sSQL = sSQL & " and upper(A.EDC_REPKEY)<>'FOLLOWUP' "
                End If
                If sFilter.Trim.Length > 0 Then
                    sSQL = sSQL & " and upper(A.EDC_DESC) like ?  "
                    AddParameter(cmd, "Filter", "%" & sFilter.Trim.ToUpper & "%")
                End If
                sSQL = sSQL & " order by EDN_ORDER,Upper (Trim(A.EDC_DESC))  "

            End If

            cmd.CommandText = sSQL


            ' Load copies every row from the reader into the table before the Using block closes
            ' the reader. The connection is closed on success and disposed again in Finally in
            ' every case.
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            ' Logs the class, method, message and current request URL. Because it reads
            ' HttpContext.Current.Request, these methods expect to run inside a web request.
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            ' Callers learn of a failure from Nothing, as opposed to an empty table, which means
            ' the query ran and matched no rows.
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Same shape as the doctor branch of GetEmrItems, but with an inner join, so only items this
    ''' doctor has marked as favourites come back. They are ordered by the doctor's rank, falling
    ''' back to the master order, then by trimmed uppercase description.
    ''' </summary>
    Public Function GetEmrFavouriteItems(ByVal EmrItemType As EMRItemDto.EMRItemType, ByVal DoctorCode As String, Optional ByVal sFilter As String = "", Optional ByVal sFollowup As String = "") As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try

            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "  Select A.EDN_SLNO,A.EDC_DESC,A.EDN_TYPE,A.EDC_REPKEY,A.EDC_CONTROLTYPE,A.EDC_CONTROLDATA,nvl(B.EDN_RANK,A.EDN_ORDER) EDN_ORDER from  " & _
                        sClinicalUser + "EMR_DATAMAST A, " & sClinicalUser & "EMR_DOCFAV_ITEMS B where  "
            sSQL = sSQL & " A.EDN_TYPE=  " & EmrItemType
            ' There is no (+) on this condition, which is what limits the result to the doctor's
            ' favourite rows.
            sSQL = sSQL & " and B.DO_CODE = ?"
            AddParameter(cmd, "DoCode", DoctorCode)
            sSQL = sSQL & " and A.EDN_ACTIVE=1 and A.EDN_SLNO=B.EDN_SLNO "
            If sFollowup = "N" Then
                ' nvl puts a placeholder in place of a null report key before comparing, so items
                ' with no EDC_REPKEY are kept here. GetEmrItems drops them instead.
                sSQL = sSQL & " and upper(nvl(A.EDC_REPKEY,'Complaints'))<>'FOLLOWUP' "
            End If
            If sFilter.Trim.Length > 0 Then
                sSQL = sSQL & " and upper(A.EDC_DESC) like ?  "
                AddParameter(cmd, "Filter", "%" & sFilter.Trim.ToUpper & "%")
            End If
            sSQL = sSQL & " order by  nvl(EDN_RANK,EDN_ORDER),Upper(Trim(A.EDC_DESC))  "

            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region


#Region "GetEMRPastHistoryColumn"
    ''' <summary>
    ''' Returns active items of one type whose EDC_REPKEY exactly equals sFilter: the match is
    ''' case-sensitive and uses no wildcards.
    ''' </summary>
    Public Function GetEMRPastHistoryColumn(ByVal EmrItemType As EMRItemDto.EMRItemType, ByVal sFilter As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "  Select A.EDN_SLNO,A.EDC_DESC,A.EDN_TYPE,A.EDC_REPKEY from  " & _
                        sClinicalUser + "EMR_DATAMAST A where  "
            ' Here the type number is written as a quoted literal, such as '3', so Oracle converts
            ' it for the comparison with EDN_TYPE.
            sSQL = sSQL & " A.EDN_TYPE=  " & "'" & EmrItemType & "'"
            sSQL = sSQL & " and A.EDN_ACTIVE=1 and A.EDC_REPKEY=?"
            AddParameter(cmd, "RepKey", sFilter)
            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

    ''' <summary>
    ''' Builds a single "complaints" text value listing every CHIEFCOMPLAINTS entry recorded for one
    ''' consultation. Because the query is an aggregate without GROUP BY, it returns one row even
    ''' when nothing matches, and that value is then null.
    ''' </summary>
    Public Function GetEMRDiagnosisComplaints(ByVal OpnKey As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Each entry is written as its description, then "( n Years) ", "( n Months) " or "( n
            ' Days) " when the period is not 0, then ": remarks" when remarks exist. Any period
            ' type other than Y or M, including H or W, is labelled Days. For example, 'Fever'
            ' with period 3, type 'D' and remarks 'mild' becomes "Fever( 3 Days) : mild".
            ' wm_concat joins the entries with commas, DBMS_LOB.SUBSTR keeps the first 3000
            ' characters, and REPLACE doubles any single quote in the result.
            sSQL = "SELECT REPLACE(DBMS_LOB.SUBSTR(wm_concat (complaintexam.edc_desc"
            sSQL = sSQL & "|| DECODE (edn_period,0, '', '( '"
            sSQL = sSQL & "|| edn_period"
            sSQL = sSQL & "|| DECODE (edn_periodtype,'Y', ' Years) ', DECODE (edn_periodtype, 'M', ' Months) ', ' Days) ')))"
            sSQL = sSQL & "|| DECODE (edc_remarks, NULL, '', ': '"
            sSQL = sSQL & "|| edc_remarks)),3000,1),'''', '''''') complaints "
            sSQL = sSQL & "FROM " & sClinicalUser & "COMPLAINTEXAM, "
            sSQL = sSQL & "" & sClinicalUser & "emr_datamast "
            sSQL = sSQL & "WHERE COMPLAINTEXAM.edn_slno = emr_datamast.edn_slno "
            sSQL = sSQL & "AND OPN_KEY                 = ? "
            AddParameter(cmd, "OpnKey", OpnKey)
            sSQL = sSQL & "AND edc_repkey              ='CHIEFCOMPLAINTS'"

            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#Region "GetDictionaryWords"
    ''' <summary>
    ''' Prefix search on the medical dictionary, returning at most NoOfWords words in alphabetical
    ''' order ignoring case.
    ''' </summary>
    Public Function GetDictionaryWords(ByVal sFilter As String, Optional ByVal NoOfWords As Integer = 50) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            sSQL = "Select mdc_word from ("

            sSQL = sSQL & " Select mdc_word from " & sClinicalUser & "meddictionary" & _
                           " where upper(mdc_word) like ?"
            ' Only a trailing % is added, so "ab" matches words starting with AB in any case. The
            ' filter is not trimmed here.
            AddParameter(cmd, "Filter", sFilter.ToUpper & "%")
            sSQL = sSQL & " order by upper(mdc_word)"

            ' ROWNUM is applied outside the sorted inner query, so the rows kept are the first
            ' NoOfWords alphabetically and not whichever rows were read first. NoOfWords is
            ' concatenated as a number.
            sSQL = sSQL & " ) where rownum <= " & NoOfWords

            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt

        Catch ex As Exception

            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")

            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "RefDoctor"
    ''' <summary>
    ''' Lists active referring doctors (DOC_STATUS 'Y') by code and name, optionally only those
    ''' whose name starts with sFilter.
    ''' </summary>
    Public Function GetRequestDoctor(ByVal sFilter As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sSQL = "SELECT DO_CODE,DOC_NAME "
            sSQL = sSQL & "  FROM REFDOCTOR WHERE DOC_STATUS='Y'"

            If sFilter <> "" Then
                ' The filter has its quotes doubled, is trimmed and uppercased, and then goes
                ' inside the literal. DOC_NAME is compared as stored, without upper().
                sSQL = sSQL & "  AND DOC_NAME LIKE '" & Replace(sFilter, "'", "''").Trim.ToUpper & "%' "
            End If

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "GetRefDoctors"
    ''' <summary>
    ''' Lists active referring doctors with their hospital and department descriptions, sorted by
    ''' name. The (+) outer joins keep doctors who have no hospital or department, and those two
    ''' columns are then null for them.
    ''' </summary>
    Public Function GetRefDoctors(ByVal sFilter As String, Optional ByVal Reffhosp As String = "", Optional ByVal refDocode As String = "") As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            sSQL = "SELECT DO_CODE,INITCAP(DOC_NAME) DOC_NAME,NVL2(RHC_DESC,RHC_DESC,'')  RHC_DESC,NVL2(DPC_DESC,DPC_DESC,'') DPC_DESC  "
            sSQL = sSQL & "  FROM REFDOCTOR ,REFHOSP,DEPARTMENT"
            sSQL = sSQL & " WHERE  REFDOCTOR.RH_CODE=REFHOSP.RH_CODE(+) "
            sSQL = sSQL & "  AND REFDOCTOR.DP_CODE=DEPARTMENT.DP_CODE(+) "
            sSQL = sSQL & " AND DOC_STATUS='Y' "
            If sFilter <> "" Then
                ' This is a contains match, unlike the prefix match in GetRequestDoctor. The name
                ' filter is written inline, with quotes doubled, while the doctor code below is
                ' bound; it is the only marker in this query.
                sSQL = sSQL & "  AND DOC_NAME LIKE '%" & Replace(sFilter, "'", "''").Trim.ToUpper & "%' "
            End If
            If refDocode <> "" Then
                sSQL = sSQL & " AND DO_CODE=? "
                AddParameter(cmd, "DoCode", refDocode)
            End If
            sSQL = sSQL & "  ORDER BY DOC_NAME"

            cmd.CommandText = sSQL
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing

        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region


#Region "AddRemoveFavourite"
    ''' <summary>
    ''' With nType 0, inserts a favourite row for the doctor, using the item's SortOrder as its
    ''' starting rank. Any other value deletes the doctor's favourite row for that item. Returns
    ''' True once the statement has run, even if the delete matched no row, and False after logging
    ''' any database failure.
    ''' </summary>
    Public Function AddRemoveFavourite(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal nType As Integer) As Boolean
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            If nType = 0 Then

                ' SortOrder is written into the SQL as a literal, while the other three values are
                ' bound. The three AddParameter calls follow the marker order: EDN_SLNO, DO_CODE,
                ' EDC_USERCODE.
                sSQL = "Insert into " & sClinicalUser & "EMR_DOCFAV_ITEMS " & _
                           "(EDN_SLNO, DO_CODE,EDC_USERCODE,EDN_RANK) " & _
                           "values(?" & _
                           ",?,?," & _emrDto.SortOrder & ")"
                AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
                AddParameter(cmd, "DoCode", DoCode)
                AddParameter(cmd, "UserCode", _emrDto.UserCode)

            Else

                sSQL = "delete from  " & sClinicalUser & "EMR_DOCFAV_ITEMS where EDN_SLNO=? and " & "DO_CODE=?"
                AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
                AddParameter(cmd, "DoCode", DoCode)

            End If

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            conn.Close()

            Return True
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "DeleteFavourite"
    ''' <summary>
    ''' Removes a master item only if no recorded entry uses it. It adds up the matching row counts
    ''' in COMPLAINTEXAM, OPCOMPLAINTEXAM and IPCOMPLAINTEXAM. Only when the total is 0 does it
    ''' delete the EMR_DATAMAST row and then this doctor's favourite row. Returns "1" after
    ''' deleting, a message when entries exist, and after an exception the Boolean False converted
    ''' to the string "False".
    ''' </summary>
    Public Function DeleteFavourite(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As String
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim sCount As Double

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "select sum(cnt) from (" & _
                        "select count(EDN_SLNO) cnt from " & sClinicalUser & "COMPLAINTEXAM " & _
                        "where EDN_SLNO=? "

            sSQL = sSQL & "UNION ALL " & _
                          "select count(EDN_SLNO) cnt from " & sClinicalUser & "OPCOMPLAINTEXAM " & _
                          "where EDN_SLNO=? "

            sSQL = sSQL & "UNION ALL " & _
                               "select count(EDN_SLNO) cnt from " & sClinicalUser & "IPCOMPLAINTEXAM " & _
                               "where EDN_SLNO=?) "
            ' The same serial is bound three times because OleDb markers are positional: each '?'
            ' in the three UNION ALL branches takes the next parameter in order.
            AddParameter(cmd, "SerialNo1", _emrDto.SerialNo)
            AddParameter(cmd, "SerialNo2", _emrDto.SerialNo)
            AddParameter(cmd, "SerialNo3", _emrDto.SerialNo)
            cmd.CommandText = sSQL
            ' Each branch's COUNT always returns a row, so the SUM gives a number and not null.
            ' For example, 2 + 0 + 1 gives 3, and the delete is refused.
            sCount = cmd.ExecuteScalar()

            If sCount = 0 Then
                sSQL = "delete from " & sClinicalUser & "EMR_DATAMAST where EDN_SLNO=?"
                ' Parameters are cleared before every new statement on this shared command.
                ' Otherwise the three parameters left from the count query would be bound to the
                ' new markers.
                cmd.Parameters.Clear()
                AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                sSQL = "delete from  " & sClinicalUser & "EMR_DOCFAV_ITEMS where EDN_SLNO=? and " & "DO_CODE=?"
                cmd.Parameters.Clear()
                AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
                AddParameter(cmd, "DoCode", DoCode)
                cmd.CommandText = sSQL
                cmd.ExecuteNonQuery()

                conn.Close()

                Return "1"
            Else
                conn.Close()
                Return "Cannot delete, transaction exist"
            End If

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "SaveItemOrder"
    ''' <summary>
    ''' Stores a new position for an item. It first sets the doctor's EDN_RANK to SortOrder, then
    ''' checks the master order. For example, take type 2, item 15 and SortOrder 4. If item 15
    ''' already has EDN_ORDER 4, it returns "1". If no type-2 item has order 4, item 15 moves there
    ''' and it returns "1". If item 9 holds order 4, it returns "Order duplicate", and the rank
    ''' update already made stays. Exceptions return the string "False".
    ''' </summary>
    Public Function SaveItemOrder(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As String
        Dim clsSetting As New AppSettings
        Dim CMD As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSQL As String = ""
        Dim Count As Double

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()

            CMD.Connection = conn

            sSQL = "UPDATE " & sClinicalUser & "EMR_DOCFAV_ITEMS" & _
                    " SET EDN_RANK=" & _emrDto.SortOrder & "  where DO_CODE=? and EDN_SLNO=" & Val(_emrDto.SerialNo)
            AddParameter(CMD, "DoCode", DoCode)

            CMD.CommandText = sSQL
            CMD.ExecuteNonQuery()

            ' Checks whether this item already sits at the requested order in the master, in which
            ' case nothing more needs to change.
            sSQL = "select count(EDN_ORDER) cnt from " & sClinicalUser & "EMR_DATAMAST" & _
                    " where EDN_TYPE=" & _emrDto.ItemType & " and EDN_ORDER=" & _emrDto.SortOrder & _
                    " and EDN_SLNO=?"
            CMD.Parameters.Clear()
            AddParameter(CMD, "SerialNo", _emrDto.SerialNo)

            CMD.CommandText = sSQL
            Count = CMD.ExecuteScalar()

            If Count > 0 Then
                conn.Close()
                Return "1"
            Else
                ' Counts every item of the type at the target order. The previous query has
                ' already ruled out this item, so any match here is a different item.
                sSQL = "select count(EDN_ORDER) cnt from " & sClinicalUser & "EMR_DATAMAST" & _
                       " where EDN_TYPE=" & _emrDto.ItemType & " and EDN_ORDER=" & _emrDto.SortOrder
                CMD.Parameters.Clear()
                CMD.CommandText = sSQL
                Count = CMD.ExecuteScalar()

                If Count = 0 Then
                    sSQL = "UPDATE " & sClinicalUser & "EMR_DATAMAST" & _
                        " SET EDN_ORDER=" & _emrDto.SortOrder & "  where EDN_TYPE=" & _emrDto.ItemType & " and EDN_SLNO=?"
                    AddParameter(CMD, "SerialNo", _emrDto.SerialNo)

                    CMD.CommandText = sSQL
                    CMD.ExecuteNonQuery()

                    conn.Close()
                    Return "1"
                Else
                    conn.Close()
                    Return "Order duplicate"
                End If

            End If

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            CMD.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "Create"
    ''' <summary>
    ''' Adds a master item. The new EDN_SLNO is the highest serial across all types plus one (1 for
    ''' an empty table), and EDN_ORDER is the highest order within the item's type plus one, which
    ''' puts the item last. For example, if the highest serial is 120 and type 2 uses orders 1 to 7,
    ''' the row gets serial 121 and order 8.
    ''' </summary>
    Public Function Create(ByVal _emrDto As EMRItemDto) As Boolean
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""
        Dim iSortOrder As Double

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "select nvl(max(EDN_SLNO),0)+1 MaxSlNo from " & sClinicalUser & "EMR_DATAMAST"
            cmd.CommandText = sSQL
            ' The new serial is written straight into the DTO, so the caller can read the key
            ' after the call even though the method only returns a Boolean. The DTO keeps this
            ' value even if the insert then fails.
            _emrDto.SerialNo = cmd.ExecuteScalar()

            sSQL = "select nvl(max(EDN_ORDER),0)+1 MaxSlNo from " & sClinicalUser & "EMR_DATAMAST" & _
                   " where EDN_TYPE=" & _emrDto.ItemType & ""
            cmd.CommandText = sSQL
            iSortOrder = cmd.ExecuteScalar()

            sSQL = "Insert into " & sClinicalUser & "EMR_DATAMAST (" & _
                "EDN_SLNO" & _
                ",EDC_DESC,EDN_TYPE,  " & _
                "EDC_USERCODE,EDC_REPKEY,EDN_ORDER) " & _
                "values(" & _emrDto.SerialNo & _
                ",?," & _
                 _emrDto.ItemType & _
                ",?," & _
                "?," & _
                iSortOrder & ")"
            ' The three markers in the values list are, in order, description, user code and
            ' report key. The serial, type and sort order are already written into the text.
            AddParameter(cmd, "Description", _emrDto.Description)
            AddParameter(cmd, "UserCode", _emrDto.UserCode)
            AddParameter(cmd, "RepKey", _emrDto.EdnRepKey)

            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            conn.Close()

            Return True
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A database error that mentions the UK_EMR_DATAMAST_DESC constraint is rethrown as
            ' "Item Already Exists."; any other error becomes "Failed to Add Item.". Both keep the
            ' original as the inner exception, and unlike the readers this method never returns on
            ' failure.
            If ex.Message.ToUpper.IndexOf("UK_EMR_DATAMAST_DESC") > 0 Then
                Throw New Exception("Item Already Exists.", ex)
            End If
            Throw New Exception("Failed to Add Item.", ex)
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Save - Complaints/Exam"

    ''' <summary>
    ''' Replaces all complaint/exam entries of one type on a consultation inside one transaction. It
    ''' creates the consultation first if the visit has none. Then it rewrites the entries with
    ''' fresh order numbers and updates the visit's follow-up value. Any failure rolls back the
    ''' whole transaction, and the exception is rethrown.
    ''' </summary>
    Public Function Save(ByVal _EmrItemsDtoList As List(Of EMRItemDto), ByVal _opConsultDto As OpConsultDto, ByVal _Itemtype As EMRItemDto.EMRItemType) As Boolean
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim dbfun As New ClassDbFunctions
        Dim opConsultDal As New OpConsultDAL
        Dim oldopConsultDto As New OpConsultDto
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim FollowupNo As String = ""
        Dim CnCnt As Integer
        'Current Local database connection transaction
        Dim transaction As OleDb.OleDbTransaction

        Try
            ' Read before _opConsultDto may be replaced by the stored consultation, so the
            ' caller's follow-up value is the one written to visitdetl.
            FollowupNo = _opConsultDto.FollowUpVisit
            sClinicalUser = clsSetting.GetClinicalUser()

            ' This lookup runs through OpConsultDal before this connection and transaction exist,
            ' and its key decides whether a new consultation is inserted.
            oldopConsultDto = opConsultDal.GetOpConsultation(_opConsultDto.VisitSlNo, _opConsultDto.PatientNo, _opConsultDto.DoctorCode, "N")

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()

            cmd.Connection = conn
            transaction = conn.BeginTransaction
            cmd.Transaction = transaction

            ' A key of 0 means no consultation is stored yet. The new one is saved on this
            ' connection and transaction, so a later failure rolls it back together with the
            ' entries. When one exists, the stored DTO replaces the passed one, so its user code,
            ' visit and patient values are used from here on.
            If oldopConsultDto.OpnKey = 0 Then
                'save opConsult
                _opConsultDto = opConsultDal.Save(_opConsultDto, conn, transaction, "")
            Else
                _opConsultDto = oldopConsultDto
            End If

            ' Covers a save that came back without a key. Throwing goes to the Catch, which rolls
            ' back.
            If _opConsultDto.OpnKey = 0 Then
                Throw New Exception("Failed to Save OpConsultation.")
            End If

            ' Deleting first and then inserting makes the call a full replacement. Entries of this
            ' type that are missing from the list disappear, an empty list clears them, and
            ' entries of other types on the consultation are left alone.
            sSql = "Delete from " & sClinicalUser & "COMPLAINTEXAM where opn_key=" & _opConsultDto.OpnKey & " and CEN_TYPE=" & _Itemtype
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            For Each itm As EMRItemDto In _EmrItemsDtoList
                With itm
                    ' CnCnt starts at 0, so the first item gets CEN_SLNO 1, the next 2, and so on
                    ' in list order. LoadCompExam later shows the entries sorted by this number.
                    CnCnt = CnCnt + 1
                    sSql = " insert into " & sClinicalUser & "COMPLAINTEXAM(OPN_KEY, CEN_TYPE, CEN_SLNO, EDN_SLNO, EDC_DESC, EDN_PERIOD,  "
                    sSql = sSql & "EDN_PERIODTYPE, EDC_REMARKS, ED_DATE, US_CODE,EDN_NO,EDN_YES) "
                    sSql = sSql & "values ( " & _opConsultDto.OpnKey & ", "
                    sSql = sSql & "" & (.ItemType) & ", "
                    sSql = sSql & "" & CnCnt & ", "
                    sSql = sSql & "" & Val(.SerialNo) & ", "
                    ' Single quotes in the description and remarks are doubled so the text stays
                    ' inside its literal; for example, patient's is written as patient''s. Period,
                    ' UsedNo and UsedYes are written as bare values.
                    sSql = sSql & "'" & (.Description.Replace("'", "''")) & "', "
                    sSql = sSql & "" & (.Period) & ", "
                    ' GetPeriodType stores a one-letter code, which the LoadCompExam queries turn
                    ' back into numbers 1 to 5 with DECODE.
                    sSql = sSql & "'" & GetPeriodType(.PeriodType) & "', "
                    sSql = sSql & "'" & (.Remarks.Replace("'", "''")) & "', "
                    sSql = sSql & "sysdate, "
                    sSql = sSql & "?, "
                    sSql = sSql & "" & (.UsedNo) & ", "
                    sSql = sSql & "" & (.UsedYes) & ") "
                    ' The user code is the only bound value in each insert, so the list is reset
                    ' on every pass to keep exactly one parameter for the one marker.
                    cmd.Parameters.Clear()
                    AddParameter(cmd, "UserCode", _opConsultDto.UserCode)
                    cmd.CommandText = sSql
                    cmd.ExecuteNonQuery()
                End With
            Next


            ' Runs inside the same transaction, so the follow-up value and the entries are
            ' committed or rolled back together.
            sSql = "Update visitdetl set vsc_followup=? where vsc_slno=? and pt_no=?"
            cmd.Parameters.Clear()
            AddParameter(cmd, "FollowUp", FollowupNo)
            AddParameter(cmd, "VisitSlNo", _opConsultDto.VisitSlNo)
            AddParameter(cmd, "PatientNo", _opConsultDto.PatientNo)
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            transaction.Commit()
            conn.Close()
            Return True

        Catch ex As Exception
            ' transaction is only set once BeginTransaction has run, so failures in the lookup or
            ' while opening the connection skip the rollback.
            If transaction IsNot Nothing Then transaction.Rollback()
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            ' A message that mentions PR_COMPLAINTEXAM is reported as a primary key violation.
            ' Every other failure is wrapped as a generic save failure, keeping the original as
            ' the inner exception.
            If ex.Message.Contains("PR_COMPLAINTEXAM") Then
                Throw New Exception("Primary Key Violation Found.", ex)
            Else
                Throw New Exception("Failed to Save Complaint/Exam.", ex)
            End If
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Maps the period enum to the letter stored in EDN_PERIODTYPE: Hours H, Days D, Weeks W,
    ''' Months M, Years Y. Any other value gives an empty string.
    ''' </summary>
    Private Function GetPeriodType(ByVal periodType As EMRItemDto.PeriodTypes) As String
        Select Case periodType
            Case EMRItemDto.PeriodTypes.Hours
                Return "H"
            Case EMRItemDto.PeriodTypes.Months
                Return "M"
            Case EMRItemDto.PeriodTypes.Days
                Return "D"
            Case EMRItemDto.PeriodTypes.Weeks
                Return "W"
            Case EMRItemDto.PeriodTypes.Years
                Return "Y"
            Case Else
                Return ""
        End Select
    End Function

    ''' <summary>
    ''' Loads recorded entries together with their master item, favourite rank, user, doctor and
    ''' speciality details. Alldata "Y" reads every consultation of PtNo, optionally for one doctor,
    ''' newest key first. Otherwise PrevData "Previous" reads the newest consultation with entries
    ''' for that patient, doctor and session hospital, and any other value reads OpnKey.
    ''' CompExamType limits the entry type, and rowCnt above 0 keeps that many rows by rowno.
    ''' </summary>
    Public Function LoadCompExam(ByVal OpnKey As Long, Optional ByVal CompExamType As String = Nothing, Optional ByVal PtNo As String = "", Optional ByVal DoCode As String = "", Optional ByVal PrevData As String = "", Optional ByVal Alldata As String = "", Optional ByVal rowCnt As Integer = 0) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim sOpnKeySql As String = ""
        Dim OphNo As String = ""
        Dim OhpNoTemp As String = ""


        OhpNoTemp = ""

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            ' This lookup always runs, whatever the flags. MAX over the join gives the newest
            ' consultation key that has at least one entry for this patient, doctor and the
            ' session's HoCode.
            sOpnKeySql = "SELECT MAX(B.OPN_KEY) OPN_KEY FROM " + sClinicalUser + "OPPATIENTCONSULT A," + sClinicalUser + "COMPLAINTEXAM B WHERE A.OPN_KEY = B.OPN_KEY AND A.PT_NO = ? AND A.DO_CODE = ?  AND A.OPC_MHCODE=? "
            AddParameter(cmd, "PtNo", PtNo)
            AddParameter(cmd, "DoCode", DoCode)
            AddParameter(cmd, "HoCode", System.Web.HttpContext.Current.Session("HoCode"))

            cmd.CommandText = sOpnKeySql
            OhpNoTemp = cmd.ExecuteScalar().ToString
            ' Cleared so the three lookup values are not bound to the main query's markers.
            cmd.Parameters.Clear()

            sSql = " select * from ( SELECT A.OPN_KEY OPN_KEY, A.CEN_TYPE COMPEXAMTYPE, A.CEN_SLNO ORDERSLNO, A.EDN_SLNO ITEMSLNO, A.EDC_DESC DESCRIPTION, A.EDN_PERIOD PERIOD,   "
            sSql = sSql & " DECODE(A.EDN_PERIODTYPE,'H',1,'D',2,'W',3,'M',4,'Y',5,0) PERIODTYPE, A.EDC_REMARKS REMARKS, A.ED_DATE EDITDATE, A.EDN_NO USENO, A.EDN_YES USEYES, "
            sSql = sSql & " B.EDC_REPKEY REPORTKEY,A.US_CODE USERCODE, nvl(users.usc_realname,USERS.USC_NAME) username,(nvl(salutation.sac_alias,'Dr.')||' '||doctor.doc_name) as doc_name,B.EDC_REPKEY, "
            ' rowno numbers all selected rows by CEN_SLNO and then description. With Alldata "Y"
            ' this numbering runs across all consultations together, and the outer rowCnt filter
            ' cuts on it.
            sSql = sSql & " B.EDC_CONTROLDATA,B.EDC_CONTROLTYPE,nvl(EMR_DOCFAV_ITEMS.EDN_RANK,B.EDN_ORDER) EDN_ORDER, row_number() over(order by  A.CEN_SLNO, A.EDC_DESC ) rowno,oppatientconsult.VSD_DATE,speciality.Dp_CODE "
            sSql = sSql & " FROM " & sClinicalUser & "COMPLAINTEXAM A, " & sClinicalUser & "EMR_DATAMAST B ,USERS," & sClinicalUser & "oppatientconsult ,doctor,salutation,speciality," & sClinicalUser & "EMR_DOCFAV_ITEMS "

            If Alldata = "Y" Then
                sSql = sSql + " WHERE oppatientconsult.pt_no = ? "
                AddParameter(cmd, "PtNo", PtNo)
                If DoCode <> "" Then
                    sSql = sSql + " AND oppatientconsult.Do_Code = ? "
                    AddParameter(cmd, "DoCode", DoCode)
                End If
            Else
                If PrevData = "Previous" Then
                    sSql = sSql + " WHERE A.OPN_KEY = ? "
                    AddParameter(cmd, "OpnKey", OhpNoTemp)
                Else
                    sSql = sSql + " WHERE A.OPN_KEY = " & OpnKey
                End If
            End If

            ' The (+) on B keeps entries whose master item is missing or has a different type;
            ' their master columns come back null.
            sSql = sSql + " AND A.EDN_SLNO = B.EDN_SLNO(+) "
            sSql = sSql + " AND A.CEN_TYPE = B.EDN_type(+)"
            sSql = sSql + " and A.EDN_SLNO=EMR_DOCFAV_ITEMS.EDN_SLNO(+)"
            ' This marker always follows the marker or markers of the consultation selector, then
            ' the optional type marker follows it. The AddParameter calls run in that same order,
            ' so moving a clause means moving its call too.
            sSql = sSql & " and EMR_DOCFAV_ITEMS.do_Code(+)=?"
            AddParameter(cmd, "FavDoCode", DoCode)
            sSql = sSql & " AND doctor.sp_code= speciality.sp_code "

            If Not IsNothing(CompExamType) Then
                sSql = sSql + " AND A.CEN_TYPE=  ?"
                AddParameter(cmd, "CompExamType", CompExamType)
            End If

            sSql = sSql + " AND  A.US_CODE=USERS.US_CODE(+)"
            sSql = sSql + "   and A.opn_key=oppatientconsult.opn_key"
            sSql = sSql + " and oppatientconsult.do_code=doctor.do_code"
            sSql = sSql + " and doctor.sa_code=salutation.sa_code(+)"
            If Alldata = "Y" Then
                sSql = sSql + " ORDER BY A.OPN_KEY DESC,A.CEN_SLNO, A.EDC_DESC) "
            Else
                sSql = sSql + " ORDER BY A.CEN_SLNO, A.EDC_DESC) "
            End If
            If rowCnt > 0 Then
                sSql = sSql + "  where rowno<=" & rowCnt & " "
            End If


            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()

            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's entries of one type from every consultation except OpnKey at the
    ''' session's hospital. Results are ordered newest visit first, then by consultation key and
    ''' CEN_SLNO. EditDate here is the visit date as dd/MM/yyyy text, not the edit time. rowno
    ''' numbers all rows together by CEN_SLNO and description, independent of the visit order.
    ''' </summary>
    Public Function LoadCompExam(ByVal OpnKey As Long, ByVal PatientNumber As String, ByVal CompExamType As EMRItemDto.EMRItemType) As DataTable
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim OpnKeyTemp As String = ""
        Dim sSql As String = ""

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            sSql = "   SELECT A. OPN_KEY,row_number() over(order by  A.CEN_SLNO, A.EDC_DESC ) rowno, "
            sSql = sSql & "         A.CEN_TYPE CompExamType, "
            sSql = sSql & "        A. CEN_SLNO OrderSlno, "
            sSql = sSql & "         A.EDN_SLNO ItemSlno, "
            sSql = sSql & "         A.EDC_DESC description, "
            sSql = sSql & "         A.EDN_PERIOD Period, "
            sSql = sSql & "         DECODE (A.EDN_PERIODTYPE, "
            sSql = sSql & "                 'H', 1, "
            sSql = sSql & "                 'D', 2, "
            sSql = sSql & "                 'W', 3, "
            sSql = sSql & "                 'M', 4, "
            sSql = sSql & "                 'Y', 5, "
            sSql = sSql & "                 0) "
            sSql = sSql & "           PeriodType, "
            sSql = sSql & "         A. EDC_REMARKS Remarks, "
            sSql = sSql & "          to_char(B.VSD_DATE,'dd/MM/yyyy') EditDate, "
            sSql = sSql & "         A.EDN_NO UseNo, "
            sSql = sSql & "          A.EDN_YES UseYes "
            sSql = sSql & "    FROM " & sClinicalUser & "COMPLAINTEXAM A ," & sClinicalUser & "oppatientconsult  B  "
            ' OpnKey is written as a quoted literal, so Oracle converts it for the comparison.
            sSql = sSql & "    Where A.OPN_KEY=B.OPN_KEY AND B.PT_NO=? And A.OPN_KEY <>'" & OpnKey & "' and A.CEN_TYPE= " & CompExamType
            AddParameter(cmd, "PatientNumber", PatientNumber)
            sSql = sSql & " AND B.OPC_MHCODE=? "
            ' Limits the rows to the hospital code held in the web session. This marker comes
            ' after the patient number, matching the call order.
            AddParameter(cmd, "HoCode", System.Web.HttpContext.Current.Session("HoCode"))
            sSql = sSql & "ORDER BY  B.VSD_DATE DESC,A.OPN_KEY DESC,A.CEN_SLNO,A.EDC_DESC "

            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()

            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns a patient's entries of one type from roughly the last rowcount visit dates up to
    ''' VisitDate. For example, with visits on days 1, 5, 9 and 12 of a month, VisitDate on day 12
    ''' and rowcount 3, the oldest of the three latest dates is day 5. The window then runs from day
    ''' 4 at 00:00 to day 13 at 23:59:59, so a visit on day 13 is included too.
    ''' </summary>
    Public Function LoadCompExam(ByVal OpnKey As Long, ByVal PatientNumber As String, ByVal CompExamType As EMRItemDto.EMRItemType, ByVal VisitDate As Date, Optional ByVal rowcount As Integer = 5) As DataTable
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim OldestVisitdatetime As Date

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            ' The inner query sorts distinct visit dates newest first, and ROWNUM keeps the first
            ' rowcount of them. min over those rows is therefore the oldest of the most recent
            ' visits.
            sSql = "  Select min(VSD_DATE) "
            sSql = sSql & " from "
            sSql = sSql & "( select  distinct VSD_DATE "
            sSql = sSql & "from "
            sSql = sSql + sClinicalUser + "oppatientconsult "
            sSql = sSql & "where VSD_DATE  IS NOT Null and "
            ' Formatting with the invariant culture makes the text follow the dd/MM/yyyy mask
            ' given to to_date, whatever the server's regional settings.
            sSql = sSql & " VSD_DATE<=to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') And  PT_NO=?"
            AddParameter(cmd, "PatientNumber", PatientNumber)
            sSql = sSql & " order by VSD_DATE desc) "
            sSql = sSql & "where "
            sSql = sSql + "ROWNUM <=" & rowcount

            cmd.CommandText = sSql
            ' If the patient has no visit on or before VisitDate, min returns null and the
            ' conversion to Date throws. The Catch then returns Nothing.
            OldestVisitdatetime = cmd.ExecuteScalar()

            ' Now Give the Required Date details
            sSql = "   SELECT A. OPN_KEY,row_number() over(order by  A.CEN_SLNO, A.EDC_DESC ) rowno, B.VSD_DATE, "
            sSql = sSql & "         A.CEN_TYPE CompExamType, "
            sSql = sSql & "        A. CEN_SLNO OrderSlno, "
            sSql = sSql & "         A.EDN_SLNO ItemSlno, "
            sSql = sSql & "         A.EDC_DESC description, "
            sSql = sSql & "         A.EDN_PERIOD Period, "
            sSql = sSql & "         DECODE (A.EDN_PERIODTYPE, "
            sSql = sSql & "                 'H', 1, "
            sSql = sSql & "                 'D', 2, "
            sSql = sSql & "                 'W', 3, "
            sSql = sSql & "                 'M', 4, "
            sSql = sSql & "                 'Y', 5, "
            sSql = sSql & "                 0) "
            sSql = sSql & "           PeriodType, "
            sSql = sSql & "         A. EDC_REMARKS Remarks, "
            sSql = sSql & "          A.ED_DATE EditDate, "
            sSql = sSql & "         A.EDN_NO UseNo, "
            sSql = sSql & "          A.EDN_YES UseYes "
            sSql = sSql & "    FROM " & sClinicalUser & "COMPLAINTEXAM A ," & sClinicalUser & "oppatientconsult  B  "
            sSql = sSql & "    Where A.OPN_KEY=B.OPN_KEY AND B.PT_NO=? and A.CEN_TYPE= " & CompExamType
            ' Cleared because the date query's parameter is still attached; this query has one
            ' marker, for the patient number.
            cmd.Parameters.Clear()
            AddParameter(cmd, "PatientNumber", PatientNumber)
            ' The -1 and +1 widen the window by a whole day on each side of the oldest date and of
            ' VisitDate.
            sSql = sSql & " And B.VSD_DATE between to_date('" & OldestVisitdatetime.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss')-1 "
            sSql = sSql & " And to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss')+1 "
            sSql = sSql & "ORDER BY B.VSD_DATE DESC "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()

            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

    ''' <summary>
    ''' Runs the same oldest-of-recent-visit-dates query as the date-window LoadCompExam and returns
    ''' only that date. On any failure, including a patient with no visits, Return Nothing gives the
    ''' default Date value.
    ''' </summary>
    Public Function PreviousVisitDate(ByVal PatientNumber As String, ByVal VisitDate As Date, Optional ByVal rowcount As Integer = 5) As Date
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Dim OldestVisitdatetime As Date

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            sSql = "  Select min(VSD_DATE) "
            sSql = sSql & " from "
            sSql = sSql & "( select  distinct VSD_DATE "
            sSql = sSql & "from "
            sSql = sSql + sClinicalUser + "oppatientconsult "
            sSql = sSql & "where VSD_DATE  IS NOT Null and "
            sSql = sSql & " VSD_DATE<=to_date('" & VisitDate.ToString("dd/MM/yyyy", System.Globalization.CultureInfo.InvariantCulture) & "','dd/MM/yyyy') And  PT_NO=?"
            AddParameter(cmd, "PatientNumber", PatientNumber)
            sSql = sSql & " order by VSD_DATE desc) "
            sSql = sSql & "where "
            sSql = sSql + "ROWNUM <=" & rowcount

            cmd.CommandText = sSql
            OldestVisitdatetime = cmd.ExecuteScalar()

            conn.Close()

            Return OldestVisitdatetime
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#Region "Procedure Tempates"

    ''' <summary>
    ''' With a doctor code and ShowAll False, lists the active procedures linked to the department
    ''' of that doctor's speciality. Otherwise it lists every active procedure. Both are sorted by
    ''' description.
    ''' </summary>
    Public Function LoadProcedureTemplates(ByVal DoCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Dim xml As String = ""
        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn


            If DoCode <> "" And Not ShowAll Then

                sSql = "SELECT COMMONPROCEDUREMAST.CO_CODE, COMMONPROCEDUREMAST.COC_DESC"
                sSql = sSql & "  FROM COMMONPROCEDUREMAST,"
                sSql = sSql & "  Commonproceduremast_Dept,"
                sSql = sSql & "  doctor,"
                sSql = sSql & "  speciality"

                sSql = sSql & "   WHERE     COMMONPROCEDUREMAST.COC_STATUS = 'Y'"
                sSql = sSql & "   AND speciality.dp_code = Commonproceduremast_Dept.dp_code(+)"
                sSql = sSql & "   AND doctor.do_code = ?"
                AddParameter(cmd, "DoCode", DoCode)
                sSql = sSql & "     AND speciality.sp_code(+) = doctor.sp_code"
                ' This join has no (+), so only procedures that have a department link can appear
                ' in the doctor-filtered list.
                sSql = sSql & "  AND COMMONPROCEDUREMAST.co_code = Commonproceduremast_Dept.co_code"


            Else
                sSql = "SELECT CO_CODE,COC_DESC"
                sSql = sSql & " FROM COMMONPROCEDUREMAST WHERE COC_STATUS='Y'"
            End If
            sSql = sSql & " order by COC_DESC"
            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()
            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Makes the same choice as LoadProcedureTemplates. A doctor code without ShowAll keeps active
    ''' special-care templates whose SCC_DPCODE equals the department of the doctor's speciality.
    ''' That department comes from a single-row subquery, so more than one matching row makes Oracle
    ''' raise an error, and the method returns Nothing.
    ''' </summary>
    Public Function LoadSpecialcareTemplates(ByVal DoCode As String, Optional ByVal ShowAll As Boolean = False) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Dim xml As String = ""
        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn


            If DoCode <> "" And Not ShowAll Then
                sSql = " select SPECIALCARETEMPLATEMAST.SCC_CODE,SPECIALCARETEMPLATEMAST.SCC_DESC "
                sSql = sSql & "  from SPECIALCARETEMPLATEMAST "
                sSql = sSql & "  where SPECIALCARETEMPLATEMAST.SCC_STATUS='Y' AND "
                sSql = sSql & "  SPECIALCARETEMPLATEMAST.SCC_DPCODE= "
                sSql = sSql & "  (SELECT DP_CODE FROM SPECIALITY,DOCTOR WHERE DOCTOR.SP_CODE=SPECIALITY.SP_CODE AND DO_CODE=?)"
                AddParameter(cmd, "DoCode", DoCode)
            Else
                sSql = "SELECT SPECIALCARETEMPLATEMAST.SCC_CODE,SPECIALCARETEMPLATEMAST.SCC_DESC "
                sSql = sSql & "   FROM SPECIALCARETEMPLATEMAST WHERE SCC_STATUS='Y'"
            End If
            sSql = sSql & " order by SCC_DESC"
            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()
            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "LoadPrevData"

    ''' <summary>
    ''' Returns the doctor's favourite row for one item, including the load-previous and mandatory
    ''' flags. An empty table means the item is not one of that doctor's favourites. SlNo is written
    ''' as a quoted literal, and only the doctor code is bound.
    ''' </summary>
    Public Function LoadPrevData(ByVal DoCode As String, ByVal SlNo As Long) As DataTable
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            sSql = "  Select EDN_SLNO, DO_CODE, EDD_DATE, EDC_USERCODE, EDC_LOADPREVCOMPLAINTS, EDC_MANDATORYCOMPLAINTS "
            sSql = sSql + "FROM  " & sClinicalUser & "EMR_DOCFAV_ITEMS"
            sSql = sSql & " WHERE DO_CODE=? AND EDN_SLNO='" & SlNo & "'"
            AddParameter(cmd, "DoCode", DoCode)

            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

#End Region

#Region "AddRemovePrevious"
    ''' <summary>
    ''' Writes Check into EDC_LOADPREVCOMPLAINTS on the doctor's favourite row for the item. If the
    ''' item is not a favourite, no row changes and True is still returned.
    ''' </summary>
    Public Function AddRemovePrevious(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal Check As String) As Boolean
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "UPDATE " & sClinicalUser & "EMR_DOCFAV_ITEMS SET EDC_LOADPREVCOMPLAINTS = ? WHERE EDN_SLNO=? and DO_CODE=?"
            AddParameter(cmd, "Check", Check)
            AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
            AddParameter(cmd, "DoCode", DoCode)
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            conn.Close()

            Return True
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "CheckPrevious"
    ''' <summary>
    ''' Reads the two flags written by AddRemovePrevious and AddRemoveCompMandatory for one item and
    ''' doctor. The result has no rows when the item is not a favourite.
    ''' </summary>
    Public Function CheckPrevious(ByVal DoCode As String, ByVal _emrDto As EMRItemDto) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            sSQL = "SELECT EDC_LOADPREVCOMPLAINTS, EDC_MANDATORYCOMPLAINTS FROM " & sClinicalUser & "EMR_DOCFAV_ITEMS WHERE EDN_SLNO=? and DO_CODE=?"
            AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
            AddParameter(cmd, "DoCode", DoCode)

            cmd.CommandText = sSQL

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()

            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#Region "Templates"
    ''' <summary>
    ''' Searches templates by description and keyword in three modes. With docode, it searches
    ''' active templates linked to that doctor through DRTEMPLATES, optionally of one type. With
    ''' neither docode nor dpCode, it searches all active templates, optionally of one type. With
    ''' only dpCode, it searches templates of the type linked to that department, of any status,
    ''' also returning DTC_DEFAULT. bKeywordOnly limits the match to TMC_KEYWORD.
    ''' </summary>
    Public Function GetTemplates(ByVal type As String, Optional ByVal sSearchWord As String = "", Optional ByVal dpCode As String = "", Optional ByVal docode As String = "", Optional ByVal bKeywordOnly As Boolean = False) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable()

        Try
            Dim sClinicalUser As String = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            ' Uppercased to match the upper() columns, with quotes doubled, because the word is
            ' written into the LIKE and instr literals and not bound.
            sSearchWord = sSearchWord.ToUpper.Replace("'", "''")

            If docode <> "" Then
                sSql = " select templatemast.TMN_SLNO,TMC_DESC,TMC_KEYWORD,TMC_STATUS from templatemast,DRTEMPLATES where templatemast.TMN_SLNO=DRTEMPLATES.TMN_SLNO and "
                If type <> "" Then
                    sSql = sSql & "TMC_TYPE=? and "
                    AddParameter(cmd, "Type", type)
                End If
                sSql = sSql & " TMC_STATUS='Y'  and DRTEMPLATES.do_code=? "
                AddParameter(cmd, "DoCode", docode)

                If bKeywordOnly Then
                    sSql += " and Upper(TMC_KEYWORD ) "
                Else
                    ' The searched text is the description and keyword joined by a space, so a
                    ' word found in either field matches.
                    sSql += " and upper(TMC_DESC || ' '|| TMC_KEYWORD ) "
                End If

                sSql = sSql & "like '%" & sSearchWord & "%' "
                If bKeywordOnly Then
                    ' instr ranks matches by where the word first appears in the keyword. A
                    ' keyword that does not contain the word as written gives 0 and sorts first.
                    sSql = sSql & " Order by instr(TMC_KEYWORD,'" & sSearchWord & "'),TMC_KEYWORD ASC"
                Else
                    ' The uppercased word is compared with TMC_DESC as stored. For "PAIN", a row
                    ' "PAIN SCORE" gives 1 and comes before "CHEST PAIN", which gives 7. A row
                    ' matched only through its keyword gives 0 and sorts ahead of both.
                    sSql = sSql & " Order by instr(TMC_DESC,'" & sSearchWord & "'),TMC_DESC  ASC"
                End If
                ' Wrapping the sorted query lets ROWNUM keep the 50 best-ranked rows, not the
                ' first 50 read.
                sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            ElseIf dpCode = "" Then
                sSql = " select TMN_SLNO,TMC_DESC,TMC_KEYWORD,TMC_STATUS from templatemast where  "
                sSql = sSql & " TMC_STATUS='Y' "


                If type <> "" Then
                    sSql = sSql & " And TMC_TYPE=? "
                    AddParameter(cmd, "Type", type)
                End If
                If bKeywordOnly Then
                    sSql += " and Upper(TMC_KEYWORD ) "
                Else
                    sSql += " and upper(TMC_DESC || ' '|| TMC_KEYWORD ) "
                End If

                sSql = sSql & "  like '%" & sSearchWord & "%' "
                If bKeywordOnly Then
                    sSql = sSql & " Order by instr(TMC_KEYWORD,'" & sSearchWord & "'),TMC_KEYWORD ASC"
                Else
                    sSql = sSql & " Order by instr(TMC_DESC,'" & sSearchWord & "'),TMC_DESC  ASC"
                End If
                sSql = "SELECT * FROM (" & sSql & ") WHERE ROWNUM <= 50"
            Else

                sSql = "SELECT templatemast.TMN_SLNO As TMN_SLNO,"
                sSql = sSql & " TMC_DESC,"
                sSql = sSql & " TMC_STATUS,"
                sSql = sSql & " DTC_DEFAULT,TMC_KEYWORD "
                sSql = sSql & "  FROM "
                sSql = sSql & "  templatemast, "
                sSql = sSql & "  depwisetempmast"
                sSql = sSql & " WHERE "
                sSql = sSql & "  templatemast.TMN_SLNO = depwisetempmast.TMN_SLNO"
                sSql = sSql & "  AND templatemast.TMC_TYPE=?"
                AddParameter(cmd, "Type", type)
                sSql = sSql & "  AND depwisetempmast.DP_CODE=?"
                AddParameter(cmd, "DpCode", dpCode)
                If bKeywordOnly Then
                    sSql += " and (Upper(TMC_KEYWORD ) "
                Else
                    sSql += " and (upper(TMC_DESC || ' '|| TMC_KEYWORD ) "
                End If

                ' Here ROWNUM sits in the WHERE, so it limits joined rows before GROUP BY merges
                ' duplicates, and no ORDER BY is applied.
                sSql = sSql & "  like '%" & sSearchWord & "%') AND ROWNUM <= 50"
                sSql = sSql & "  group by templatemast.TMN_SLNO,"
                sSql = sSql & "  TMC_DESC,"
                sSql = sSql & "  TMC_STATUS,DTC_DEFAULT,TMC_KEYWORD"
            End If

            cmd.CommandText = sSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' TemplateTypes is a comma-separated list, quoted or not, such as 'A','B' or A,B.
    ''' AddInListParameters binds each item separately and returns one '?' per item for the IN list.
    ''' Active templates are returned sorted by description.
    ''' </summary>
    Public Function GetTemplatesByType(ByVal TemplateTypes As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable()

        Try
            Dim sClinicalUser As String = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            sSql = " select TMN_SLNO,TMC_DESC,TMC_STATUS,TMC_TYPE from templatemast where TMC_TYPE in (" & AddInListParameters(cmd, "Type", TemplateTypes) & ") and TMC_STATUS='Y' "

            sSql = sSql & " Order by TMC_DESC ASC"

            cmd.CommandText = sSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' The whole TemplateTypes text is wrapped in quotes before it is split. A,B therefore stays
    ''' the single value "A,B", while A','B becomes the two values A and B. Keyword is a prefix
    ''' match on TMC_KEYWORD with all quotes removed, for example O'B becomes OB. At most 20 rows
    ''' are kept, in keyword order.
    ''' </summary>
    Public Function GetTemplatesByType(ByVal TemplateTypes As String, ByVal Keyword As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim dt As New DataTable()

        Try
            Dim sClinicalUser As String = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn


            sSql = " Select * from ( select TMN_SLNO,TMC_DESC,TMC_STATUS,TMC_KEYWORD,TMC_TYPE from templatemast where TMC_TYPE in (" & AddInListParameters(cmd, "Type", "'" & TemplateTypes & "'") & ") and TMC_STATUS='Y' "
            sSql = sSql & " and TMC_KEYWORD is not null and upper(TMC_KEYWORD) like'" & Keyword.Trim.ToUpper.Replace("'", "") & "%' Order by TMC_KEYWORD ASC) where rownum<=20"

            cmd.CommandText = sSql

            Using dr As OleDb.OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            Return dt

        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' With a TemplateSlNo, updates that template's description and keyword. Without one, it
    ''' creates a template with the next TMN_SLNO and links it to the session doctor in DRTEMPLATES
    ''' with the next DTN_SLNO. All of this runs inside one transaction, and any failure is rolled
    ''' back and returns False. Quotes are doubled in the description but removed entirely from the
    ''' keyword.
    ''' </summary>
    Public Function SaveTemplate(ByVal TemplateType As String, ByVal TemplateDesc As String, Optional ByVal TemplateSlNo As String = "", Optional ByVal KeyWord As String = "") As Boolean
        Dim clsSetting As New AppSettings
        Dim clsDbFunctions As New ClassDbFunctions
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim iTempSelNo As Long
        Dim iDtnSlNo As Long


        Dim transaction As OleDb.OleDbTransaction

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            transaction = conn.BeginTransaction
            cmd.Transaction = transaction

            If Not String.IsNullOrEmpty(TemplateSlNo) Then

                sSql = " Update templatemast set TMC_DESC='" & TemplateDesc.Replace("'", "''") & "', TMC_KEYWORD='" & KeyWord.Replace("'", "") & "' where TMN_SLNO= ?"
                AddParameter(cmd, "TemplateSlNo", TemplateSlNo)
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            Else
                sSql = "Select nvl(max (TMN_SLNO),0)+1 from templatemast"
                cmd.CommandText = sSql
                ' Both max+1 reads run inside the transaction on this connection, so they see this
                ' call's own earlier insert.
                iTempSelNo = cmd.ExecuteScalar()

                sSql = " insert into templatemast(TMN_SLNO, TMC_DESC, TMC_STATUS, TMC_TYPE, TMC_USCODE, TMD_EDDATE, TMC_MAINDESC,TMC_KEYWORD) "
                sSql = sSql & "values (" & iTempSelNo & ",'" & TemplateDesc.Replace("'", "''") & "','Y','" & TemplateType.Replace("'", "''") & "','',sysdate,'','" & KeyWord.Replace("'", "") & "') "
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

                sSql = "Select nvl(max(DTN_SLNO),0)+1 from DRTEMPLATES"
                cmd.CommandText = sSql
                iDtnSlNo = cmd.ExecuteScalar()

                sSql = " INSERT INTO DRTEMPLATES "
                sSql = sSql & "( DTN_SLNO,DO_CODE,TGN_SLNO,TMN_SLNO,TTN_CODE,MH_CODE,DTD_EDTDATE,US_CODE)"
                sSql = sSql & " VALUES('" & iDtnSlNo & "',?,'','" & iTempSelNo & "',''"
                sSql = sSql & ",?,sysdate,?) "
                ' The doctor, hospital and user codes come from the web session, so this path
                ' needs a live session that holds them. These three calls follow the order of the
                ' three markers.
                AddParameter(cmd, "DoCode", System.Web.HttpContext.Current.Session("DoCode"))
                AddParameter(cmd, "HoCode", System.Web.HttpContext.Current.Session("HoCode"))
                AddParameter(cmd, "UserCode", System.Web.HttpContext.Current.Session("UserCode"))
                cmd.CommandText = sSql
                cmd.ExecuteNonQuery()

            End If
            transaction.Commit()
            conn.Close()
            Return True
        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Deletes a template and its doctor links in one transaction. If either statement fails, both
    ''' are rolled back and False is returned. A serial that matches no row still returns True.
    ''' </summary>
    Public Function DeleteTemplate(ByVal TemplateSlNo As String) As Boolean
        Dim clsSetting As New AppSettings
        Dim clsDbFunctions As New ClassDbFunctions
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim transaction As OleDb.OleDbTransaction

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            transaction = conn.BeginTransaction
            cmd.Transaction = transaction

            sSql = " Delete from templatemast where TMN_SLNO=?"
            AddParameter(cmd, "TemplateSlNo", TemplateSlNo)
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            sSql = " Delete from drtemplates where TMN_SLNO=?"
            cmd.Parameters.Clear()
            AddParameter(cmd, "TemplateSlNo", TemplateSlNo)
            cmd.CommandText = sSql
            cmd.ExecuteNonQuery()

            transaction.Commit()
            conn.Close()

            Return True

        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

#Region "AddRemoveCompMandatory"
    ''' <summary>
    ''' Writes Check into EDC_MANDATORYCOMPLAINTS on the doctor's favourite row for the item, the
    ''' same way AddRemovePrevious writes the load-previous flag.
    ''' </summary>
    Public Function AddRemoveCompMandatory(ByVal DoCode As String, ByVal _emrDto As EMRItemDto, ByVal Check As String) As Boolean
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable
        Dim sSQL As String = ""

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSQL = "UPDATE " & sClinicalUser & "EMR_DOCFAV_ITEMS SET EDC_MANDATORYCOMPLAINTS = ? WHERE EDN_SLNO=? and DO_CODE=?"
            AddParameter(cmd, "Check", Check)
            AddParameter(cmd, "SerialNo", _emrDto.SerialNo)
            AddParameter(cmd, "DoCode", DoCode)
            cmd.CommandText = sSQL
            cmd.ExecuteNonQuery()

            conn.Close()

            Return True
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return False
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Returns all of the doctor's favourite rows whose master item has the given type, each with
    ''' both flags, so a caller can check every mandatory item of one type in one read.
    ''' </summary>
    Public Function CheckMandatory(ByVal DoCode As String, ByVal Type As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim dt As New DataTable()
        Dim sSql As String = ""
        Try
            sClinicalUser = clsSetting.GetClinicalUser()

            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn

            sSql = "SELECT A.EDN_SLNO, A.DO_CODE, A.EDD_DATE, A.EDC_USERCODE, A.EDC_LOADPREVCOMPLAINTS, A.EDC_MANDATORYCOMPLAINTS"
            sSql = sSql & " FROM " & sClinicalUser & "EMR_DOCFAV_ITEMS A, " & sClinicalUser & "EMR_DATAMAST B"
            sSql = sSql & " WHERE A.EDN_SLNO=B.EDN_SLNO"
            sSql = sSql & " AND DO_CODE=?"
            AddParameter(cmd, "DoCode", DoCode)
            sSql = sSql & " AND B.EDN_TYPE=?"
            AddParameter(cmd, "Type", Type)

            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using

            conn.Close()
            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function
#End Region

#End Region

#Region "GetEmrTemplate"
    ''' <summary>
    ''' Searches a doctor's templates by main description and returns distinct main-description,
    ''' keyword and status rows, at most 50, in main-description order. When sFrom is "Master",
    ''' inactive templates are included as well; any other value keeps only status 'Y'. A null
    ''' status is shown as 'N'.
    ''' </summary>
    Public Function GetEmrTemplate(ByVal sSearchWord As String, ByVal ItemType As String, ByVal sFrom As String, ByVal docode As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""

        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            sSearchWord = sSearchWord.ToUpper.Replace("'", "''")
            ' Each space turns the next word into an extra clause requiring TMC_KEYWORD to contain
            ' it. For example, "chest pain" produces upper(TMC_MAINDESC) like '%CHEST%' and
            ' upper(TMC_KEYWORD) like '%PAIN%'.
            sSearchWord = sSearchWord.Replace(" ", "%' and upper(TMC_KEYWORD) like '%")
            ' ItemType is wrapped in quotes as a whole, the same way as in the keyword overload of
            ' GetTemplatesByType.
            sSql = " select * from (select distinct TMC_MAINDESC,TMC_KEYWORD,nvl(TMC_STATUS,'N') TMC_STATUS from templatemast,DRTEMPLATES where TMC_TYPE in (" & AddInListParameters(cmd, "ItemType", "'" & ItemType & "'") & ") "
            sSql = sSql & "  and templatemast.TMN_SLNO=DRTEMPLATES.TMN_SLNO and DRTEMPLATES.do_code=? "
            AddParameter(cmd, "DoCode", docode)
            If sFrom <> "Master" Then
                sSql = sSql & " and TMC_STATUS='Y' "
            End If
            sSql = sSql & " and (upper(TMC_MAINDESC ) like '%" & sSearchWord & "%') Order by TMC_MAINDESC ASC) where ROWNUM <= 50 "

            cmd.CommandText = sSql
            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function

    ''' <summary>
    ''' Loads every template the doctor has under one exact main description, ordered by type. sFrom
    ''' works as in GetEmrTemplate, and here a null status counts as inactive.
    ''' </summary>
    Public Function LoadEmrTemplate(ByVal ItemWord As String, ByVal sFrom As String, ByVal docode As String) As DataTable
        Dim clsSetting As New AppSettings
        Dim conn As New OleDb.OleDbConnection
        Dim cmd As New OleDb.OleDbCommand
        Dim dt As New DataTable
        Dim sSql As String = ""
        Try
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            sClinicalUser = clsSetting.GetClinicalUser()
            cmd.Connection = conn

            sSql = " select DRTEMPLATES.TMN_SLNO,TMC_DESC,TMC_KEYWORD,TMC_TYPE from templatemast,DRTEMPLATES where TMC_MAINDESC=?"
            AddParameter(cmd, "MainDesc", ItemWord)
            sSql = sSql & "  and templatemast.TMN_SLNO=DRTEMPLATES.TMN_SLNO and DRTEMPLATES.do_code=? "
            AddParameter(cmd, "DoCode", docode)
            If sFrom <> "Master" Then
                sSql = sSql & " and nvl(TMC_STATUS,'N')='Y'"
            End If
            sSql = sSql & "  Order by TMC_TYPE ASC"

            cmd.CommandText = sSql

            Using dr As OleDbDataReader = cmd.ExecuteReader
                dt.Load(dr)
            End Using
            conn.Close()
            Return dt
        Catch ex As Exception
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try
    End Function
#End Region

#Region "Save EMR Template"
    ''' <summary>
    ''' Saves a list of template edits in one transaction. Items with a positive TemplateSlno have
    ''' their description, keyword and status updated. Every other item is inserted with the next
    ''' TMN_SLNO and linked to its own TemplateDoCode. On failure the transaction is rolled back and
    ''' logged, and because the Catch has no Return, the function returns its default, False.
    ''' </summary>
    Public Function SaveEMRTemplate(ByVal _EmrItemsDtoList As List(Of EMRTemplateDto)) As Boolean
        Dim clsSetting As New AppSettings
        Dim clsDbFunctions As New ClassDbFunctions
        Dim cmd As New OleDb.OleDbCommand
        Dim conn As New OleDb.OleDbConnection
        Dim sSql As String = ""
        Dim iDtnSlNo As Long
        Dim iTempSelNo As Double
        'Current Local database connection transaction
        Dim transaction As OleDb.OleDbTransaction

        Try
            sClinicalUser = clsSetting.GetClinicalUser()
            conn.ConnectionString = clsSetting.GetConnectionString()
            conn.Open()
            cmd.Connection = conn
            transaction = conn.BeginTransaction
            cmd.Transaction = transaction

            sSql = "Select nvl(max(DTN_SLNO),0)+1 from DRTEMPLATES"
            cmd.CommandText = sSql
            ' DTN_SLNO is read once before the loop and then increased after each insert, so a
            ' list that creates three templates uses three consecutive values.
            iDtnSlNo = cmd.ExecuteScalar()

            For Each itm As EMRTemplateDto In _EmrItemsDtoList
                With itm
                    cmd.Parameters.Clear()
                    ' Val treats a blank or non-numeric serial as 0, which sends the item to the
                    ' insert branch.
                    If Val(.TemplateSlno) > 0 Then
                        sSql = " Update templatemast set TMC_DESC='" & .TemplateDescription.Replace("'", "''") & "',TMC_KEYWORD='" & .TemplateKeyWord.Replace("'", "''") & "',TMC_STATUS=? where TMN_SLNO= ?"
                        AddParameter(cmd, "Status", .TemplateStatus)
                        AddParameter(cmd, "TemplateSlNo", .TemplateSlno)
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()
                    Else
                        sSql = "Select nvl(max (TMN_SLNO),0)+1 from templatemast"
                        cmd.CommandText = sSql
                        ' Read inside the transaction, so each insert in this loop sees the one
                        ' before it and gets the next number.
                        iTempSelNo = cmd.ExecuteScalar()

                        sSql = " insert into templatemast(TMN_SLNO, TMC_DESC, TMC_STATUS, TMC_TYPE, TMC_USCODE, TMD_EDDATE, TMC_MAINDESC,TMC_KEYWORD) "
                        sSql = sSql & "values (" & iTempSelNo & ",'" & .TemplateDescription.Replace("'", "''") & "',?,?,'',sysdate,?,'" & .TemplateKeyWord.Replace("'", "''") & "') "
                        AddParameter(cmd, "Status", .TemplateStatus)
                        AddParameter(cmd, "Type", .TemplateType)
                        AddParameter(cmd, "MainDesc", .TemplateMainDesc)
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()

                        sSql = " INSERT INTO DRTEMPLATES "
                        sSql = sSql & "( DTN_SLNO,DO_CODE,TGN_SLNO,TMN_SLNO,TTN_CODE,MH_CODE,DTD_EDTDATE,US_CODE)"
                        sSql = sSql & " VALUES('" & iDtnSlNo & "',?,'','" & iTempSelNo & "',''"
                        sSql = sSql & ",?,sysdate,?) "
                        ' Cleared again because the three values from the templatemast insert are
                        ' still attached.
                        cmd.Parameters.Clear()
                        AddParameter(cmd, "DoCode", .TemplateDoCode)
                        AddParameter(cmd, "HoCode", System.Web.HttpContext.Current.Session("HoCode"))
                        AddParameter(cmd, "UserCode", System.Web.HttpContext.Current.Session("UserCode"))
                        cmd.CommandText = sSql
                        cmd.ExecuteNonQuery()

                        iDtnSlNo = iDtnSlNo + 1
                    End If
                End With
            Next
            transaction.Commit()
            conn.Close()
            Return True

        Catch ex As Exception
            If transaction IsNot Nothing Then transaction.Rollback()
            clsSetting.SaveTextToFile("Method : " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & ex.Message & " Exception Path : " & System.Web.HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
        Finally
            cmd.Dispose()
            conn.Dispose()
        End Try

    End Function


#End Region

    ''' <summary>
    ''' Splits sqlList into separate values, binds each one, and returns the matching "?,?,…" text
    ''' for an IN list. The pattern accepts quoted items, where a doubled quote stands for one
    ''' quote, and bare runs without commas, spaces or quotes. For example, "'A','O''B', C" binds A,
    ''' O'B and C as name0, name1 and name2, and returns "?,?,?". A null list is treated as empty
    ''' and binds nothing.
    ''' </summary>
    Private Function AddInListParameters(ByVal cmd As OleDb.OleDbCommand, ByVal name As String, ByVal sqlList As String) As String
        Dim placeholders As New List(Of String)
        If sqlList Is Nothing Then sqlList = ""
        For Each m As System.Text.RegularExpressions.Match In System.Text.RegularExpressions.Regex.Matches(sqlList, "'((?:[^']|'')*)'|([^,\s']+)")
            Dim value As String
            If m.Groups(1).Success Then
                value = m.Groups(1).Value.Replace("''", "'")
            Else
                value = m.Groups(2).Value
            End If
            ' The names include a running index, but OleDb binds by position, so what matters is
            ' that these calls happen where the placeholders are inserted into the SQL.
            AddParameter(cmd, name & placeholders.Count.ToString(), value)
            placeholders.Add("?")
        Next
        Return String.Join(",", placeholders.ToArray())
    End Function

    ''' <summary>
    ''' Nothing is replaced with DBNull.Value so that the provider sends SQL NULL. OleDb markers are
    ''' positional, so calls must follow the order of the '?' markers in the command text.
    ''' </summary>
    Private Sub AddParameter(ByVal cmd As OleDb.OleDbCommand, ByVal name As String, ByVal value As Object)
        If value Is Nothing Then
            value = DBNull.Value
        End If
        cmd.Parameters.AddWithValue(name, value)
    End Sub

End Class
