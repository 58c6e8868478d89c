' Reads saved clinical entries and dynamic page definitions from Oracle over OleDb and hands each
' result back as a DataTable for the caller to display. GetListOfSavedMaster lists saved entries
' in two passes: it first finds matching entries by day, then reloads the rows for the day of the
' first row it found. GenerateTreeForType builds the indented control tree from EMR_DATAMAST.
' GetMasterPageList lists the page types that have a matching WEBMENU entry, and GetSavedPageData
' returns the stored data rows of one page. No state is kept between calls, since every method
' opens and closes its own connection.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Globalization
Imports System.Reflection
Imports System.Web

''' <summary>
''' Each method builds its own AppSettings, connection and command. On any exception it writes a log
''' entry and returns Nothing, so callers must check for Nothing as well as for an empty table.
''' </summary>
Public Class EMRIPDynamicPageDisplayDAL
    ''' <summary>
    ''' Returns the saved entries for a page type. A Mode of "IP" reads IPCOMPLAINTEXAM and any
    ''' other Mode, including the default empty string, reads OPCOMPLAINTEXAM. The result has one
    ''' row per distinct entry, with the doctor's display name and the user name joined in.
    ''' </summary>
    Public Function GetListOfSavedMaster(ByVal _EMRIPdynDto As Cylaza.Sysatro.CAS.Core.EMRIPDynamicPageDisplayDto, Optional ByVal Mode As String = "", Optional ByVal CallFrom As String = "", Optional ByVal ShowAllways As Boolean = False) As DataTable
        Dim _AppSettings As New AppSettings

        Dim oDT As New DataTable
        Dim oDTSelectedDate As New DataTable
        Dim oCon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim sClinicalUser As String
        Dim stemp As String = ""
        Try
            ' The clinical user value is placed directly in front of the first table name in each
            ' FROM clause with nothing added between them. DOCTOR, USERS and SALUTATION are named
            ' without this prefix.
            sClinicalUser = _AppSettings.GetClinicalUser()
            oCon.ConnectionString = _AppSettings.GetConnectionString()
            oCon.Open()
            ocmd.Connection = oCon

            If Mode = "IP" Then
                stemp = " SELECT DISTINCT IPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                stemp = stemp & "       IPCOMPLAINTEXAM.EDN_TYPE, "
                stemp = stemp & "       IPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                stemp = stemp & "       IPCOMPLAINTEXAM.IP_NO, "
                stemp = stemp & "       IPCOMPLAINTEXAM.DO_CODE, "
                ' When the doctor has no salutation alias, nvl supplies 'Dr'. A null SAC_ALIAS
                ' with DOC_NAME 'X' therefore yields 'Dr. X'.
                stemp = stemp & "       (nvl(SALUTATION.SAC_ALIAS,'Dr')||'. '|| DOCTOR.DOC_NAME) as DOC_NAME, "
                ' Shows USC_REALNAME and falls back to USC_NAME when the real name is null.
                stemp = stemp & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) as UserName, "
                ' The first pass keeps only the day part of the date, so DISTINCT folds entries
                ' that differ only by time into one row.
                stemp = stemp & "       to_char(IPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy') as IcdEntDate, "
                stemp = stemp & "       IPCOMPLAINTEXAM.US_CODE "
                stemp = stemp & "  FROM " & sClinicalUser & "IPCOMPLAINTEXAM,DOCTOR,USERS,SALUTATION "
                stemp = stemp & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE"
                stemp = stemp & " AND IPCOMPLAINTEXAM.US_CODE=USERS.US_CODE"
                ' The (+) makes SALUTATION an Oracle outer join, so doctors without a salutation
                ' row are still listed. DOCTOR and USERS are inner joins, so an entry whose doctor
                ' or user is missing is dropped.
                stemp = stemp & " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
                ' OleDb binds "?" placeholders by position, not by name. Each AddWithValue must
                ' therefore follow the same order in which its placeholder is appended to stemp. A
                ' Nothing IpNo or EdnType is sent as an empty string.
                stemp = stemp & " AND IP_NO=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, String.Empty))
                stemp = stemp & " AND EDN_TYPE=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ' DoctorCode is read without a Nothing check. A Nothing value raises an exception
                ' here, which the Catch turns into a Nothing result; an empty string simply adds
                ' no doctor filter.
                If _EMRIPdynDto.DoctorCode.Length > 0 Then
                    stemp = stemp & " AND IPCOMPLAINTEXAM.DO_CODE=? "
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.DoctorCode)
                End If

                ' OpnKey and IcnSlno each narrow the query only when they are non-empty, and each
                ' adds its parameter right after its placeholder.
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                    stemp = stemp & " AND OPN_KEY=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                    stemp = stemp & " AND ICN_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If

                ' When CallFrom is "PR", the date filter depends only on CdEntDate and ShowAllways
                ' is ignored. For any other caller, ShowAllways set to True removes the date
                ' filter entirely.
                If (CallFrom = "PR") Then
                    If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                        ' The filter covers one whole day. A CdEntDate on some day D becomes the
                        ' range 'D 00:00:00' to 'D 23:59:59' using the hh24 mask. The invariant
                        ' culture keeps the '/' separators regardless of the server culture.
                        stemp = stemp & " AND ICD_ENTDATE between to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        stemp = stemp & " AND to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                Else
                    ' This branch is empty on purpose: with ShowAllways set, no date condition is
                    ' appended, so entries from every date match.
                    If ShowAllways Then
                    Else
                        If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                            stemp = stemp & " AND ICD_ENTDATE between to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            stemp = stemp & " AND to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                End If

                ' IcdEntDate here is the dd/MM/yyyy text column, so this sort compares strings,
                ' not dates.
                stemp = stemp & "  ORDER BY IcdEntDate DESC"
                ocmd.CommandText = stemp

                Using oDRToSet1 = ocmd.ExecuteReader()
                    oDTSelectedDate.Load(oDRToSet1)
                End Using
                ' The first row of the first pass picks the day whose entries the second pass
                ' reloads. When nothing matched, the empty first-pass table is returned, and it
                ' lacks the IcdEntDateSort column.
                If (oDTSelectedDate.Rows.Count > 0) Then
                    ' The same command object is reused, so the first query's parameters must be
                    ' cleared. Otherwise the positional placeholders would bind stale values.
                    ocmd.Parameters.Clear()
                    stemp = " SELECT DISTINCT IPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.EDN_TYPE, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.IP_NO, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.DO_CODE, "
                    stemp = stemp & "       (nvl(SALUTATION.sac_alias,'Dr')||'. '||DOCTOR.DOC_NAME)as DOC_NAME, "
                    stemp = stemp & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) as UserName, "
                    ' The second pass shows the time as well, on a 12-hour clock with am/pm. It
                    ' also returns the raw ICD_ENTDATE as IcdEntDateSort so rows can be ordered by
                    ' true date and time.
                    stemp = stemp & "       to_char(IPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.ICD_ENTDATE as IcdEntDateSort, "
                    stemp = stemp & "       IPCOMPLAINTEXAM.US_CODE "
                    stemp = stemp & "  FROM " & sClinicalUser & "IPCOMPLAINTEXAM,DOCTOR,USERS,SALUTATION "
                    stemp = stemp & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE"
                    stemp = stemp & " AND IPCOMPLAINTEXAM.US_CODE=USERS.US_CODE"
                    stemp = stemp & " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
                    stemp = stemp & " AND IP_NO=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, String.Empty))
                    stemp = stemp & " AND EDN_TYPE=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                    If _EMRIPdynDto.DoctorCode.Length > 0 Then
                        stemp = stemp & " AND IPCOMPLAINTEXAM.DO_CODE=? "
                        ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.DoctorCode)
                    End If

                    If (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                        stemp = stemp & " AND OPN_KEY=?"
                        ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                    End If
                    If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                        stemp = stemp & " AND ICN_SLNO=?"
                        ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                    End If

                    If (CallFrom = "PR") Then
                        If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                            ' The day comes from the first-pass row, not from CdEntDate. Its text
                            ' is already in the dd/MM/yyyy form, so appending " 00:00:00" and "
                            ' 23:59:59" matches the 'dd/MM/yyyy hh24:mi:ss' mask. CdEntDate is
                            ' still tested only to decide whether a date filter applies at all.
                            stemp = stemp & " AND ICD_ENTDATE between to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            stemp = stemp & " AND to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    Else
                        If ShowAllways Then
                        Else
                            If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                                stemp = stemp & " AND ICD_ENTDATE between to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                stemp = stemp & " AND to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            End If
                        End If
                    End If

                    ' Sorting on the raw date column puts the latest entry of the day first, which
                    ' the formatted 12-hour text could not guarantee.
                    stemp = stemp & "  ORDER BY IcdEntDateSort DESC"
                    ocmd.CommandText = stemp

                    Using oDRToSet = ocmd.ExecuteReader()
                        oDT.Load(oDRToSet)
                    End Using
                    Return oDT
                Else
                    Return oDTSelectedDate
                End If

            Else
                ' This branch has no IP_NO or DoctorCode filter. Entries are keyed by EDN_TYPE,
                ' then by OpnKey or VSC_SLNO, then optionally by IcnSlno, and VSC_SLNO is returned
                ' in place of IP_NO.
                stemp = " SELECT DISTINCT OPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                stemp = stemp & "       OPCOMPLAINTEXAM.EDN_TYPE, "
                stemp = stemp & "       OPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                stemp = stemp & "       OPCOMPLAINTEXAM.VSC_SLNO, "
                stemp = stemp & "       OPCOMPLAINTEXAM.DO_CODE, "
                stemp = stemp & "       (nvl(SALUTATION.sac_alias,'Dr')||'. '||DOCTOR.DOC_NAME)as DOC_NAME, "
                stemp = stemp & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) as UserName, "
                stemp = stemp & "       to_char(OPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy') as IcdEntDate, "
                stemp = stemp & "       OPCOMPLAINTEXAM.US_CODE "
                stemp = stemp & "  FROM " & sClinicalUser & "OPCOMPLAINTEXAM,DOCTOR,USERS,salutation  "
                stemp = stemp & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE"
                stemp = stemp & " AND OPCOMPLAINTEXAM.US_CODE=USERS.US_CODE"
                stemp = stemp & " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
                stemp = stemp & " AND EDN_TYPE=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ' A non-empty OpnKey takes the place of the visit filter. Only when OpnKey is
                ' empty is VSC_SLNO matched against VisitNo, with Nothing sent as an empty string.
                ' The two filters are never applied together.
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                    stemp = stemp & " AND OPN_KEY=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                Else
                    stemp = stemp & " AND VSC_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitNo, String.Empty))
                End If
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                    stemp = stemp & " AND ICN_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If
                If (CallFrom = "PR") Then
                    If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                        stemp = stemp & " AND ICD_ENTDATE between to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                        stemp = stemp & " AND to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                    End If
                Else
                    If ShowAllways Then
                    Else
                        If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                            stemp = stemp & " AND ICD_ENTDATE between to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            stemp = stemp & " AND to_date('" & _EMRIPdynDto.CdEntDate.ToString("dd/MM/yyyy", CultureInfo.InvariantCulture) & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    End If
                End If

                stemp = stemp & "  ORDER BY IcdEntDate DESC"
                ocmd.CommandText = stemp

                Using oDRToSet1 = ocmd.ExecuteReader()
                    oDTSelectedDate.Load(oDRToSet1)
                End Using
                ' This second pass repeats the IP logic: it clears the parameters, rebinds them in
                ' the same order, limits the rows to the first-pass day and sorts by the raw date.
                If (oDTSelectedDate.Rows.Count > 0) Then
                    ocmd.Parameters.Clear()
                    stemp = " SELECT DISTINCT OPCOMPLAINTEXAM.OPN_KEY as opnKey, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.EDN_TYPE, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.ICN_SLNO as IcnSlno, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.VSC_SLNO, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.DO_CODE, "
                    stemp = stemp & "       (nvl(SALUTATION.sac_alias,'Dr')||'. '||DOCTOR.DOC_NAME)as DOC_NAME, "
                    stemp = stemp & "       nvl(USERS.USC_REALNAME,USERS.USC_NAME) as UserName, "
                    stemp = stemp & "       to_char(OPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi:ss am') as IcdEntDate, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.ICD_ENTDATE as IcdEntDateSort, "
                    stemp = stemp & "       OPCOMPLAINTEXAM.US_CODE "
                    stemp = stemp & "  FROM " & sClinicalUser & "OPCOMPLAINTEXAM,DOCTOR,USERS,SALUTATION "
                    stemp = stemp & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE"
                    stemp = stemp & " AND OPCOMPLAINTEXAM.US_CODE=USERS.US_CODE"
                    stemp = stemp & " AND DOCTOR.SA_CODE=SALUTATION.SA_CODE(+)"
                    stemp = stemp & " AND EDN_TYPE=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                    If (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                        stemp = stemp & " AND OPN_KEY=?"
                        ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                    Else
                        stemp = stemp & " AND VSC_SLNO=?"
                        ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitNo, String.Empty))
                    End If
                    If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                        stemp = stemp & " AND ICN_SLNO=?"
                        ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                    End If
                    If (CallFrom = "PR") Then
                        If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                            ' As in the IP branch, the day boundaries come from the first row of
                            ' oDTSelectedDate.
                            stemp = stemp & " AND ICD_ENTDATE between to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                            stemp = stemp & " AND to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                        End If
                    Else
                        If ShowAllways Then
                        Else
                            If Not IsNothing(_EMRIPdynDto.CdEntDate) Then
                                stemp = stemp & " AND ICD_ENTDATE between to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 00:00:00','dd/MM/yyyy hh24:mi:ss') "
                                stemp = stemp & " AND to_date('" & oDTSelectedDate.Rows(0)("IcdEntDate") & " 23:59:59','dd/MM/yyyy hh24:mi:ss') "
                            End If
                        End If
                    End If

                    stemp = stemp & "  ORDER BY IcdEntDateSort DESC"
                    ocmd.CommandText = stemp

                    Using oDRToSet = ocmd.ExecuteReader()
                        oDT.Load(oDRToSet)
                    End Using
                    Return oDT
                Else
                    Return oDTSelectedDate
                End If

            End If
        Catch ex As Exception
            ' The log entry records the class and method names, the exception message and the URL
            ' of the current web request. The method then returns Nothing instead of a table.
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ' Runs on every path, including after the Return statements, so the connection is
            ' closed and both objects are released even when a query fails.
            oCon.Close()
            ocmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the active control tree for one EDN_TYPE, with rows in depth-first order. Each child
    ''' follows its parent, and siblings are sorted by EDN_ORDER. LEVEL and Labeled let a caller
    ''' render the nesting.
    ''' </summary>
    Public Function GenerateTreeForType(ByVal _Type As String) As Data.DataTable
        Dim _AppSettings As New AppSettings

        Dim oCon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim sClinicalUser As String
        Dim stemp As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            oCon.ConnectionString = _AppSettings.GetConnectionString()
            oCon.Open()
            ocmd.Connection = oCon


            stemp = " SELECT ROWNUM,"
            ' LPAD pads a single space to LEVEL times 3 characters. A root at level 1 gets 3
            ' leading spaces and its child at level 2 gets 6 spaces before EDC_DESC.
            stemp = stemp & " LPAD (' ', LEVEL * 3) || EDC_DESC as Labeled,"
            stemp = stemp & " EDN_SLNO,"
            stemp = stemp & " EDC_DESC,"
            stemp = stemp & " EDN_TYPE,"
            stemp = stemp & " EDN_ACTIVE,"
            stemp = stemp & " EDD_DATE,"
            stemp = stemp & " EDC_USERCODE,"
            stemp = stemp & " EDN_ORDER,"
            stemp = stemp & " EDC_REPKEY,"
            stemp = stemp & " EDN_PARENTSLNO,  "
            stemp = stemp & " EDC_CONTROLTYPE, "
            stemp = stemp & " EDC_CONTROLDATA,"
            stemp = stemp & " LEVEL, "
            stemp = stemp & " EDN_TEMPLATESLNO "
            stemp = stemp & " FROM " & sClinicalUser & "EMR_DATAMAST "
            ' In an Oracle hierarchical query the WHERE clause is applied after CONNECT BY has
            ' built the tree. The type filter therefore removes rows of other types but does not
            ' cut off their descendants.
            stemp = stemp & " WHERE EDN_TYPE = ?"
            ocmd.Parameters.AddWithValue("?", If(_Type, String.Empty))
            ' Roots are the rows with no parent. The EDN_ACTIVE=1 condition is part of CONNECT BY,
            ' so it decides which children are followed, while root rows are not tested against
            ' it.
            stemp = stemp & " START WITH EMR_DATAMAST.EDN_PARENTSLNO IS NULL "
            stemp = stemp & " CONNECT BY PRIOR EDN_SLNO = "
            stemp = stemp & " EDN_PARENTSLNO "
            stemp = stemp & " AND EDN_ACTIVE=1 "
            ' ORDER SIBLINGS BY sorts only among children of the same parent, keeping the
            ' parent-before-child order that a plain ORDER BY would break.
            stemp = stemp & " ORDER SIBLINGS BY EDN_ORDER"
            ocmd.CommandText = stemp

            Using oDR = ocmd.ExecuteReader
                oDT.Load(oDR)
            End Using

            ' The connection is closed before returning, and the Finally block then disposes the
            ' command and the connection.
            oCon.Close()
            Return oDT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Lists the pages that appear as submenu items, one row per EDN_TYPE, EDC_REPKEY and menu
    ''' order, sorted by NMENU_ORDER. _Type narrows the list to one type, IP selects the module, and
    ''' Callfrom "HISTORY" relaxes the display-type filter.
    ''' </summary>
    Public Function GetMasterPageList(Optional ByVal _Type As String = "", Optional ByVal IP As Boolean = False, Optional ByVal Callfrom As String = "") As Data.DataTable
        Dim _AppSettings As New AppSettings

        Dim oCon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim sClinicalUser As String
        Dim stemp As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            oCon.ConnectionString = _AppSettings.GetConnectionString()
            oCon.Open()
            ocmd.Connection = oCon
            '*********Starts FROM WEBMENU*********

            stemp = " SELECT DISTINCT EDN_TYPE as PageType, EDC_REPKEY as PageLabel,WEBMENU.NMENU_ORDER as MenuOrder"
            stemp = stemp & "    FROM " & sClinicalUser & "emr_datamast,WEBMENU "
            stemp = stemp & "    where EDC_REPKEY is not null"
            stemp = stemp & "    AND EDC_CONTROLTYPE is null"
            ' For any caller other than "HISTORY", only rows whose EDC_DISPLAYTYPE is 'O' qualify.
            ' A null display type is treated as 'N' and so is excluded.
            If (Callfrom <> "HISTORY") Then
                stemp = stemp & "    AND nvl(EDC_DISPLAYTYPE,'N')='O' "
            End If
            ' Joining on EDC_REPKEY = NSUBMENU_NAME keeps only data masters whose key names a
            ' WEBMENU submenu. Rows with a null EDC_REPKEY are already excluded.
            stemp = stemp & "    AND emr_datamast.EDC_REPKEY=WEBMENU.NSUBMENU_NAME"
            ' An empty or Nothing _Type adds no type filter and no parameter, so pages of every
            ' type are listed.
            If Not String.IsNullOrEmpty(_Type) Then
                stemp = stemp & " AND EDN_TYPE=?"
                ocmd.Parameters.AddWithValue("?", _Type)
            End If
            ' IP set to True pairs EMC_TYPE 'I' with menu module 'WI'; otherwise 'O' is paired
            ' with 'WE'. These literals are written into the SQL, not bound as parameters.
            If IP Then
                stemp &= " AND EMC_TYPE='I'"
                stemp &= " and webmenu.cmodule='WI' "
            Else
                stemp &= " AND EMC_TYPE='O'"
                stemp &= " and webmenu.cmodule='WE' "
            End If
            ' GROUP BY on the same three columns as the DISTINCT leaves one row per page label and
            ' menu position.
            stemp = stemp & " GROUP BY EDN_TYPE, EDC_REPKEY,NMENU_ORDER "
            stemp = stemp & " ORDER BY NMENU_ORDER "
            '*********Ends FROM WEBMENU*********
            ocmd.CommandText = stemp

            Using oDR = ocmd.ExecuteReader
                oDT.Load(oDR)
            End Using

            oCon.Close()
            Return oDT
        Catch ex As Exception
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the stored data rows (EDN_SLNO, ICC_DATA and related keys) of one saved page,
    ''' ordered by ICN_SLNO. GetLastEntry selects the entry with the highest OPN_KEY; otherwise a
    ''' given OpnKey is used.
    ''' </summary>
    Public Function GetSavedPageData(ByVal _EMRIPdynDto As Cylaza.Sysatro.CAS.Core.EMRIPDynamicPageDisplayDto, Optional ByVal GetLastEntry As Boolean = False) As Data.DataTable
        Dim _AppSettings As New AppSettings

        Dim oCon As New OleDbConnection
        Dim ocmd As New OleDbCommand
        Dim oDT As New DataTable
        Dim sClinicalUser As String
        Dim stemp As String = ""

        Try
            sClinicalUser = _AppSettings.GetClinicalUser()
            oCon.ConnectionString = _AppSettings.GetConnectionString()
            oCon.Open()
            ocmd.Connection = oCon
            ' Only an OPIP of exactly "IP" reads IPCOMPLAINTEXAM. Every other value, Nothing
            ' included, reads OPCOMPLAINTEXAM.
            If (_EMRIPdynDto.OPIP = "IP") Then
                stemp = " SELECT IPCOMPLAINTEXAM.OPN_KEY, "
                stemp = stemp & "       IPCOMPLAINTEXAM.EDN_TYPE, "
                stemp = stemp & "       IPCOMPLAINTEXAM.ICN_SLNO, "
                stemp = stemp & "       IPCOMPLAINTEXAM.IP_NO, "
                stemp = stemp & "       IPCOMPLAINTEXAM.DO_CODE, "
                stemp = stemp & "       DOCTOR.DOC_NAME, "
                stemp = stemp & "       IPCOMPLAINTEXAM.TR_SLNO, "
                stemp = stemp & "       IPCOMPLAINTEXAM.CV_SLNO, "
                ' The date is returned as text to the minute on a 12-hour clock, so callers get no
                ' sortable date column from this method.
                stemp = stemp & "       to_char(IPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi am') as ICD_ENTDATE, "
                stemp = stemp & "       IPCOMPLAINTEXAM.EDN_SLNO, "
                stemp = stemp & "       IPCOMPLAINTEXAM.ICC_DATA, "
                stemp = stemp & "       IPCOMPLAINTEXAM.US_CODE "
                ' DOCTOR is inner-joined, so data rows whose DO_CODE has no DOCTOR row are not
                ' returned.
                stemp = stemp & "  FROM " & sClinicalUser & "IPCOMPLAINTEXAM,DOCTOR "
                stemp = stemp & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE"
                stemp = stemp & " AND IP_NO=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, String.Empty))
                stemp = stemp & " AND EDN_TYPE=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ' The subquery repeats IP_NO and EDN_TYPE with its own placeholders. Because
                ' binding is positional, four parameters are added in the order IP_NO, EDN_TYPE,
                ' IP_NO, EDN_TYPE.
                If (GetLastEntry) Then
                    stemp = stemp & " AND OPN_KEY=(SELECT MAX(OPN_KEY) FROM " & sClinicalUser & "IPCOMPLAINTEXAM,DOCTOR "
                    stemp = stemp & " WHERE DOCTOR.DO_CODE=IPCOMPLAINTEXAM.DO_CODE"
                    stemp = stemp & " AND IP_NO=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.IpNo, String.Empty))
                    stemp = stemp & " AND EDN_TYPE=?)"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ElseIf (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                    stemp = stemp & " AND OPN_KEY=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                    stemp = stemp & " AND ICN_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If
                ' Sorting by ICN_SLNO returns the fields of an entry in serial order, and IcnSlno,
                ' when given, limits the result to one serial.
                stemp = stemp & "  ORDER BY ICN_SLNO ASC"
                ocmd.CommandText = stemp

                Using oDR = ocmd.ExecuteReader
                    oDT.Load(oDR)
                End Using

                oCon.Close()
                Return oDT
            Else
                ' Unlike the IP branch, this query has no fixed visit filter. VSC_SLNO is matched
                ' only in the GetLastEntry case, so a call without GetLastEntry or OpnKey returns
                ' rows of that EDN_TYPE across all visits.
                stemp = " SELECT OPCOMPLAINTEXAM.OPN_KEY, "
                stemp = stemp & "       OPCOMPLAINTEXAM.EDN_TYPE, "
                stemp = stemp & "       OPCOMPLAINTEXAM.ICN_SLNO, "
                stemp = stemp & "       OPCOMPLAINTEXAM.VSC_SLNO, "
                stemp = stemp & "       OPCOMPLAINTEXAM.DO_CODE, "
                stemp = stemp & "       DOCTOR.DOC_NAME, "
                stemp = stemp & "       OPCOMPLAINTEXAM.TR_SLNO, "
                stemp = stemp & "       OPCOMPLAINTEXAM.CV_SLNO, "
                stemp = stemp & "       to_char(OPCOMPLAINTEXAM.ICD_ENTDATE,'dd/MM/yyyy hh12:mi am') as ICD_ENTDATE, "
                stemp = stemp & "       OPCOMPLAINTEXAM.EDN_SLNO, "
                stemp = stemp & "       OPCOMPLAINTEXAM.ICC_DATA, "
                stemp = stemp & "       OPCOMPLAINTEXAM.US_CODE "
                stemp = stemp & "  FROM " & sClinicalUser & "OPCOMPLAINTEXAM,DOCTOR "
                stemp = stemp & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE"
                stemp = stemp & " AND EDN_TYPE=?"
                ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ' Five parameters are bound here in placeholder order: EDN_TYPE, VSC_SLNO, then
                ' VSC_SLNO and EDN_TYPE again for the MAX(OPN_KEY) subquery.
                If (GetLastEntry) Then
                    stemp = stemp & " AND VSC_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitNo, String.Empty))
                    stemp = stemp & " AND OPN_KEY=(SELECT MAX(OPN_KEY) FROM " & sClinicalUser & "OPCOMPLAINTEXAM,DOCTOR "
                    stemp = stemp & " WHERE DOCTOR.DO_CODE=OPCOMPLAINTEXAM.DO_CODE"
                    stemp = stemp & " AND VSC_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.VisitNo, String.Empty))
                    stemp = stemp & " AND EDN_TYPE=?)"
                    ocmd.Parameters.AddWithValue("?", If(_EMRIPdynDto.EdnType, String.Empty))
                ElseIf (Not String.IsNullOrEmpty(_EMRIPdynDto.OpnKey)) Then
                    stemp = stemp & " AND OPN_KEY=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.OpnKey)
                End If
                If (Not String.IsNullOrEmpty(_EMRIPdynDto.IcnSlno)) Then
                    stemp = stemp & " AND ICN_SLNO=?"
                    ocmd.Parameters.AddWithValue("?", _EMRIPdynDto.IcnSlno)
                End If
                stemp = stemp & "  ORDER BY ICN_SLNO ASC"
                ocmd.CommandText = stemp

                Using oDR = ocmd.ExecuteReader
                    oDT.Load(oDR)
                End Using

                oCon.Close()
                Return oDT
            End If


        Catch ex As Exception
            ' Logs the failure the same way as the other methods and returns Nothing, while the
            ' Finally block still disposes the command and the connection.
            _AppSettings.SaveTextToFile("Method : " + MethodBase.GetCurrentMethod().DeclaringType.Name + " : " + System.Reflection.MethodBase.GetCurrentMethod().Name + " , Exception: " + ex.Message + " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodBase.GetCurrentMethod().DeclaringType.Name, ex, "", "")
            Return Nothing
        Finally
            ocmd.Dispose()
            oCon.Dispose()
        End Try
    End Function
End Class
