' Records an in-patient's move to another bed in Oracle SQL over OleDb, and also provides a lookup
' of the patient's current bed status and a call to a database function for patient status. Each
' method opens its own connection from AppSettings, binds values to "?" placeholders strictly by
' the order they are added, disposes the command and connection in Finally, and on any exception
' logs through SaveTextToFile and returns Nothing or False instead of throwing. The bed shift runs
' in one transaction. It closes the patient's open RMALL row on the old bed, may pass full rent on
' the bed being left to another patient, and inserts the new RMALL row. It then links the new
' row's serial back to the shift request and to release-document requests.
Imports System.Data.OleDb
Imports Cylaza.Sysatro.CAS.Core
Imports System.Web

Partial Public Class InPatientDAL

#Region "Check Bed Status"
    ''' <summary>
    ''' Returns the number of RMALL rows for this patient, bed, occupant type and serial that have
    ''' no release date, as text, or Nothing if the query fails. A value of "0" means the row has
    ''' already been released.
    ''' </summary>
    Public Function GetCrntBedStatus(ByVal IpNO As String, ByVal BdCode As String, ByVal OccupBy As String, ByVal RmSlno As String) As String
        Dim AppSet As New AppSettings
        Dim OraCMD As New System.Data.OleDb.OleDbCommand
        Dim OraCon As New System.Data.OleDb.OleDbConnection

        Dim StrBedSt, SqlStr As String
        SqlStr = ""
        StrBedSt = ""
        Try
            ' The connection is opened here, so a bad connection string or an unreachable database
            ' is caught and logged like a query error.
            OraCon.ConnectionString = AppSet.GetConnectionString
            OraCon.Open()

            OraCMD.Connection = OraCon

            ' COUNT(*) always yields exactly one row, so ExecuteScalar never comes back empty here
            ' and ToString gives text such as "0" or "1".
            SqlStr = "Select COUNT(*) as cnt from rmall where IP_NO=? AND BD_CODE=? AND RMC_OCCUPBY=? AND RM_SLNO=? and RMD_RELESEDATE is null"
            OraCMD.CommandText = SqlStr
            ' A Nothing argument is bound as an empty string. The four values must be added in the
            ' same order as the four placeholders, because OleDb ignores the "?" names.
            OraCMD.Parameters.AddWithValue("?", If(IpNO, ""))
            OraCMD.Parameters.AddWithValue("?", If(BdCode, ""))
            OraCMD.Parameters.AddWithValue("?", If(OccupBy, ""))
            OraCMD.Parameters.AddWithValue("?", If(RmSlno, ""))
            StrBedSt = OraCMD.ExecuteScalar.ToString
            Return StrBedSt

        Catch Ex As Exception
            ' The log line joins the class name, the method name, the exception message and the
            ' raw URL of the current web request.
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            ' Finally also runs after the Return inside Try, so the connection is released on
            ' success and on failure.
            OraCMD.Dispose()
            OraCon.Dispose()
        End Try
    End Function
#End Region
    ''' <summary>
    ''' Moves a patient to BedAllocDto.BedNo in a single transaction and returns True on commit or
    ''' False after rollback and logging. As side effects it overwrites BedAllocDto.Slno with the
    ''' new occupancy serial, and it may clear BedAllocDto.pkCode.
    ''' </summary>
    Public Function SaveBedShift(ByVal BedAllocDto As BedAllocationDto) As Object

        Dim AppSet As New AppSettings
        Dim OraCMD As New System.Data.OleDb.OleDbCommand
        Dim OraCon As New System.Data.OleDb.OleDbConnection
        Dim classDbMethods As New ClassDbFunctions

        Dim SqlStr As String = ""
        ' Receives the affected-row counts of the updates. Nothing below reads this value.
        Dim RoomCont As Int32 = 0
        Dim RelNo As String = ""
        Dim trnC As OleDbTransaction
        Dim RnmaxNo As String
        Dim totcnt As Int32
        Dim RmrplMaxNo As String
        Dim NewSlNo As String
        Dim nwnum, prvnum1 As Int32
        Dim prvstr As String
        ' Set only after another occupant of the bed being left has been given a new full-rent
        ' row, and it decides how the moving patient's serial is chosen further down.
        Dim ShareOccFlag As Boolean = False
        Dim getsharedetailsdt, getsharedetailsTable, getsharedetailstempTable As DataTable
        Dim sharedocdate, ZShareocdate As Object
        Try
            OraCon.ConnectionString = AppSet.GetConnectionString
            OraCon.Open()
            OraCMD.Connection = OraCon

            Dim OccupDate As String

            ' Every command below is enlisted in this transaction, so the release, the takeover
            ' rows, the insert and the request updates commit or roll back together.
            trnC = OraCon.BeginTransaction
            OraCMD.Transaction = trnC
            ' The format string matches the Oracle mask 'dd/MM/yyyy hh:mi:ss am' used in every
            ' to_date below, and the invariant culture keeps the AM/PM text in English. For
            ' example, a time of 14:07:09 is sent as 02:07:09 PM. The same instant is used both as
            ' the old row's release time and as the new rows' occupation time.
            OccupDate = BedAllocDto.OccupyDate.ToString("dd/MM/yyyy hh:mm:ss tt", System.Globalization.CultureInfo.InvariantCulture)
            With BedAllocDto

                ' --------SERIAL NUMBER GENERATION------------------

                Dim yr As Integer = Date.Now.Year
                ' Serial used as RMC_RLNO on each released row. It is also the RM_SLNO of the
                ' takeover row inserted when another occupant's row on the old bed is replaced.
                RelNo = GetSerialNumberForBedAllocation(yr, BedAllocDto.MultiHospitalCode)

                Dim dt2occ As New DataTable

                OraCMD.Parameters.Clear()
                ' Closes the patient's current occupancy row with release type 'S'. The row is
                ' matched by its serial, the patient, the occupant type and the hospital code, so
                ' a row from another hospital code is left open.
                SqlStr = "UPDATE RMALL SET "
                SqlStr = SqlStr + "RMD_RELESEDATE=to_date(?,'dd/MM/yyyy hh:mi:ss am') , "
                OraCMD.Parameters.AddWithValue("?", OccupDate)
                SqlStr = SqlStr + "RMC_RELESETYPE='S' , "
                SqlStr = SqlStr + "RMC_RLNO=?,  "
                OraCMD.Parameters.AddWithValue("?", If(RelNo, ""))
                SqlStr = SqlStr + " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=? "
                OraCMD.Parameters.AddWithValue("?", If(AppSet.GetClientIPAddress(), ""))
                OraCMD.Parameters.AddWithValue("?", System.Environment.UserName)
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.UPDMODULE, ""))
                SqlStr = SqlStr + "WHERE RM_SLNO=? "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.Slno, ""))
                SqlStr = SqlStr + "AND IP_NO=? "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.IpNo, ""))
                SqlStr = SqlStr + "AND RMC_OCCUPBY=? "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.AllocationType, ""))
                SqlStr = SqlStr + "AND RMC_MHCODE=? "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.MultiHospitalCode, ""))

                OraCMD.CommandText = SqlStr
                RoomCont = OraCMD.ExecuteNonQuery

                ' Runs only when the bed being left was shared. It looks for another patient on
                ' that bed who should take over the full rent now that this patient is leaving.
                If BedAllocDto.sharedfrombedstatus = "Y" Then
                    ' Rows of the bed being left. The columns read below (IP_NO, RMC_OCCUPBY,
                    ' RMC_RENTSHARETYPE, RM_SLNO, RMD_OCCUPDATE, BD_CODE, PK_CODE) must exist in
                    ' this table.
                    dt2occ = GetRmallDetails(BedAllocDto.SharedfromBedNo)
                    If dt2occ.Rows.Count > 0 Then
                        getsharedetailsdt = New DataTable

                        ' The filter is built by joining text, so IpNo and AllocationType are
                        ' placed inside quotes as they are. Only the first matching row, this
                        ' patient's own row, is used below as the row to exclude and as the source
                        ' of its rent-share type.
                        If dt2occ.Select("IP_NO='" & BedAllocDto.IpNo & "' AND RMC_OCCUPBY='" & BedAllocDto.AllocationType & "'", "").Length > 0 Then
                            getsharedetailsdt = dt2occ.Select("IP_NO='" & BedAllocDto.IpNo & "' AND RMC_OCCUPBY='" & BedAllocDto.AllocationType & "'", "").CopyToDataTable()
                            getsharedetailsTable = New DataTable

                            getsharedetailstempTable = New DataTable
                            ' This branch is taken only when full rent goes to the first occupant
                            ' and the leaving patient held the full-rent ('F') row. Otherwise the
                            ' ElseIf lets a successor be chosen only when at most one other
                            ' patient row has share type 'S'.
                            If BedAllocDto.IPC_FULLRENT_FIRSTOCCUPPT = "Y" AndAlso getsharedetailsdt.Rows(0).Item("RMC_RENTSHARETYPE").ToString = "F" Then

                                'If Full rent then if shared bed is occupied after the full rent occupation date then the shared bed will become the full rent by changing the occupation start date as occupation start date of charge slip for full rent bed.
                                If dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                    ' Candidates are the other patient-type ('P') rows whose share
                                    ' type is neither 'F' nor 'Z'. Rows of type 'Z' are considered
                                    ' only when no such candidate exists.
                                    getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                    ' Earliest occupation date among the candidates. The value is
                                    ' joined as text into the next filter so that only the row or
                                    ' rows occupied at that moment are kept. For example, rows
                                    ' occupied on days 3 and 5 leave only the day-3 row.
                                    sharedocdate = getsharedetailstempTable.Compute(" MIN(RMD_OCCUPDATE)", "")
                                    If dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RMD_OCCUPDATE='" & sharedocdate & "' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                        getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RMD_OCCUPDATE='" & sharedocdate & "' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                        ' If several rows share the earliest date, all of them are
                                        ' copied, but only the first one gets the takeover below.
                                        getsharedetailsTable.Reset()
                                        getsharedetailsTable = getsharedetailstempTable.Copy

                                    End If
                                ElseIf dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                    ' Fallback when no ordinary sharer exists: the earliest 'Z'
                                    ' patient row becomes the successor instead.
                                    getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                    ZShareocdate = getsharedetailstempTable.Compute(" MIN(RMD_OCCUPDATE)", "")
                                    If dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMD_OCCUPDATE='" & ZShareocdate & "' AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                        getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMD_OCCUPDATE='" & ZShareocdate & "' AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                        getsharedetailsTable.Reset()
                                        getsharedetailsTable = getsharedetailstempTable.Copy
                                    End If
                                End If
                            ElseIf dt2occ.Select("RMC_RENTSHARETYPE IN ('S') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length <= 1 Then
                                ' Same selection as in the full-rent branch: the earliest
                                ' non-'F'/'Z' patient row is tried first and the earliest 'Z' row
                                ' second. Here the date-filtered copy is taken without checking
                                ' that it matched any rows.
                                If dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                    getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                    sharedocdate = getsharedetailstempTable.Compute(" MIN(RMD_OCCUPDATE)", "")
                                    getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE NOT IN ('F', 'Z') AND RMD_OCCUPDATE='" & sharedocdate & "' AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                    getsharedetailsTable.Reset()
                                    getsharedetailsTable = getsharedetailstempTable.Copy
                                ElseIf dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                    getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                    ZShareocdate = getsharedetailstempTable.Compute(" MIN(RMD_OCCUPDATE)", "")
                                    If dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMD_OCCUPDATE='" & ZShareocdate & "' AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").Length > 0 Then
                                        getsharedetailstempTable = dt2occ.Select("RMC_RENTSHARETYPE IN ('Z') AND RMD_OCCUPDATE='" & ZShareocdate & "' AND RMC_OCCUPBY='P' AND RM_SLNO NOT IN ('" & getsharedetailsdt.Rows(0).Item("RM_SLNO").ToString & "')", "").CopyToDataTable()
                                        getsharedetailsTable.Reset()
                                        getsharedetailsTable = getsharedetailstempTable.Copy
                                    End If
                                End If
                            End If
                            ' An empty table means no successor was found, so the other occupants
                            ' of the bed being left are not touched.
                            If getsharedetailsTable.Rows.Count > 0 Then

                                OraCMD.Parameters.Clear()
                                ' Closes the successor's open row with release type 'T' under the
                                ' same release number and release time. The row is matched by
                                ' serial, patient and occupant type only, without the hospital
                                ' code.
                                SqlStr = " UPDATE ""RMALL"" "
                                SqlStr = SqlStr + "   SET ""RMD_RELESEDATE"" = to_date(?,'dd/MM/yyyy hh:mi:ss am') , "
                                OraCMD.Parameters.AddWithValue("?", OccupDate)
                                SqlStr = SqlStr + "       ""RMC_RELESETYPE"" = 'T', "
                                SqlStr = SqlStr + "       ""RMC_RLNO"" = ?, "
                                OraCMD.Parameters.AddWithValue("?", If(RelNo, ""))
                                SqlStr = SqlStr + "       ""BDC_TELEACTIVATED"" = '', "
                                SqlStr = SqlStr + " RMC_MACHINE=?,RMC_OSUSER=?,RMC_UPDMODULE=?"
                                OraCMD.Parameters.AddWithValue("?", If(AppSet.GetClientIPAddress(), ""))
                                OraCMD.Parameters.AddWithValue("?", System.Environment.UserName)
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.UPDMODULE, ""))
                                SqlStr = SqlStr + " WHERE     ""RM_SLNO"" = ? "
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("RM_SLNO").ToString)
                                SqlStr = SqlStr + "       AND ""IP_NO"" = ? "
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("IP_NO").ToString)
                                SqlStr = SqlStr + "       AND ""RMC_OCCUPBY"" = ? "
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("RMC_OCCUPBY").ToString)

                                OraCMD.CommandText = SqlStr
                                OraCMD.ExecuteNonQuery()

                                OraCMD.Parameters.Clear()
                                ' Next per-patient sequence number. For example, a patient whose
                                ' rows have RMN_NO 1, 2 and 3 gets 4. With no rows, MAX gives NULL
                                ' and ToString yields an empty string.
                                SqlStr = "select max(rmn_no)+1 from rmall where IP_NO=?"
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("IP_NO").ToString)
                                OraCMD.CommandText = SqlStr
                                RmrplMaxNo = OraCMD.ExecuteScalar.ToString

                                OraCMD.Parameters.Clear()
                                ' Reopens the successor on the same bed as a fresh 'T' row with
                                ' rent share 'F' that starts at the shift instant. Its serial is
                                ' RelNo, and its room category and type are taken from
                                ' BedAllocDto.
                                SqlStr = " INSERT  INTO RMALL( "
                                SqlStr = SqlStr & "   RM_SLNO, IP_NO, BD_CODE,  RMD_OCCUPDATE, RMC_OCCUPTYPE,  "
                                SqlStr = SqlStr & "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE, RMC_RENTSHARETYPE,RMC_RCCODE,RMC_RTCODE, "
                                SqlStr = SqlStr & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "
                                SqlStr = SqlStr & "? ,"
                                OraCMD.Parameters.AddWithValue("?", If(RelNo, ""))
                                SqlStr = SqlStr & "?,"
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("IP_NO").ToString)
                                SqlStr = SqlStr & "?,"
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("BD_CODE").ToString)
                                SqlStr = SqlStr & " to_date(?,'dd/MM/yyyy hh:mi:ss am'), "
                                OraCMD.Parameters.AddWithValue("?", OccupDate)
                                ' Literal values fill, in order, RMC_OCCUPTYPE, RMD_RELESEDATE and
                                ' RMC_RELESETYPE. Literals add no parameters, so the parameter
                                ' list stays aligned only with the "?" marks.
                                SqlStr = SqlStr & "'" & "T" & "', "
                                SqlStr = SqlStr & "'" & "" & "', "
                                SqlStr = SqlStr & "'" & "" & "', "
                                SqlStr = SqlStr & "?, "
                                OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("RMC_OCCUPBY").ToString)
                                SqlStr = SqlStr & "'" & "" & "', "
                                SqlStr = SqlStr & "?, "
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.UserCode, ""))
                                ' The four markers are RMN_NO, RMC_MHCODE, RMC_RCCODE and
                                ' RMC_RTCODE, with the literal 'F' fixed as RMC_RENTSHARETYPE
                                ' between them.
                                SqlStr = SqlStr & "?,?, 'F',?,?,"
                                OraCMD.Parameters.AddWithValue("?", If(RmrplMaxNo, ""))
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.MultiHospitalCode, ""))
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RoomCategory, ""))
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RoomType, ""))
                                ' The three markers are machine, OS user and insert module. These
                                ' are followed by the literals 'N' for BDC_HOUR and '0' for
                                ' BDC_MINHOUR.
                                SqlStr = SqlStr & " ?,?,?,'N','0',"
                                OraCMD.Parameters.AddWithValue("?", If(AppSet.GetClientIPAddress(), ""))
                                OraCMD.Parameters.AddWithValue("?", System.Environment.UserName)
                                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.INSMODULE, ""))
                                ' The successor's package code is carried over only when it has a
                                ' value. Otherwise a literal takes its place and no parameter is
                                ' added.
                                If Not IsDBNull(getsharedetailsTable.Rows(0).Item("PK_CODE")) Then
                                    SqlStr = SqlStr & "?)"
                                    OraCMD.Parameters.AddWithValue("?", getsharedetailsTable.Rows(0).Item("PK_CODE").ToString)
                                Else
                                    SqlStr = SqlStr & "'')"
                                End If
                                OraCMD.CommandText = SqlStr
                                OraCMD.ExecuteNonQuery()

                                ShareOccFlag = True

                            End If
                        End If
                    End If
                End If
                '--------------shared bed
                Dim firstoccupied As Boolean = False
                ' When the destination bed is shared, this decides whether the moving patient
                ' becomes its full-rent occupant.
                If BedAllocDto.sharedtobedstatus = "Y" Then
                    dt2occ.Reset()
                    dt2occ = GetRmallDetails(BedAllocDto.BedNo)

                    If dt2occ.Rows.Count > 0 Then
                        ' With full rent going to the first occupant, the patient takes full rent
                        ' only if no patient-type row on the bed already has share type 'F'.
                        ' Without that rule, firstoccupied stays False and the caller's selectedSZ
                        ' is used.
                        If BedAllocDto.IPC_FULLRENT_FIRSTOCCUPPT = "Y" Then
                            If dt2occ.Select("RMC_RENTSHARETYPE IN ('F') AND RMC_OCCUPBY='P'", "").Length > 0 Then
                                firstoccupied = False
                            Else
                                firstoccupied = True
                            End If


                        Else
                            firstoccupied = False
                        End If


                    Else
                        ' A destination bed with no RMALL rows counts as first occupied, whatever
                        ' the full-rent rule says.
                        firstoccupied = True

                    End If


                End If
                Dim RmBedMaxNo As String = ""
                Dim newshareocc As String
                ' Serial for the moving patient's new row, requested from the same generator with
                ' the current year and hospital code.
                NewSlNo = GetSerialNumberForBedAllocation(Date.Now.Year, BedAllocDto.MultiHospitalCode)
                ' After a takeover insert, a second serial is requested. When it equals the first,
                ' the first two characters are kept and the rest is incremented, so the new row's
                ' serial differs from NewSlNo.
                If ShareOccFlag = True Then
                    newshareocc = GetSerialNumberForBedAllocation(Date.Now.Year, BedAllocDto.MultiHospitalCode)
                    If NewSlNo = newshareocc Then
                        ' Substring(2) must parse as an integer. For example, if the text after
                        ' the first two characters is 0041, it parses to 41 and the result is
                        ' those two characters followed by 42, so leading zeros are not kept.
                        nwnum = CType(newshareocc.Substring(2), Integer)
                        prvstr = newshareocc.Substring(0, 2)
                        prvnum1 = nwnum + 1

                        RmBedMaxNo = prvstr & prvnum1
                    Else
                        RmBedMaxNo = newshareocc
                    End If
                Else
                    RmBedMaxNo = NewSlNo
                End If

                ' Package availability is checked only for patient-type allocations that carry a
                ' package code.
                If BedAllocDto.pkCode <> "" Then
                    If BedAllocDto.AllocationType = "P" Then
                        OraCMD.Parameters.Clear()
                        SqlStr = "select PackageBedAvail(?,?,?)  from dual"
                        OraCMD.Parameters.AddWithValue("?", BedAllocDto.pkCode)
                        OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.BedNo, ""))
                        OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.IpNo, ""))
                        OraCMD.CommandText = SqlStr
                        ' A DBNull result from PackageBedAvail is treated as 0. IIf evaluates both
                        ' arguments, so ExecuteScalar runs twice here.
                        Dim BedAvail As Integer = IIf(Not IsDBNull(OraCMD.ExecuteScalar), OraCMD.ExecuteScalar, 0)
                        ' A zero or negative result clears pkCode on the caller's DTO, so the new
                        ' row is inserted without a package code.
                        If BedAvail <= 0 Then
                            BedAllocDto.pkCode = ""
                        End If
                    End If
                End If

                ' ------------------------NEXT INSERT -------------

                OraCMD.Parameters.Clear()
                ' Computed after the release update but before the new insert, so it is one more
                ' than the patient's highest RMN_NO so far.
                SqlStr = "select max(rmn_no)+1 from rmall where IP_NO=?"
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.IpNo, ""))
                OraCMD.CommandText = SqlStr
                RnmaxNo = OraCMD.ExecuteScalar.ToString

                OraCMD.Parameters.Clear()
                ' New occupancy row for the moving patient on BedNo, with occupy type 'S', serial
                ' RmBedMaxNo and an open release date. The column list and the order of parameters
                ' mirror the takeover insert above.
                SqlStr = " INSERT  INTO RMALL( "
                SqlStr = SqlStr & "   RM_SLNO, IP_NO, BD_CODE,  RMD_OCCUPDATE, RMC_OCCUPTYPE,  "
                SqlStr = SqlStr & "   RMD_RELESEDATE, RMC_RELESETYPE, RMC_OCCUPBY, RMC_RLNO,US_CODE,RMN_NO,RMC_MHCODE, RMC_RENTSHARETYPE,RMC_RCCODE,RMC_RTCODE, "
                SqlStr = SqlStr & " RMC_MACHINE,RMC_OSUSER,RMC_INSMODULE,BDC_HOUR,BDC_MINHOUR,PK_CODE) VALUES ( "
                SqlStr = SqlStr & "? ,"
                OraCMD.Parameters.AddWithValue("?", If(RmBedMaxNo, ""))
                SqlStr = SqlStr & "?,"
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.IpNo, ""))
                SqlStr = SqlStr & "?,"
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.BedNo, ""))
                SqlStr = SqlStr & " to_date(?,'dd/MM/yyyy hh:mi:ss am'), "
                OraCMD.Parameters.AddWithValue("?", OccupDate)
                SqlStr = SqlStr & "'" & "S" & "', "
                SqlStr = SqlStr & "'" & "" & "', "
                SqlStr = SqlStr & "'" & "" & "', "
                SqlStr = SqlStr & "?, "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.AllocationType, ""))
                SqlStr = SqlStr & "'" & "" & "', "
                SqlStr = SqlStr & "?, "
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.UserCode, ""))
                SqlStr = SqlStr & "?,?, "
                OraCMD.Parameters.AddWithValue("?", If(RnmaxNo, ""))
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.MultiHospitalCode, ""))
                ' Rent share type: 'F' if the patient is the first occupant of a shared bed,
                ' otherwise the caller's selectedSZ. A bed that is not shared always gets 'N'.
                If BedAllocDto.sharedtobedstatus = "Y" Then
                    If Not firstoccupied Then
                        SqlStr = SqlStr & " ?, "
                        OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.selectedSZ, ""))
                    Else
                        SqlStr = SqlStr & " '" & "F" & "', "
                    End If
                Else
                    SqlStr = SqlStr & " '" & "N" & "', "
                End If
                SqlStr = SqlStr & " ?,?,"
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RoomCategory, ""))
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RoomType, ""))
                SqlStr = SqlStr & " ?,?,?,'N','0',"
                OraCMD.Parameters.AddWithValue("?", If(AppSet.GetClientIPAddress(), ""))
                OraCMD.Parameters.AddWithValue("?", System.Environment.UserName)
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.INSMODULE, ""))
                ' PK_CODE is bound only for a patient-type allocation whose code survived the
                ' availability check above.
                If BedAllocDto.pkCode <> "" Then
                    If BedAllocDto.AllocationType = "P" Then
                        SqlStr = SqlStr & "?)"
                        OraCMD.Parameters.AddWithValue("?", BedAllocDto.pkCode)
                    Else
                        SqlStr = SqlStr & "'')"
                    End If
                Else
                    SqlStr = SqlStr & "'')"
                End If
                OraCMD.CommandText = SqlStr
                OraCMD.ExecuteNonQuery()

                ' The caller's DTO now carries the serial of the row just inserted.
                BedAllocDto.Slno = RmBedMaxNo

                '-----------------------------UPDATE QUERY-----------------------

                OraCMD.Parameters.Clear()
                ' Marks the shift request with BSC_SLNO equal to RNo as completed ('C') and points
                ' it at the new occupancy row.
                SqlStr = "UPDATE BEDSHIFTREQUEST SET RM_SLNO=?,BSC_SHIFTSTATUS='C'  "
                OraCMD.Parameters.AddWithValue("?", If(RmBedMaxNo, ""))
                SqlStr = SqlStr + " WHERE BSC_SLNO=?"
                OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RNo, ""))

                OraCMD.CommandText = SqlStr
                RoomCont = OraCMD.ExecuteNonQuery

                ' Only when the call comes from the "TH" page are the release-document requests
                ' updated.
                If BedAllocDto.pagefrom = "TH" Then
                    ' A direct release-document request is linked by its own serial, gets status
                    ' 'BSC' and is flagged as a direct shift.
                    If BedAllocDto.Pdc_slno <> "" Then
                        OraCMD.Parameters.Clear()
                        SqlStr = "UPDATE PatReleaseDocReq SET RM_SLNO=?,pdc_status ='BSC' , PDC_DIRECTSHIFT='Y' "
                        OraCMD.Parameters.AddWithValue("?", If(RmBedMaxNo, ""))
                        SqlStr = SqlStr + " WHERE PDC_SLNO=?"
                        OraCMD.Parameters.AddWithValue("?", BedAllocDto.Pdc_slno)

                        OraCMD.CommandText = SqlStr
                        RoomCont = OraCMD.ExecuteNonQuery
                    End If
                    OraCMD.Parameters.Clear()
                    ' Other release-document requests linked to the same shift request are counted
                    ' first and are updated only if at least one exists. Their direct-shift flag
                    ' is left unchanged.
                    SqlStr = "SELECT COUNT(*) FROM PatReleaseDocReq  where bsc_slno=? "
                    OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RNo, ""))
                    OraCMD.CommandText = SqlStr
                    totcnt = 0
                    If Not IsDBNull(OraCMD.ExecuteScalar) Then
                        totcnt = OraCMD.ExecuteScalar
                    End If
                    If totcnt > 0 Then
                        OraCMD.Parameters.Clear()
                        SqlStr = "UPDATE PatReleaseDocReq SET RM_SLNO=?,pdc_status ='BSC' "
                        OraCMD.Parameters.AddWithValue("?", If(RmBedMaxNo, ""))
                        SqlStr = SqlStr + " WHERE BSC_SLNO=?"
                        OraCMD.Parameters.AddWithValue("?", If(BedAllocDto.RNo, ""))

                        OraCMD.CommandText = SqlStr
                        RoomCont = OraCMD.ExecuteNonQuery
                    End If

                End If

            End With
            ' Reached only when every command succeeded. The method returns True as an Object.
            trnC.Commit()
            OraCon.Close()
            Return True
        Catch Ex As Exception
            ' The transaction is Nothing only if the failure happened before BeginTransaction,
            ' such as when opening the connection fails, and then there is nothing to roll back.
            If trnC IsNot Nothing Then
                If trnC IsNot Nothing Then trnC.Rollback()
            End If
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            ' False tells the caller that nothing from this shift was committed.
            Return False
        Finally
            OraCMD.Dispose()
            OraCon.Dispose()
        End Try
    End Function

    ''' <summary>
    ''' Returns the text produced by the database function FIND_PATIENTSTATUS for the given patient
    ''' number, or Nothing if the call fails.
    ''' </summary>
    Public Function FindPatientStatus(ByVal Pt_no As String) As String
        Dim AppSet As New AppSettings
        Dim OraCMD As New System.Data.OleDb.OleDbCommand
        Dim OraCon As New System.Data.OleDb.OleDbConnection
        Dim PtStatus As String
        PtStatus = ""

        Try
            OraCon.ConnectionString = AppSet.GetConnectionString
            OraCon.Open()

            OraCMD.Connection = OraCon

            ' CommandType.StoredProcedure lets the OleDb provider build the call, and the
            ' return-value parameter receives the function's result.
            OraCMD.CommandText = "FIND_PATIENTSTATUS"
            OraCMD.CommandType = CommandType.StoredProcedure

            ' The return parameter is added before the input because OleDb binds by position. Its
            ' size of 1024 caps the length of the status text that can be read back.
            Dim retval As OleDbParameter = New OleDbParameter("return", OleDbType.VarChar)
            retval.Size = 1024
            retval.Direction = ParameterDirection.ReturnValue
            OraCMD.Parameters.Add(retval)
            OraCMD.Parameters.Add(New OleDbParameter("v_PtNo", OleDbType.[Char])).Value = Pt_no
            OraCMD.ExecuteNonQuery()
            ' The function's result is read from the return parameter after execution, not from a
            ' result set.
            PtStatus = retval.Value
            Return PtStatus
        Catch Ex As Exception
            AppSet.SaveTextToFile("Method : " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name & " : " & System.Reflection.MethodBase.GetCurrentMethod().Name & " , Exception: " & Ex.Message & " Exception Path : " & HttpContext.Current.Request.RawUrl & " - " & System.Reflection.MethodInfo.GetCurrentMethod.DeclaringType.Name, Ex, "", "")
            Return Nothing
        Finally
            OraCMD.Dispose()
            OraCon.Dispose()
        End Try
    End Function

End Class
